' Keeps an in-memory table of service receipt items and a small history table for one selected
' item, exposed through bindable properties that raise PropertyChanged. Popuni loads every item
' whose receipt date lies in the widest date range requested so far. Filtriraj builds a DataTable
' filter expression from the current criteria, sums the matching quantities and raises
' FilterPromijenjen so views can apply the filter themselves. Changing a date queries the database
' again only when the range grows; every other criterion is applied in memory. Setting
' IDPrimkaArtikal reloads the history of the receipt that item belongs to.
Imports Tipovi
Imports System.Data.SQLite
Imports System.ComponentModel

Public Class ServisSkladiste
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' True while Popuni runs, and the date setters check it so a reload does not start during
    ''' another one. Popuni writes the backing field directly, so no notification is raised for a
    ''' load.
    ''' </summary>
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get

        Set(ByVal value As Boolean)
            _Popunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property
    Private _Popunjavam As Boolean

    ''' <summary>
    ''' Its column order is fixed by InicijalizirajTablice and must match the SELECT in Popuni,
    ''' because rows are copied by position.
    ''' </summary>
    Public Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli
        End Get

        Set(ByVal value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property
    Private _TablicaArtikli As DataTable

    Public Property TablicaPovijest As DataTable
        Get
            Return _TablicaPovijest
        End Get

        Set(ByVal value As DataTable)
            _TablicaPovijest = value
            NotifyPropertyChanged("TablicaPovijest")
        End Set
    End Property
    Private _TablicaPovijest As DataTable


    ''' <summary>
    ''' Reloads the item table for the whole stored range from _StariDatumOd to _StariDatumDo rather
    ''' than the current DatumOd and DatumDo. Narrowing the range later therefore needs only a new
    ''' filter.
    ''' </summary>
    Public Sub Popuni()
        Using konekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True

                Dim objPomocniObjekt As DataRow = Nothing
                ' Widens the stored range to whole days, with the start at midnight and the end at
                ' 23:59:59, so items from any time on the boundary days are included.
                Dim datumOd As New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim datumDo As New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)

                ' Rows are cleared before the query, so if it fails the table stays empty or
                ' partly filled and the error is only shown in a message box.
                _TablicaArtikli.Rows.Clear()
                konekcija.Open()
                ' The 17 selected columns line up with the first 17 table columns: T3.Naziv lands
                ' in PartnerString, T1.ID in IDPrimkaArtikal and T4.Naziv in Mjera. The LEFT JOINs
                ' let an item without a partner or measure still load, with null values in those
                ' columns.
                Dim strSql As String = "SELECT T2.Datum, T3.Naziv, T1.IDGrupa, T1.Naziv, T1.OpisKvara, T1.Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina, T2.IDPartner, T2.IDKontakt, T1.ID, T4.Naziv FROM ServisPrimkeArtikli T1 LEFT OUTER JOIN ServisPrimke T2 ON  T1.IDPrimka = T2.ID LEFT OUTER JOIN Partneri T3 ON T2.IDPartner = T3.ID LEFT OUTER JOIN Mjere T4 ON T1.IDMjera=T4.ID WHERE T2.Datum BETWEEN @DatumOd AND @DatumDo"
                Dim command As SQLiteCommand = New SQLiteCommand(strSql, konekcija)
                command.Parameters.AddWithValue("@DatumOd", datumOd)
                command.Parameters.AddWithValue("@DatumDo", datumDo)
                ' CloseConnection closes the connection together with the reader, and the Using
                ' block disposes it in any case.
                Dim myRead As SQLiteDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)

                While myRead.Read()
                    objPomocniObjekt = _TablicaArtikli.NewRow()
                    ' This is a positional copy, so reordering either the SELECT list or the table
                    ' columns breaks the mapping.
                    For i As Integer = 0 To myRead.FieldCount - 1
                        objPomocniObjekt(i) = myRead(i)
                    Next
                    ' GrupaString, the 18th column, is not in the query and is filled per row from
                    ' the group id. A null IDGrupa makes CInt fail and ends the load through the
                    ' Catch.
                    objPomocniObjekt("GrupaString") = bServis.DajGrupaString(CInt(objPomocniObjekt("IDGrupa")))
                    _TablicaArtikli.Rows.Add(objPomocniObjekt)
                End While

                myRead.Close()
                myRead = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                _Popunjavam = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Fills the history table with the receipt, its non-cancelled work orders and its delivery
    ''' notes for the item in _IDPrimkaArtikal. A value of -1 or below leaves the table empty.
    ''' </summary>
    Public Sub PopuniPovijest()
        _TablicaPovijest.Rows.Clear()

        If _IDPrimkaArtikal > -1 Then
            Using konekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim objPomocniObjekt As DataRow = Nothing

                    _TablicaPovijest.Clear()
                    konekcija.Open()
                    ' The subquery finds the receipt of the selected item, and each document
                    ' number is shown as its Broj, a slash and the four-digit year of its date.
                    ' Because the joins multiply, a receipt with two work orders and one delivery
                    ' note yields two rows, with the note repeated on each. Storno is tested in
                    ' the join condition, so the receipt row still appears when all its work
                    ' orders are cancelled.
                    Dim komanda As SQLiteCommand = New SQLiteCommand("SELECT T2.Broj ||'/' || strftime('%Y',T2.Datum), T2.Datum ,T2.ID, T3.Broj ||'/' || strftime('%Y',T3.Datum), T3.Datum, T3.ID, T4.Broj ||'/' || strftime('%Y',T4.Datum), T4.Datum, T4.ID FROM ServisPrimke T2 LEFT OUTER JOIN ServisRadniNalog T3 ON T2.ID = T3.IDPrimka AND T3.Storno = 0 LEFT OUTER JOIN ServisOtpremnice T4 ON T2.ID = T4.IDPrimka WHERE T2.ID =(SELECT IDPrimka FROM ServisPrimkeArtikli WHERE ID =@IDPrimkaArtikal)", konekcija)
                    komanda.Parameters.AddWithValue("@IDPrimkaArtikal", _IDPrimkaArtikal)
                    Dim tmpReader As SQLiteDataReader = komanda.ExecuteReader(CommandBehavior.CloseConnection)

                    While tmpReader.Read()
                        objPomocniObjekt = _TablicaPovijest.NewRow()
                        ' The nine query columns fill PrimkaString through OtpremnicaID by
                        ' position, and this query leaves the Racun columns as DBNull.
                        For i As Integer = 0 To tmpReader.FieldCount - 1
                            objPomocniObjekt(i) = tmpReader(i)
                        Next
                        _TablicaPovijest.Rows.Add(objPomocniObjekt)
                    End While

                    tmpReader.Close()
                    tmpReader = Nothing

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    _Popunjavam = False
                End Try
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Builds the empty schemas of both tables. It must run before Popuni or PopuniPovijest use
    ''' them, which the constructor ensures.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        Dim pomCollection As DataColumnCollection

        _TablicaArtikli = New DataTable("TablicaArtikli")
        pomCollection = _TablicaArtikli.Columns
        pomCollection.Add("Datum", GetType(System.DateTime))
        pomCollection.Add("PartnerString", GetType(System.String))
        pomCollection.Add("IDGrupa", GetType(System.Int32))
        pomCollection.Add("Naziv", GetType(System.String))
        pomCollection.Add("OpisKvar", GetType(System.String))
        pomCollection.Add("Komentar", GetType(System.String))
        ' Adds Dodatno1 to Dodatno6 in the same positions they have in the SELECT of Popuni.
        For i As Integer = 1 To 6
            pomCollection.Add("Dodatno" & i.ToString, GetType(System.String))
        Next
        pomCollection.Add("Kolicina", GetType(System.Decimal))
        pomCollection.Add("IDPartner", GetType(System.Int32))
        pomCollection.Add("IDKontakt", GetType(System.Int32))
        pomCollection.Add("IDPrimkaArtikal", GetType(System.Int32))
        pomCollection.Add("Mjera", GetType(System.String))
        pomCollection.Add("GrupaString", GetType(System.String))
        pomCollection = Nothing

        _TablicaPovijest = New DataTable("TablicaPovijest")
        pomCollection = _TablicaPovijest.Columns
        pomCollection.Add("PrimkaString", GetType(System.String))
        pomCollection.Add("PrimkaDatum", GetType(System.DateTime))
        pomCollection.Add("PrimkaID", GetType(System.Int32))
        pomCollection.Add("NalogString", GetType(System.String))
        pomCollection.Add("NalogDatum", GetType(System.DateTime))
        pomCollection.Add("NalogID", GetType(System.Int32))
        pomCollection.Add("OtpremnicaString", GetType(System.String))
        pomCollection.Add("OtpremnicaDatum", GetType(System.DateTime))
        pomCollection.Add("OtpremnicaID", GetType(System.Int32))
        pomCollection.Add("RacunString", GetType(System.String))
        pomCollection.Add("RacunDatum", GetType(System.DateTime))
        pomCollection.Add("RacunID", GetType(System.Int32))
    End Function

    'Filter listica artikala
    Public Event FilterPromijenjen()
    ''' <summary>
    ''' Holds the last expression built by Filtriraj. Filtriraj writes the field directly, so
    ''' listeners learn of a new filter from FilterPromijenjen, not from PropertyChanged.
    ''' </summary>
    Public Property FilterString As String
        Get
            Return _FilterString
        End Get

        Set(ByVal value As String)
            _FilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
    End Property
    Private _FilterString As String = String.Empty

    ''' <summary>
    ''' Setting an item id reloads its history before notifying, so bound views already see the
    ''' filled table. A value of -1 means no item is selected.
    ''' </summary>
    Public Property IDPrimkaArtikal As Integer
        Get
            Return _IDPrimkaArtikal
        End Get

        Set(ByVal value As Integer)
            _IDPrimkaArtikal = value
            PopuniPovijest()
            NotifyPropertyChanged("IDPrimkaArtikal")
        End Set
    End Property
    Private _IDPrimkaArtikal As Integer = -1

    ''' <summary>
    ''' A value of -1 means no partner filter. The filter is rebuilt only when the id actually
    ''' differs from the one kept in _StariIdPartner.
    ''' </summary>
    Public Property IDPartner As Integer
        Get
            Return _IDPartner
        End Get

        Set(ByVal value As Integer)
            _IDPartner = value

            If _IDPartner <> _StariIdPartner Then
                _StariIdPartner = _IDPartner
                Filtriraj()
            End If
            NotifyPropertyChanged("IDPartner")
        End Set
    End Property
    Private _StariIdPartner As Integer = -1
    Private _IDPartner As Integer = -1

    ''' <summary>
    ''' _StariDatumOd is the earliest start loaded so far, and only an earlier start triggers a
    ''' reload. For example, with data loaded from the 5th, setting the 1st reloads from the 1st.
    ''' Setting the 10th afterwards keeps the loaded rows and only narrows the filter.
    ''' </summary>
    Public Property DatumOd As Date
        Get
            Return _DatumOd
        End Get

        Set(ByVal value As Date)
            _DatumOd = value

            If _StariDatumOd > _DatumOd Then
                _StariDatumOd = _DatumOd
                If Popunjavam = False Then Popuni()
            End If
            Filtriraj()
            NotifyPropertyChanged("DatumOd")
        End Set
    End Property
    ''' <summary>
    ''' Mirrors DatumOd: the database is queried again only when the end date moves past the latest
    ''' end loaded so far.
    ''' </summary>
    Public Property DatumDo As Date
        Get
            Return _DatumDo
        End Get

        Set(ByVal value As Date)
            _DatumDo = value
            If _StariDatumDo < _DatumDo Then
                _StariDatumDo = _DatumDo
                If Popunjavam = False Then Popuni()
            End If
            Filtriraj()
            NotifyPropertyChanged("DatumDo")
        End Set
    End Property

    Private _DatumOd, _StariDatumOd As Date
    Private _DatumDo, _StariDatumDo As Date

    Public Property Naziv As String
        Get
            Return _Naziv
        End Get

        Set(ByVal value As String)
            _Naziv = value

            Filtriraj()
            NotifyPropertyChanged("Naziv")
        End Set
    End Property
    Private _Naziv As String = String.Empty
    ''' <summary>
    ''' Inserted unchanged after "IDGrupa In", so it must already be a parenthesised list such as
    ''' "(3,7)". An empty string turns the group filter off.
    ''' </summary>
    Public Property IDGrupa As String
        Get
            Return _IDGrupa
        End Get

        Set(ByVal value As String)
            _IDGrupa = value
            Filtriraj()
            NotifyPropertyChanged("IDGrupa")
        End Set
    End Property
    Private _IDGrupa As String = String.Empty
    Public Property OpisKvara As String
        Get
            Return _OpisKvara
        End Get

        Set(ByVal value As String)
            _OpisKvara = value

            Filtriraj()
            NotifyPropertyChanged("OpisKvara")
        End Set
    End Property
    Private _OpisKvara As String = String.Empty
    Public Property Komentar As String
        Get
            Return _Komentar
        End Get

        Set(ByVal value As String)
            _Komentar = value

            Filtriraj()
            NotifyPropertyChanged("Komentar")
        End Set
    End Property
    Private _Komentar As String = String.Empty
    Public Property Dodatno1 As String
        Get
            Return _Dodatno1
        End Get

        Set(ByVal value As String)
            _Dodatno1 = value

            Filtriraj()
            NotifyPropertyChanged("Dodatno1")
        End Set
    End Property
    Private _Dodatno1 As String = String.Empty
    Public Property Dodatno2 As String
        Get
            Return _Dodatno2
        End Get

        Set(ByVal value As String)
            _Dodatno2 = value

            Filtriraj()
            NotifyPropertyChanged("Dodatno2")
        End Set
    End Property
    Private _Dodatno2 As String = String.Empty
    Public Property Dodatno3 As String
        Get
            Return _Dodatno3
        End Get

        Set(ByVal value As String)
            _Dodatno3 = value

            Filtriraj()
            NotifyPropertyChanged("Dodatno3")
        End Set
    End Property
    Private _Dodatno3 As String = String.Empty
    Public Property Dodatno4 As String
        Get
            Return _Dodatno4
        End Get

        Set(ByVal value As String)
            _Dodatno4 = value

            Filtriraj()
            NotifyPropertyChanged("Dodatno4")
        End Set
    End Property
    Private _Dodatno4 As String = String.Empty
    Public Property Dodatno5 As String
        Get
            Return _Dodatno5
        End Get

        Set(ByVal value As String)
            _Dodatno5 = value

            Filtriraj()
            NotifyPropertyChanged("Dodatno5")
        End Set
    End Property
    Private _Dodatno5 As String = String.Empty
    Public Property Dodatno6 As String
        Get
            Return _Dodatno6
        End Get

        Set(ByVal value As String)
            _Dodatno6 = value

            Filtriraj()
            NotifyPropertyChanged("Dodatno6")
        End Set
    End Property
    Private _Dodatno6 As String = String.Empty


    Public Property GrupaString As String
        Get
            Return _GrupaString
        End Get

        Set(ByVal value As String)
            _GrupaString = value

            NotifyPropertyChanged("GrupaString")
        End Set
    End Property
    Private _GrupaString As String = "Odaberi"

    ''' <summary>
    ''' The sum of Kolicina over the rows matching the current filter, recomputed by Filtriraj.
    ''' </summary>
    Public Property KolicinaUkupno As Decimal
        Get
            Return _KolicinaUkupno
        End Get

        Set(ByVal value As Decimal)
            _KolicinaUkupno = value
            NotifyPropertyChanged("KolicinaUkupno")
        End Set
    End Property
    Private _KolicinaUkupno As Decimal

    ''' <summary>
    ''' The date range is always present, and each other criterion is appended only when set. For
    ''' example, partner 12 and Naziv "pump" add "And IDPartner = 12 And Naziv Like '%…%'" to the
    ''' range. The text inside the wildcards is passed through PripremiLike first.
    ''' </summary>
    Public Sub Filtriraj()

        ' Truncates the current range, not the loaded one, to whole days in the same way as
        ' Popuni.
        Dim datumOd As New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
        Dim datumDo As New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)

        _FilterString = "Datum >= " & Vratidatum(datumOd, False, True) & " And Datum <= " & Vratidatum(datumDo, True, True)

        If _IDPartner > -1 Then _FilterString = _FilterString & " And IDPartner = " & _IDPartner.ToString
        If _IDGrupa IsNot Nothing AndAlso _IDGrupa.Length > 0 Then _FilterString = _FilterString & " And IDGrupa In " & IDGrupa
        If _Naziv.Length > 0 Then _FilterString = _FilterString & " And Naziv Like '%" & PripremiLike(_Naziv) & "%'"
        If _OpisKvara.Length > 0 Then _FilterString = _FilterString & " AND OpisKvar LIKE '%" & PripremiLike(_OpisKvara) & "%'"
        If _Komentar.Length > 0 Then _FilterString = _FilterString & " AND Komentar LIKE '%" & PripremiLike(_Komentar) & "%'"
        If _Dodatno1.Length > 0 Then _FilterString = _FilterString & " AND Dodatno1  LIKE '%" & PripremiLike(_Dodatno1) & "%'"
        If _Dodatno2.Length > 0 Then _FilterString = _FilterString & " AND Dodatno2  LIKE '%" & PripremiLike(_Dodatno2) & "%'"
        If _Dodatno3.Length > 0 Then _FilterString = _FilterString & " AND Dodatno3  LIKE '%" & PripremiLike(_Dodatno3) & "%'"
        If _Dodatno4.Length > 0 Then _FilterString = _FilterString & " AND Dodatno4  LIKE '%" & PripremiLike(_Dodatno4) & "%'"
        If _Dodatno5.Length > 0 Then _FilterString = _FilterString & " AND Dodatno5  LIKE '%" & PripremiLike(_Dodatno5) & "%'"
        If _Dodatno6.Length > 0 Then _FilterString = _FilterString & " AND Dodatno6  LIKE '%" & PripremiLike(_Dodatno6) & "%'"

        Try
            ' When no row matches, Compute returns DBNull and CDec throws. The Catch turns that,
            ' and any malformed filter, into a total of 0.
            KolicinaUkupno = CDec(_TablicaArtikli.Compute("SUM(Kolicina)", _FilterString))
        Catch ex As Exception
            KolicinaUkupno = 0
        End Try

        ' Raised after every rebuild, even when the expression has not changed.
        RaiseEvent FilterPromijenjen()
    End Sub

    ''' <summary>
    ''' Starts with a range from today to the end of the current year. The tables must exist before
    ''' Popuni fills them. Filtriraj runs last so that the first filter and total match the loaded
    ''' data.
    ''' </summary>
    Public Sub New()
        _DatumOd = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 1)
        _StariDatumOd = _DatumOd
        _DatumDo = New Date(Now.Year, 12, 31, 23, 59, 59)
        _StariDatumDo = _DatumDo
        InicijalizirajTablice()
        Popuni()
        Filtriraj()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The names passed by the setters must equal the property names for bindings to pick up the
    ''' change.
    ''' </summary>
    Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
