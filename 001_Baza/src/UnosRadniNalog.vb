' Holds one work order in memory for a data-bound form and moves it to and from a local SQLite
' database. The header fields raise PropertyChanged. There are two in-memory tables: product
' lines, and the articles and services each product line consumes. Consumption rows link to their
' product line through RbrArtikal (the product's Rbr) in memory and through IDProizvod in the
' database. The constructors either load an existing order for editing or start a new one,
' numbered within its year and optionally copied from another order. SpremiNalog then writes the
' header and every child row in one transaction, reversing and reapplying stock quantities when
' the stored order has RobaSkinuta = 1.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Windows.Forms

Public Class UnosRadniNalog
    Implements INotifyPropertyChanged, IDisposable

#Region "Varijable"
    ''' <summary>
    ''' Stays -1 until a caller sets it, and SpremiNalog writes whatever value it holds into
    ''' RadniNalog.IDOperater.
    ''' </summary>
    Private _IDOperater As Integer = -1
    ''' <summary>
    ''' -2 stands for "no partner": both loaders set -2 when the stored IDPartner is NULL or empty,
    ''' and an unset order is saved with -2.
    ''' </summary>
    Private _IDPartner As Integer = -2
    ''' <summary>
    ''' -1 marks an order not yet in the database. SpremiNalog inserts when the value is -1 and
    ''' updates otherwise. The Datum setter renumbers only while it is -1. provjeriBroj excludes the
    ''' order's own row once it is above -1.
    ''' </summary>
    Private _IDNalog As Integer = -1
    Private _Broj As Integer
    ''' <summary>
    ''' The date seen by the previous Datum assignment, compared by calendar day to decide whether a
    ''' new number is needed.
    ''' </summary>
    Private _StariDatum As Date
    Private _Datum As Date
    Private _Napomena As String
    Private _Komentar As String

    ''' <summary>
    ''' Product lines; the column layout is built in InicijalizirajTablice and must match the SELECT
    ''' column order used by the loaders.
    ''' </summary>
    Private _TablicaProizvodi As DataTable
    ''' <summary>
    ''' Consumption lines; every change or deletion here recomputes IznosUtrosak through
    ''' TablicaUtrosak_RowChanged.
    ''' </summary>
    Private _TablicaUtrosak As DataTable

    ''' <summary>
    ''' Running total of Ukupno over the consumption table, kept in step by the table's row events
    ''' rather than set by callers.
    ''' </summary>
    Private _IznosUtrosak As Decimal = 0

    Private _StariStatus As Integer = -1
    Private _Status As Integer

    ''' <summary>
    ''' The single product line being entered or edited on the form; UrediArtikal loads it from a
    ''' table row and PopuniProizvodAutoUnos completes it from finished-goods stock.
    ''' </summary>
    Private _ProizvodArtikal As New RadniNalogProizvod
#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Starts a blank order. The tables are built first, the date is set to now, and the number is
    ''' taken from NoviBroj for the current year. _StariDatum equals _Datum, so a later assignment
    ''' of the same day does not renumber.
    ''' </summary>
    Public Sub New()
        InicijalizirajTablice()
        _Datum = Now
        _StariDatum = _Datum
        NoviBroj()
    End Sub
    ''' <summary>
    ''' When m_uredjujem is True, M_UREDI_ID is the order to edit, and its number, date, operator,
    ''' texts, partner and all lines are loaded. When it is False, a new order is started for today
    ''' and M_UREDI_ID is only the source to copy texts, partner and lines from; _IDNalog stays -1,
    ''' so saving inserts a new order.
    ''' </summary>
    Public Sub New(ByVal M_UREDI_ID As Integer, ByVal m_uredjujem As Boolean)
        InicijalizirajTablice()
        If m_uredjujem Then
            _IDNalog = M_UREDI_ID
            ' PopuniUredi reads _IDNalog for its query parameter, so the ID must be assigned
            ' before the call.
            PopuniUredi()
        Else
            _Datum = Now
            _StariDatum = _Datum
            ' The copy source supplies neither Broj nor Datum, so the new order keeps today's date
            ' and the number NoviBroj just fetched.
            NoviBroj()
            PopuniKao(M_UREDI_ID)
        End If
    End Sub

#Region "Properties"

#Region "Za bazu"

    ''' <summary>
    ''' Every setter in this region stores the field and raises PropertyChanged with the property
    ''' name. The constructors and loaders write the backing fields directly, so loading fires no
    ''' property events.
    ''' </summary>
    Public Property IDOperater As Integer
        Set(value As Integer)
            _IDOperater = value
            NotifyPropertyChanged("IDOperater")
        End Set
        Get
            Return _IDOperater
        End Get
    End Property
    Public Property IDPartner As Integer
        Set(value As Integer)
            _IDPartner = value
            NotifyPropertyChanged("IDPartner")
        End Set
        Get
            Return _IDPartner
        End Get
    End Property
    Public Property IDNalog As Integer
        Set(value As Integer)
            _IDNalog = value
            NotifyPropertyChanged("IDNalog")
        End Set
        Get
            Return _IDNalog
        End Get
    End Property
    Public Property Broj As Integer
        Set(value As Integer)
            _Broj = value
            NotifyPropertyChanged("Broj")
        End Set
        Get
            Return _Broj
        End Get
    End Property
    ''' <summary>
    ''' For an unsaved order, moving to another calendar day fetches a fresh number, because
    ''' NoviBroj counts numbers per year of _Datum. For example, a new order dated 31 December moved
    ''' to 2 January takes MAX(Broj)+1 of the new year. The time of day is ignored through .Date,
    ''' and saved orders keep their number whatever the date becomes.
    ''' </summary>
    Public Property Datum As Date
        Set(value As Date)
            ' _Datum must be stored before NoviBroj runs, since NoviBroj passes _Datum as its year
            ' parameter.
            _Datum = value
            If _StariDatum.Date <> _Datum.Date And _IDNalog = -1 Then
                NoviBroj()
                NotifyPropertyChanged("Datum")
            End If
            ' Updated after the comparison so the next assignment is compared with this date
            ' rather than the original one.
            _StariDatum = _Datum
            NotifyPropertyChanged("Datum")
        End Set
        Get
            Return _Datum
        End Get
    End Property
    Public Property Napomena As String
        Set(value As String)
            _Napomena = value
            NotifyPropertyChanged("Napomena")
        End Set
        Get
            Return _Napomena
        End Get
    End Property
    Public Property Komentar As String
        Set(value As String)
            _Komentar = value
            NotifyPropertyChanged("Komentar")
        End Set
        Get
            Return _Komentar
        End Get
    End Property
    Public Property TablicaProizvodi As DataTable
        Set(value As DataTable)
            _TablicaProizvodi = value
            NotifyPropertyChanged("TablicaProizvodi")
        End Set
        Get
            Return _TablicaProizvodi
        End Get
    End Property
    Public Property TablicaUtrosak As DataTable
        Set(value As DataTable)
            _TablicaUtrosak = value
            NotifyPropertyChanged("TablicaUtrosak")
        End Set
        Get
            Return _TablicaUtrosak
        End Get
    End Property
    Public Property IznosUtrosak As Decimal
        Set(value As Decimal)
            _IznosUtrosak = value
            NotifyPropertyChanged("IznosUtrosak")
        End Set
        Get
            Return _IznosUtrosak
        End Get
    End Property

    ''' <summary>
    ''' Attached to both RowChanged and RowDeleted of the consumption table. It sums the computed
    ''' Ukupno column and skips rows where Cijena or Kolicina is NULL, which makes Ukupno NULL.
    ''' Example: rows 2 × 10 and 3 × 1.5 give 24.5. With no qualifying rows, SUM yields DBNull, the
    ''' conversion to Decimal throws, and the catch sets the total to 0.
    ''' </summary>
    Private Sub TablicaUtrosak_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            ' Goes through the property so bound controls see the new total.
            IznosUtrosak = _TablicaUtrosak.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL")
        Catch ex As Exception
            IznosUtrosak = 0
        End Try
    End Sub

    ''' <summary>
    ''' Assigning StatusString only serves to raise its change notification; the text itself is
    ''' always derived from _Status when read.
    ''' </summary>
    Public Property Status As Integer
        Set(value As Integer)
            _Status = value
            StatusString = String.Empty
            NotifyPropertyChanged("Status")
        End Set
        Get
            Return _Status
        End Get
    End Property
#End Region

#Region "Nije za bazu"
    ''' <summary>
    ''' The assigned value is discarded; the setter exists only to raise PropertyChanged, and the
    ''' getter maps _Status through DajStatusString.
    ''' </summary>
    Public Property StatusString As String
        Set(value As String)
            NotifyPropertyChanged("StatusString")
        End Set
        Get
            Return DajStatusString()
        End Get
    End Property
    Public Property ProizvodArtikal As RadniNalogProizvod
        Set(value As RadniNalogProizvod)
            _ProizvodArtikal = value
            NotifyPropertyChanged("ProizvodArtikal")
        End Set
        Get
            Return _ProizvodArtikal
        End Get
    End Property
#End Region


#End Region

#Region "Metode"
    ''' <summary>
    ''' Copies one product-table row into ProizvodArtikal after Clean, marking it as an edit. Text
    ''' columns go through ToString, so DBNull becomes an empty string. Rbr, IDMjera, IDPorez and
    ''' Kolicina are assigned without conversion, so the row must hold values there.
    ''' </summary>
    Public Function UrediArtikal(ByVal redak As DataRow) As Byte
        Dim m_info = ProizvodArtikal
        With m_info
            .Clean()
            .RbrArtikal = redak("Rbr")
            .IDMjera = redak("IDMjera")
            .IDPorez = redak("IDPorez")
            .Sifra = redak("Sifra").ToString
            .Naziv = redak("Naziv").ToString
            .Komentar = redak("Komentar").ToString
            .Napomena = (redak("Napomena")).ToString
            .Kolicina = redak("Kolicina")
            .Dodatno1 = redak("Dodatni1").ToString
            .Dodatno2 = redak("Dodatni2").ToString
            .Dodatno3 = redak("Dodatni3").ToString
            .Dodatno4 = redak("Dodatni4").ToString
            .Dodatno5 = redak("Dodatni5").ToString
            .Dodatno6 = redak("Dodatni6").ToString
            .IsEditMode = True
        End With
    End Function
    ''' <summary>
    ''' Any status other than -1, 0 or 1 shows as an empty string.
    ''' </summary>
    Private Function DajStatusString() As String
        Dim stringic = String.Empty
        Select Case _Status
            Case -1
                stringic = "U pripremi"
            Case 0
                stringic = "U radu"
            Case 1
                stringic = "Gotov"
        End Select
        Return stringic
    End Function
    ''' <summary>
    ''' Returns one more than the largest ID in the product table. Example: IDs 3 and 7 give 8. On
    ''' an empty table, Compute returns DBNull, the conversion throws and is swallowed, and id stays
    ''' 0, so the result is 1.
    ''' </summary>
    Public Function DajNoviProizvodId() As Integer
        Dim id As Integer
        Try
            id = _TablicaProizvodi.Compute("MAX(Id)", String.Empty)
        Catch ex As Exception

        End Try
        id = id + 1
        Return id
    End Function
    ''' <summary>
    ''' Builds both in-memory tables. The first 15 product columns (ID to Dodatni6) and the first 10
    ''' consumption columns are positioned to receive the loaders' SELECT results by column index,
    ''' so adding or moving columns ahead of them breaks loading.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaProizvodi = New DataTable("Artikli")
        With _TablicaProizvodi
            With .Columns
                .Add("ID", GetType(Integer))
                .Add("Sifra", GetType(String))
                .Add("Naziv", GetType(String))
                .Add("Komentar", GetType(String))
                .Add("Napomena", GetType(String))
                .Add("Kolicina", GetType(Decimal))
                .Add("Rbr", GetType(Integer))
                .Add("IDMjera", GetType(Integer))
                .Add("IDPorez", GetType(Integer))
                .Add("Dodatni1", GetType(String))
                .Add("Dodatni2", GetType(String))
                .Add("Dodatni3", GetType(String))
                .Add("Dodatni4", GetType(String))
                .Add("Dodatni5", GetType(String))
                .Add("Dodatni6", GetType(String))
                ' Not filled by the loaders; SpremiNalog writes the new RadniNalogProizvodi row id
                ' here so consumption rows can be pointed at it.
                .Add("IDProizvodBaza", GetType(Integer))


                ' Rows added without an Rbr are numbered 1, 2, 3 and so on, while loaded rows
                ' carry the Rbr read from the database. Rbr is the key that consumption rows use
                ' through RbrArtikal.
                .Item("Rbr").AutoIncrement = True
                .Item("Rbr").AutoIncrementSeed = 1

                ' Non-null columns with fixed defaults, so every new row shows the texts "Uredi"
                ' and "Briši" without the caller setting them.
                .Add("Uredi", GetType(String))
                .Item("Uredi").AllowDBNull = False
                .Item("Uredi").DefaultValue = "Uredi"
                .Add("Brisi", GetType(String))
                .Item("Brisi").AllowDBNull = False
                .Item("Brisi").DefaultValue = "Briši"

            End With
        End With

        ' One row per consumed item. Artikal is 1 for an article and 0 for a service, the same
        ' flags the loaders select and SpremiNalog splits on when saving. NabCijena is filled only
        ' for articles.
        _TablicaUtrosak = New DataTable("Roba")
        With _TablicaUtrosak
            With .Columns
                .Add("IDProizvod", GetType(Integer))
                .Add("IDArtikal", GetType(Integer))
                .Add("Sifra", GetType(String))
                .Add("Naziv", GetType(String))
                .Add("Kolicina", GetType(Decimal))
                .Add("Cijena", GetType(Decimal))
                .Add("NabCijena", GetType(Decimal))
                .Add("Artikal", GetType(Integer))
                .Add("RbrArtikal", GetType(Integer))
                .Add("Rbr", GetType(Integer))
                .Item("Rbr").AutoIncrement = True
                .Item("Rbr").AutoIncrementSeed = 1
                .Add("Brisi", GetType(String))
                .Item("Brisi").AllowDBNull = False
                .Item("Brisi").DefaultValue = "Briši"
                ' An expression column that the DataTable computes itself, for example Cijena
                ' 12.50 × Kolicina 2 = 25.00. It cannot be written and becomes NULL when either
                ' operand is NULL.
                .Add("Ukupno", GetType(Decimal), "Cijena * Kolicina")
            End With
        End With

        ' Attached here, before either loader adds rows, so rows loaded from the database already
        ' update IznosUtrosak.
        AddHandler TablicaUtrosak.RowChanged, AddressOf TablicaUtrosak_RowChanged
        AddHandler TablicaUtrosak.RowDeleted, AddressOf TablicaUtrosak_RowChanged
    End Function
    ''' <summary>
    ''' Sets Broj to the highest number among orders whose Datum falls in the same year as _Datum,
    ''' plus one, or 1 when that year has none. Example: numbers 1 and 14 in that year give 15. A
    ''' database error is shown in a message box and Broj keeps its previous value.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()
                Dim k As New SQLiteCommand("Select ifnull(MAX(Broj),0)+1 FROM RadniNalog WHERE strftime('%Y',Datum) = strftime('%Y',@Datum)", konekcija)
                k.Parameters.AddWithValue("@Datum", _Datum)

                Dim novi_broj As Object = k.ExecuteScalar
                ' Assigned through the property so the form sees the new number; the scalar is
                ' converted implicitly to Integer.
                Broj = novi_broj

            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly + vbCritical, "Greška - novi broj naloga")
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Returns True when no other order in the same year as _Datum already uses _Broj. For a saved
    ''' order, its own row is excluded by ID. Example: editing order 5 with number 14, where only
    ''' row 5 has 14, counts 0 and gives True. After an error is shown, the function ends without a
    ''' Return and yields False.
    ''' </summary>
    Public Function provjeriBroj() As Boolean
        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()
                Dim temp = "Select count(*) FROM RadniNalog WHERE strftime('%Y',Datum) = strftime('%Y',@Datum) AND Broj = " + _Broj.ToString
                If _IDNalog > -1 Then temp += " AND ID <> " + _IDNalog.ToString
                Dim k As New SQLiteCommand(temp, konekcija)
                k.Parameters.AddWithValue("@Datum", _Datum)

                Dim provjera As Object = k.ExecuteScalar

                Return CInt(provjera) = 0
            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly + vbCritical, "Greška - novi broj radnog naloga")
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Copies another order's Komentar, Napomena, partner, product lines and consumption lines into
    ''' this new order. The queries read three result sets in sequence. Unlike PopuniUredi, the
    ''' consumption prices here come from the current Artikli and Usluge catalogue (T4, T6), not
    ''' from the stored order lines.
    ''' </summary>
    Private Function PopuniKao(ByVal _InterniIDNalog As Integer) As Byte
        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()
                ' The third statement unions articles (flag 1, with NabCijena) and services (flag
                ' 0, NabCijena NULL). RbrArtikal is selected as NULL and filled in after loading,
                ' and the whole union is sorted by Rbr.
                Dim query As New SQLiteCommand("SELECT 
                        Komentar, 
                        Napomena,
                        IDPartner
                    FROM RadniNalog WHERE ID = @IDRadniNalog;
                    SELECT 
                        ID, 
                        Sifra, 
                        Naziv, 
                        Komentar, 
                        Napomena, 
                        Kolicina, 
                        Rbr,
                        IDMjera,
                        IDPorez,
                        Dodatni1,
                        Dodatni2,
                        Dodatni3,
                        Dodatni4,
                        Dodatni5,
                        Dodatni6
                    FROM 
                        RadniNalogProizvodi
                    WHERE IDRadniNalog = @IDRadniNalog ORDER BY Rbr;
                    SELECT 
                        IDNalogProizvod, 
                        IDArtikal, 
                        Sifra, 
                        Naziv, 
                        T3.Kolicina, 
                        T4.Cijena, 
                        T4.NabCijena, 
                        1, 
                        NULL, 
                        Rbr 
                    FROM RadniNalogRoba T3 INNER JOIN Artikli T4 ON T3.IDArtikal = T4.ID 
                    WHERE IDNalogProizvod IN 
                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =@IDRadniNalog)
                    UNION 
                    SELECT 
                        IDNalogProizvod, 
                        IDUsluga, 
                        Sifra, 
                        Naziv, 
                        T5.Kolicina, 
                        T6.Cijena, 
                        NULL, 
                        0, 
                        NULL, 
                        Rbr 
                    FROM RadniNalogUsluge  T5 INNER JOIN Usluge T6 ON T5.IDUsluga = T6.ID 
                    WHERE IDNalogProizvod IN (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =@IDRadniNalog) ORDER BY Rbr", konekcija)
                query.Parameters.AddWithValue("@IDRadniNalog", _InterniIDNalog)
                ' CloseConnection makes closing the reader also close the connection opened above.
                Dim citac As SQLiteDataReader = query.ExecuteReader(CommandBehavior.CloseConnection)
                If citac.Read Then
                    _Komentar = (citac("Komentar")).ToString
                    _Napomena = (citac("Napomena")).ToString
                    ' An empty text form of IDPartner covers NULL, which then maps to -2.
                    _IDPartner = IIf((citac("IDPartner").ToString).Length > 0, citac("IDPartner"), -2)
                End If
                citac.NextResult()
                Dim new_data_row As DataRow
                ' Values are copied by position, so the SELECT column order must match the table's
                ' leading columns. ID receives the source line's database ID, which the linking
                ' loop below relies on.
                While citac.Read
                    new_data_row = _TablicaProizvodi.NewRow
                    For i As Integer = 0 To citac.FieldCount - 1
                        new_data_row(i) = citac(i)
                    Next
                    _TablicaProizvodi.Rows.Add(new_data_row)
                End While
                citac.NextResult()
                While citac.Read
                    new_data_row = _TablicaUtrosak.NewRow
                    For i As Integer = 0 To citac.FieldCount - 1
                        new_data_row(i) = citac(i)
                    Next
                    ' Each Rows.Add raises RowChanged, so IznosUtrosak is recomputed as lines
                    ' arrive.
                    _TablicaUtrosak.Rows.Add(new_data_row)
                End While
                citac.Close
                citac = Nothing

                'Nadi DB ID artikla

                For i As Integer = 0 To _TablicaProizvodi.Rows.Count - 1
                    ' Each consumption row's IDProizvod still holds the database ID of its product
                    ' line. Copying that line's Rbr into RbrArtikal gives the in-memory link that
                    ' SpremiNalog uses. Example: product ID 42 with Rbr 2 gives its consumption
                    ' rows RbrArtikal 2.
                    For Each red As DataRow In _TablicaUtrosak.Select("IDProizvod = " + _TablicaProizvodi.Rows(i)("ID").ToString)
                        red("RbrArtikal") = _TablicaProizvodi.Rows(i)("Rbr")
                    Next
                Next
            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly + vbCritical, "Greška - popunjavanje naloga")
            End Try

        End Using
    End Function
    ''' <summary>
    ''' Loads the order _IDNalog for editing, including number, date and operator. It fills both
    ''' tables the same way PopuniKao does, but takes consumption prices from the stored
    ''' RadniNalogRoba and RadniNalogUsluge columns (T3, T5), so later catalogue price changes do
    ''' not alter a saved order.
    ''' </summary>
    Private Function PopuniUredi() As Byte
        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()
                Dim query As New SQLiteCommand("SELECT 
                            Broj, 
                            Datum, 
                            IDOperater, 
                            Komentar, 
                            Napomena,
                            IDPartner
                        FROM 
                            RadniNalog 
                        WHERE ID = @IDRadniNalog;
                        SELECT 
                            ID, 
                            Sifra, 
                            Naziv, 
                            Komentar, 
                            Napomena, 
                            Kolicina, 
                            Rbr,
                            IDMjera,
                            IDPorez,
                            Dodatni1,
                            Dodatni2,
                            Dodatni3,
                            Dodatni4,
                            Dodatni5,
                            Dodatni6                        
                        FROM 
                            RadniNalogProizvodi
                        WHERE IDRadniNalog = @IDRadniNalog ORDER BY Rbr;
                        SELECT 
                            IDNalogProizvod, 
                            IDArtikal, 
                            Sifra, 
                            Naziv, 
                            T3.Kolicina, 
                            T3.Cijena, 
                            T3.NabCijena, 
                            1, 
                            NULL, 
                            Rbr 
                            FROM 
                                RadniNalogRoba T3 INNER JOIN Artikli T4 ON T3.IDArtikal = T4.ID 
                            WHERE IDNalogProizvod IN 
                                (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =@IDRadniNalog)
                        UNION
                        SELECT 
                            IDNalogProizvod, 
                            IDUsluga, 
                            Sifra, 
                            Naziv, 
                            T5.Kolicina, 
                            T5.Cijena, 
                            NULL, 
                            0, 
                            NULL, 
                            Rbr 
                        FROM 
                            RadniNalogUsluge T5 INNER JOIN Usluge T6 ON T5.IDUsluga = T6.ID 
                        WHERE IDNalogProizvod IN 
                            (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =@IDRadniNalog) ORDER BY Rbr;", konekcija)
                query.Parameters.AddWithValue("@IDRadniNalog", _IDNalog)
                Dim citac As SQLiteDataReader = query.ExecuteReader(CommandBehavior.CloseConnection)
                If citac.Read Then
                    ' The Int64 and date values from the reader are converted implicitly. A NULL
                    ' Broj, Datum or IDOperater would throw and end up in the catch below.
                    _Broj = citac("Broj")
                    _Datum = citac("Datum")
                    _IDOperater = citac("IDOperater")
                    _Komentar = (citac("Komentar")).ToString
                    _Napomena = (citac("Napomena")).ToString
                    _IDPartner = IIf((citac("IDPartner").ToString).Length > 0, citac("IDPartner"), -2)
                End If
                citac.NextResult()
                Dim new_data_row As DataRow
                While citac.Read
                    new_data_row = _TablicaProizvodi.NewRow
                    For i As Integer = 0 To citac.FieldCount - 1
                        new_data_row(i) = citac(i)
                    Next
                    _TablicaProizvodi.Rows.Add(new_data_row)
                End While
                citac.NextResult()
                While citac.Read
                    new_data_row = _TablicaUtrosak.NewRow
                    For i As Integer = 0 To citac.FieldCount - 1
                        new_data_row(i) = citac(i)
                    Next
                    _TablicaUtrosak.Rows.Add(new_data_row)
                End While
                citac.Close
                citac = Nothing

                'Nadi DB ID artikla

                For i As Integer = 0 To _TablicaProizvodi.Rows.Count - 1
                    ' Same link step as in PopuniKao: the product line's Rbr becomes RbrArtikal on
                    ' every consumption row whose IDProizvod equals that line's database ID.
                    For Each red As DataRow In _TablicaUtrosak.Select("IDProizvod = " + _TablicaProizvodi.Rows(i)("ID").ToString)
                        red("RbrArtikal") = _TablicaProizvodi.Rows(i)("Rbr")
                    Next
                Next
            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly + vbCritical, "Greška - popunjavanje naloga")
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Saves the whole order in one transaction. It writes the header, clears and rewrites all
    ''' product, article and service lines, and adjusts finished-goods and article stock when the
    ''' stored RobaSkinuta is 1. On success it commits and returns True, and a new order takes its
    ''' database ID. Any failure shows a message box, rolls back and returns False.
    ''' </summary>
    Public Function SpremiNalog() As Boolean
        Dim konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
        Try
            Dim transakcija As SQLiteTransaction = Nothing
            Try
                Dim radni_nalog = _IDNalog
                konekcija.Open()
                transakcija = konekcija.BeginTransaction
                Dim ids() As DataRow = Nothing

                ' An existing order has a non-negative ID, so it is updated and its old child rows
                ' are replaced.
                Dim promjena As Boolean = radni_nalog > -1
                Dim error_msg As String = " - unos naloga"
                Dim temp_sql As String = String.Empty
                Dim primjeni_skladiste_artikal As Boolean = False
                Dim primjeni_skladiste_proizvodi As Boolean = False
                If promjena = False Then
                    temp_sql = "INSERT INTO RadniNalog(
                                Broj, 
                                Datum, 
                                IDOperater,   
                                Komentar, 
                                Napomena,
                                IDPartner ) 
                            VALUES (
                                @Broj, 
                                @Datum, 
                                @IDOperater, 
                                @Komentar, 
                                @Napomena,
                                @IDPartner );
                            SELECT last_insert_rowid()"
                Else
                    ' The ID is an Integer, so the text appended to the statement is only digits.
                    temp_sql = "UPDATE RadniNalog SET 
                                Broj=@Broj, 
                                Datum=@Datum, 
                                IDOperater=@IDOperater, 
                                Komentar=@Komentar, 
                                Napomena=@Napomena, 
                                IDPartner=@IDPartner 
                             WHERE ID = " + radni_nalog.ToString


                End If
                Dim sqlk As New SQLiteCommand(temp_sql, konekcija)
                sqlk.Transaction = transakcija
                With sqlk.Parameters
                    .AddWithValue("@Broj", _Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@IDOperater", _IDOperater)
                    .AddWithValue("@Komentar", _Komentar)
                    .AddWithValue("@Napomena", _Napomena)
                    .AddWithValue("@IDPartner", _IDPartner)
                End With
                Dim res As Boolean = False
                If promjena = False Then
                    Dim id_radnog_naloga As Object
                    ' The INSERT and SELECT last_insert_rowid() run as one command, and
                    ' ExecuteScalar returns the new order's row id.
                    id_radnog_naloga = sqlk.ExecuteScalar
                    If Not id_radnog_naloga Is Nothing AndAlso Not id_radnog_naloga.Equals(DBNull.Value) Then
                        radni_nalog = id_radnog_naloga
                        res = True
                    End If
                Else
                    ' An update that touches no row, for example because the order was deleted in
                    ' the meantime, leaves res False, and the exception below rolls everything
                    ' back.
                    res = sqlk.ExecuteNonQuery() > 0
                End If

                ' The header parameters are removed here; the following statements build the order
                ' ID into their text instead.
                sqlk.Parameters.Clear()

                ' When editing, the stock effects of the saved version are undone before its child
                ' rows are deleted. The undo statements read the old RadniNalogProizvodi and
                ' RadniNalogRoba rows, so deleting first would leave nothing to sum. Both flags
                ' come from the stored RobaSkinuta column (what the order moved on stock), not from
                ' the in-memory Status, and the UPDATE above does not change it.
                If res = True And promjena = True Then
                    'Prije brisanja vrati količine gotovim proizvodima
                    Dim zapis As Object = Nothing

                    temp_sql = "SELECT RobaSkinuta FROM RadniNalog WHERE ID =" + radni_nalog.ToString + ""

                    sqlk.CommandText = temp_sql
                    zapis = sqlk.ExecuteScalar

                    If Not zapis Is Nothing AndAlso Not zapis.Equals(DBNull.Value) Then
                        primjeni_skladiste_artikal = CInt(zapis) = 1
                    End If
                    temp_sql = "SELECT RobaSkinuta FROM RadniNalog WHERE ID =" + radni_nalog.ToString + ""

                    sqlk.CommandText = temp_sql
                    zapis = sqlk.ExecuteScalar

                    If Not zapis Is Nothing AndAlso Not zapis.Equals(DBNull.Value) Then
                        primjeni_skladiste_proizvodi = CInt(zapis) = 1
                    End If


                    ' A stored RobaSkinuta of 1 means finished products were already added to
                    ' stock. They are taken off here and added back from the new rows further
                    ' down. Quantities are summed per product, so two lines of the same product
                    ' with 2 and 3 come off as 5.
                    If primjeni_skladiste_proizvodi Then

                        temp_sql = "UPDATE GotoviProizvodiSkladiste SET Kolicina = Kolicina - 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + " AND IDProizvod = GotoviProizvodiSkladiste.Id
                                                                                )
                                 WHERE ID IN (
                                                SELECT IDProizvod FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + "
                                             )"

                        sqlk.CommandText = temp_sql
                        sqlk.ExecuteNonQuery()
                    End If


                    If primjeni_skladiste_artikal Then


                        temp_sql = "UPDATE Artikli SET Kolicina = Kolicina + 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + ") AND IDArtikal = Artikli.Id
                                                                                )
                                 WHERE ID IN (
                                                 SELECT IDArtikal FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + ")
                                             )"

                        sqlk.CommandText = temp_sql
                        sqlk.ExecuteNonQuery()
                    End If


                    ' The service and article rows are found through the order's product-line IDs,
                    ' so they must be deleted before RadniNalogProizvodi, or their subqueries
                    ' would match nothing.
                    temp_sql = "DELETE FROM  RadniNalogRoba WHERE IDNalogProizvod IN 
                                    (SELECT Id FROM  RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + ")"

                    sqlk.CommandText = temp_sql
                    sqlk.ExecuteNonQuery()

                    temp_sql = "DELETE FROM  RadniNalogUsluge WHERE IDNalogProizvod IN 
                                    (SELECT Id FROM  RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + ")"

                    sqlk.CommandText = temp_sql
                    sqlk.ExecuteNonQuery()

                    temp_sql = "DELETE FROM  RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString

                    sqlk.CommandText = temp_sql
                    sqlk.ExecuteNonQuery()
                    ' Set regardless of how many rows the deletes removed, so an order that had no
                    ' lines still saves.
                    res = True
                End If

                If res = True Then
                    If promjena = False Then
                        ' Only new orders get a RadniNalogVeza row, keyed by the same ID; edits
                        ' leave it alone.
                        temp_sql = "INSERT INTO RadniNalogVeza(ID) VALUES(" + radni_nalog.ToString + ")"
                        sqlk.CommandText = temp_sql
                        sqlk.ExecuteNonQuery()
                    End If


                    ' The parameters are declared once; their values are reassigned for each
                    ' product line and reused by the stock lookup, the stock insert and the line
                    ' insert.
                    With sqlk.Parameters
                        .Clear()
                        .Add("@Sifra", DbType.String)
                        .Add("@Naziv", DbType.String)
                        .Add("@Kolicina", DbType.Decimal)
                        .Add("@Komentar", DbType.String)
                        .Add("@Dodatno", DbType.String)
                        .Add("@Rbr", DbType.Int32)
                        .Add("@IDProizvod", DbType.Int32)
                        .Add("@IDMjera", DbType.Int32)
                        .Add("@IDPorez", DbType.Int32)
                        For i = 1 To 6
                            .Add("@Dodatni" + i.ToString, DbType.String)
                        Next

                    End With

                    ' Product lines are written in Rbr order with Rbr rewritten to 1..n, so gaps
                    ' close. Example: in-memory Rbr 1, 3, 4 are saved as 1, 2, 3. The in-memory
                    ' Rbr is left unchanged, and the RbrArtikal link still uses it.
                    ids = _TablicaProizvodi.Select(String.Empty, "Rbr")

                    For i = 0 To ids.Length - 1
                        sqlk.Parameters("@Sifra").Value = ids(i)("Sifra")
                        sqlk.Parameters("@Naziv").Value = ids(i)("Naziv")
                        sqlk.Parameters("@Kolicina").Value = ids(i)("Kolicina")
                        sqlk.Parameters("@Komentar").Value = ids(i)("Komentar")
                        sqlk.Parameters("@Dodatno").Value = ids(i)("Napomena")
                        sqlk.Parameters("@IDMjera").Value = ids(i)("IDMjera")
                        sqlk.Parameters("@IDPorez").Value = ids(i)("IDPorez")
                        sqlk.Parameters("@Rbr").Value = i + 1


                        For j = 1 To 6
                            sqlk.Parameters("@Dodatni" + j.ToString).Value = ids(i)("Dodatni" + j.ToString)
                        Next
                        Dim Id_proizvod_skladiste As Object
                        ' The finished-goods stock row is matched by Sifra. When none exists, one
                        ' is created from this line's name, unit, Napomena (as Dodatno) and
                        ' Dodatni1 to Dodatni6; its Kolicina is not set here.
                        temp_sql = "SELECT Id FROM GotoviProizvodiSkladiste WHERE Sifra = @Sifra"

                        sqlk.CommandText = temp_sql

                        Id_proizvod_skladiste = sqlk.ExecuteScalar
                        If Id_proizvod_skladiste Is Nothing OrElse Id_proizvod_skladiste.Equals(DBNull.Value) Then

                            temp_sql = "INSERT INTO GotoviProizvodiSkladiste(Sifra, Naziv, IDMjera, Dodatno "

                            For j = 1 To 6
                                temp_sql += ",Dodatni" + j.ToString
                            Next


                            temp_sql += ") VALUES (@Sifra, @Naziv, @IDMjera, @Dodatno"

                            For j = 1 To 6
                                temp_sql += ",@Dodatni" + j.ToString
                            Next

                            temp_sql += "  );
                            SELECT last_insert_rowid()"
                            sqlk.CommandText = temp_sql

                            Id_proizvod_skladiste = sqlk.ExecuteScalar
                        End If

                        ' The product line stores the stock product's ID, or NULL when neither the
                        ' lookup nor the insert produced one.
                        If Not Id_proizvod_skladiste Is Nothing AndAlso Not Id_proizvod_skladiste.Equals(DBNull.Value) Then
                            sqlk.Parameters("@IDProizvod").Value = CInt(Id_proizvod_skladiste)
                        Else
                            sqlk.Parameters("@IDProizvod").Value = DBNull.Value
                        End If


                        temp_sql = "INSERT INTO RadniNalogProizvodi(
                                    IDRadniNalog, 
                                    IDProizvod,
                                    Sifra,
                                    Naziv,
                                    Kolicina, 
                                    Komentar, 
                                    Napomena, 
                                    Rbr,
                                    IDMjera,
                                    IDPorez"

                        For j = 1 To 6
                            temp_sql += ",Dodatni" + j.ToString + vbNewLine
                        Next

                        ' The order ID is placed directly in the VALUES text, while every line
                        ' field goes through the parameters set above.
                        temp_sql += ") 
                                  VALUES (" + vbNewLine + radni_nalog.ToString + "
                                        , @IDProizvod
                                        , @Sifra
                                        , @Naziv
                                        , @Kolicina
                                        , @Komentar
                                        , @Dodatno
                                        , @Rbr
                                        , @IDMjera
                                        , @IDPorez"
                        For j = 1 To 6
                            temp_sql += ",@Dodatni" + j.ToString + vbNewLine
                        Next

                        temp_sql += ");
                            SELECT last_insert_rowid()"

                        sqlk.CommandText = temp_sql

                        ' The variable now holds the new RadniNalogProizvodi row id. It is kept in
                        ' IDProizvodBaza so the consumption rows saved below can point at this
                        ' line.
                        Id_proizvod_skladiste = sqlk.ExecuteScalar
                        If Not Id_proizvod_skladiste Is Nothing AndAlso Not Id_proizvod_skladiste.Equals(DBNull.Value) Then
                            ids(i)("IDProizvodBaza") = CInt(Id_proizvod_skladiste)
                        End If
                    Next

                    ' Adds the newly saved line quantities to finished-goods stock. Together with
                    ' the earlier subtraction, an edit from 5 to 8 of one product nets +3.
                    If primjeni_skladiste_proizvodi Then

                        temp_sql = "UPDATE GotoviProizvodiSkladiste SET Kolicina = Kolicina + 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + " AND IDProizvod = GotoviProizvodiSkladiste.Id
                                                                                )
                                 WHERE ID IN (
                                                SELECT IDProizvod FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + "
                                             )"

                        sqlk.CommandText = temp_sql
                        sqlk.ExecuteNonQuery()
                    End If
                    If _TablicaUtrosak.Rows.Count > 0 Then

                        ' Each consumption row whose RbrArtikal matches a product's in-memory Rbr
                        ' gets that product's new database line ID, and its Rbr is renumbered 1..n
                        ' within the product. Example: three rows under product Rbr 2 become Rbr
                        ' 1, 2, 3 with the same IDProizvod.
                        For i = 0 To _TablicaProizvodi.Rows.Count - 1
                            ids = _TablicaUtrosak.Select("RbrArtikal = " & _TablicaProizvodi.Rows(i)("Rbr").ToString, "Rbr")
                            For j = 0 To ids.Length - 1
                                ids(j)("IDProizvod") = _TablicaProizvodi.Rows(i)("IDProizvodBaza")
                                ids(j)("Rbr") = j + 1
                            Next
                        Next

                        ids = _TablicaUtrosak.Select(String.Empty, "Rbr")

                        With sqlk.Parameters
                            .Clear()
                            .Add("@IDNalogProizvod", DbType.Int32)
                            .Add("@IDArtikal", DbType.Int32)
                            .Add("@Kolicina", DbType.Decimal)
                            .Add("@Cijena", DbType.Decimal)
                            .Add("@NabCijena", DbType.Decimal)
                            .Add("@Rbr", DbType.Int32)
                        End With
                        ' Service rows (Artikal = 0) go to RadniNalogUsluge without NabCijena; the
                        ' @NabCijena parameter simply stays unused for them.
                        ids = _TablicaUtrosak.Select("Artikal = 0")
                        If ids.Length > 0 Then
                            temp_sql = "INSERT INTO RadniNalogUsluge(
                                        IDNalogProizvod, 
                                        IDUsluga, 
                                        Kolicina, 
                                        Cijena, 
                                        Rbr) 
                                    VALUES (
                                        @IDNalogProizvod, 
                                        @IDArtikal, 
                                        @Kolicina, 
                                        @Cijena, 
                                        @Rbr) "
                            sqlk.CommandText = temp_sql
                            For i = 0 To ids.Length - 1
                                With sqlk.Parameters
                                    .Item("@IDNalogProizvod").Value = ids(i)("IDProizvod")
                                    .Item("@IDArtikal").Value = ids(i)("IDArtikal")
                                    .Item("@Kolicina").Value = ids(i)("Kolicina")
                                    .Item("@Cijena").Value = ids(i)("Cijena")
                                    .Item("@Rbr").Value = ids(i)("Rbr")
                                End With
                                sqlk.ExecuteNonQuery()
                            Next
                        End If

                        ' Article rows (Artikal = 1) go to RadniNalogRoba with both prices.
                        ids = _TablicaUtrosak.Select("Artikal = 1")
                        If ids.Length > 0 Then
                            temp_sql = "INSERT INTO RadniNalogRoba(
                                        IDNalogProizvod, 
                                        IDArtikal, 
                                        Kolicina, 
                                        Cijena, 
                                        NabCijena, 
                                        Rbr) 
                                     VALUES (
                                        @IDNalogProizvod ,
                                        @IDArtikal, 
                                        @Kolicina, 
                                        @Cijena, 
                                        @NabCijena, 
                                        @Rbr) "
                            sqlk.CommandText = temp_sql
                            For i = 0 To ids.Length - 1
                                With sqlk.Parameters
                                    .Item("@IDNalogProizvod").Value = ids(i)("IDProizvod")
                                    .Item("@IDArtikal").Value = ids(i)("IDArtikal")
                                    .Item("@Kolicina").Value = ids(i)("Kolicina")
                                    .Item("@Cijena").Value = ids(i)("Cijena")
                                    .Item("@NabCijena").Value = ids(i)("NabCijena")
                                    .Item("@Rbr").Value = ids(i)("Rbr")
                                End With
                                sqlk.ExecuteNonQuery()
                            Next
                            'Treba ažurirati stanja u skladištu artikala ako je to potrebno

                            If primjeni_skladiste_artikal Then

                                ' Subtracts the newly saved article consumption, again summed per
                                ' article over all of the order's lines. Combined with the earlier
                                ' add-back, an article changed from 4 to 6 nets −2. This runs only
                                ' inside the article branch, that is, only when article rows
                                ' exist.
                                temp_sql = "UPDATE Artikli SET Kolicina = Kolicina - 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + ") AND IDArtikal = Artikli.Id
                                                                                )
                                          WHERE ID IN (
                                                 SELECT IDArtikal FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" + radni_nalog.ToString + ")
                                             )"

                                sqlk.CommandText = temp_sql
                                sqlk.ExecuteNonQuery()
                            End If
                        End If


                    End If

                    res = True
                End If

                ' Assigning the function name sets the value that the final Return passes back.
                SpremiNalog = res
                If SpremiNalog Then
                    transakcija.Commit()
                    ' _IDNalog changes only after a successful commit, so a failed insert leaves
                    ' the object marked as new. No PropertyChanged is raised for it here.
                    _IDNalog = radni_nalog
                Else
                    ' Thrown deliberately so a failed header write takes the same rollback path as
                    ' any database error.
                    Throw New Exception(error_msg)
                End If

            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly + vbCritical, "Greška - unos naloga")
                ' The transaction is Nothing when Open or BeginTransaction itself failed, and then
                ' there is nothing to roll back.
                If transakcija IsNot Nothing Then transakcija.Rollback()
                SpremiNalog = False
            Finally
                transakcija = Nothing
            End Try
        Finally
            ' Disposing the connection also closes it, on both success and failure.
            If Not konekcija Is Nothing Then
                konekcija.Dispose()
            End If
        End Try
        Return SpremiNalog
    End Function
    ''' <summary>
    ''' Fills four autocomplete lists with codes and names. Finished products (tag -1) go to the
    ''' _proizvod lists. Active articles (tag 1) and all services (tag 0) go to auto_sifra and
    ''' auto_naziv. The first result set holds codes and the second holds names. Entries are
    ''' appended to whatever the collections already contain.
    ''' </summary>
    Public Function PopuniAutoString(ByVal auto_sifra As AutoCompleteStringCollection, ByVal auto_naziv As AutoCompleteStringCollection, ByVal auto_sifra_proizvod As AutoCompleteStringCollection, ByVal auto_naziv_proizvod As AutoCompleteStringCollection) As Byte
        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()
                Dim query As New SQLiteCommand("SELECT 
                                                        Sifra, -1 
                                                    FROM GotoviProizvodiSkladiste WHERE Aktivan = 1
                                                    UNION 
                                                    SELECT 
                                                        Sifra, 1 
                                                    FROM Artikli WHERE aktivan = 1 
                                                    UNION 
                                                    SELECT 
                                                        Sifra, 0 
                                                    FROM Usluge;
                                                    SELECT 
                                                        Naziv, -1 
                                                    FROM GotoviProizvodiSkladiste WHERE Aktivan = 1
                                                    UNION 
                                                    SELECT 
                                                        Naziv, 1 
                                                    FROM Artikli WHERE aktivan = 1 
                                                    UNION 
                                                    SELECT 
                                                        Naziv, 0 
                                                    FROM Usluge ", konekcija)


                Dim citac As SQLiteDataReader = query.ExecuteReader(CommandBehavior.CloseConnection)
                With citac
                    While .Read
                        ' The tag column is compared through its text form, so the numeric -1 from
                        ' SQLite matches the string "-1".
                        If citac(1).ToString = "-1" Then
                            auto_sifra_proizvod.Add(.Item(0).ToString)
                        Else
                            auto_sifra.Add(.Item(0).ToString)
                        End If
                    End While
                    .NextResult()
                    While .Read

                        If .Item(1).ToString = "-1" Then
                            auto_naziv_proizvod.Add(.Item(0).ToString)
                        Else
                            auto_naziv.Add(.Item(0).ToString)
                        End If

                    End While

                    .Close()
                End With
                citac = Nothing
            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly + vbCritical, "Greška - popunjavanje autostring")
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Completes ProizvodArtikal from the first finished-goods stock row that matches. With sta = 0
    ''' it looks up by Sifra and fills Naziv; otherwise it looks up by Naziv and fills Sifra. Both
    ''' ways fill IDMjera and Dodatno1 to Dodatno6. With no match, the object is left unchanged.
    ''' </summary>
    Public Function PopuniProizvodAutoUnos(ByVal sta As Integer) As String
        Dim vrati_string = String.Empty
        ' KOLONA and UVJET are placeholders replaced below by fixed column names, while the user's
        ' value is passed only as @parametar.
        Dim tekst_sql = "SELECT KOLONA, IDMjera "
        For i = 1 To 6
            tekst_sql += ", Dodatni" + i.ToString
        Next
        tekst_sql += " FROM GotoviProizvodiSkladiste WHERE UVJET = @parametar"
        If sta = 0 Then
            tekst_sql = tekst_sql.Replace("KOLONA", "Naziv").Replace("UVJET", "Sifra")
        Else
            tekst_sql = tekst_sql.Replace("KOLONA", "Sifra").Replace("UVJET", "Naziv")
        End If
        Using konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()
                Dim query As New SQLiteCommand(tekst_sql, konekcija)
                ' IIf evaluates both properties, but only the one matching the lookup direction
                ' becomes the parameter value.
                query.Parameters.AddWithValue("@parametar", CStr(IIf(sta = 0, _ProizvodArtikal.Sifra, _ProizvodArtikal.Naziv)))

                Dim citac As SQLiteDataReader = query.ExecuteReader(CommandBehavior.CloseConnection)
                If citac.Read Then
                    If sta = 0 Then
                        _ProizvodArtikal.Naziv = citac(0)
                        _ProizvodArtikal.IDMjera = citac(1)
                    Else
                        _ProizvodArtikal.Sifra = citac(0)
                        _ProizvodArtikal.IDMjera = citac(1)
                    End If
                    _ProizvodArtikal.Dodatno1 = (citac("Dodatni1")).ToString
                    _ProizvodArtikal.Dodatno2 = (citac("Dodatni2")).ToString
                    _ProizvodArtikal.Dodatno3 = (citac("Dodatni3")).ToString
                    _ProizvodArtikal.Dodatno4 = (citac("Dodatni4")).ToString
                    _ProizvodArtikal.Dodatno5 = (citac("Dodatni5")).ToString
                    _ProizvodArtikal.Dodatno6 = (citac("Dodatni6")).ToString
                End If
            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly + vbCritical, "Greška - popunjavanje proizvoda")
            End Try
        End Using
        Return vrati_string
    End Function
#End Region

#Region "Notify"
    ''' <summary>
    ''' Public, so code outside the setters can also raise a change notification for any property
    ''' name.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

#Region "Dispose"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The first call drops the references to both tables; the disposing argument does not
        ' change what happens, and later calls only set the flag again.
        If Not Me.disposedValue Then
            _TablicaProizvodi = Nothing
            _TablicaUtrosak = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
