Imports System.Xml.Serialization
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.ComponentModel


''' <summary>
''' Keeps purchase orders for a date range in an in-memory DataTable for binding and filtering,
''' loads the item lines of the selected order into a second table, and writes toggles, renumbering,
''' cancellation and deletion straight to the SQLite database. The table is loaded for the widest
''' date range requested so far, and the current range, partner and operator are applied on top of
''' it as a row filter string instead of a new query.
''' </summary>
Public Class Narudzbenice
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Header rows, one per order; created by InicijalizirajTablice and filled by Popuni for the
    ''' range from _StariDatumOd to _StariDatumDo.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Item lines of the order in _SelektiraniID only, rebuilt by PopuniArtikle each time the
    ''' selection changes.
    ''' </summary>
    Private _TablicaArtikli As DataTable
    Private m_SveUkupnoSUM As Decimal
    Private m_SveUkupnoMAX As Decimal
    Private m_SveUkupnoMIN As Decimal
    Private m_SveUkupnoAVG As Decimal
    Private m_DatumOd As Date
    Private m_DatumDo As Date
    Private m_Partner As Integer
    Private m_StringFilter As String = String.Empty
    ''' <summary>
    ''' Starts True, and Popuni clears it at the end of its load, so selection and date setters
    ''' cannot start queries until the first load is done. Renumeriraj and MrezaBrisiNarudzbenicu
    ''' set it again while they change m_Tablica.
    ''' </summary>
    Private _Popunjavam As Boolean = True
    ''' <summary>
    ''' -1 means no order is selected, and PopuniArtikle then empties the item table.
    ''' </summary>
    Private _SelektiraniID As Integer = -1
    Public Property SelektiraniID As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(value As Integer)
            _SelektiraniID = value
            ' Items are reloaded only when no refill or edit of the header table is in progress,
            ' so that selection changes made during one do not each run a query.
            If _Popunjavam = False Then
                PopuniArtikle()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Earliest and latest dates already loaded into m_Tablica. They only ever widen, and Popuni
    ''' queries with them instead of the current DatumOd/DatumDo.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date

    Public Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(value As DataTable)

        End Set
    End Property
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
        End Set
    End Property
    Public Property BindFilter As String
        Get
            Return m_StringFilter
        End Get
        Set

        End Set
    End Property
    Public Property DatumOd As Date
        Get
            Return m_DatumOd
        End Get
        Set(ByVal Value As Date)
            m_DatumOd = Value
            ' The database is queried again only when the new start is before anything loaded so
            ' far. If the table holds the current year from its start and DatumOd moves into that
            ' year, only the filter changes. If it moves to the previous year, _StariDatumOd
            ' follows and Popuni reloads the wider range.
            If _StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                If _Popunjavam = False Then
                    Popuni()
                End If
            End If
            FilterString()
        End Set
    End Property
    Public Property DatumDo As Date
        Get
            Return m_DatumDo
        End Get
        Set(ByVal Value As Date)
            m_DatumDo = Value
            ' Same widening rule as DatumOd, but toward later dates: only an end past the loaded
            ' end triggers Popuni.
            If _StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                If _Popunjavam = False Then
                    Popuni()
                End If
            End If
            FilterString()
        End Set
    End Property

    Public Property Partner As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal Value As Integer)
            ' -1 means all partners, so FilterString then adds no partner clause.
            m_Partner = Value
            FilterString()
        End Set
    End Property
    Private _IDOperater As Integer = -1
    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            ' The field starts at -1, so no operator clause is added until a value of 0 or more is
            ' set.
            _IDOperater = value
            FilterString()
        End Set
    End Property
    Public Property Tablica As DataTable
        Get
            Return m_Tablica
        End Get
        Set(value As DataTable)

        End Set
    End Property
    Public Property SveUkupnoSUM As Decimal
        Get
            Return m_SveUkupnoSUM
        End Get
        Set(ByVal Value As Decimal)
            ' The totals are never computed in this class. They are only stored here, and binding
            ' is notified of the change.
            m_SveUkupnoSUM = Value
            NotifyPropertyChanged("SveUkupnoSUM")
        End Set
    End Property
    Public Property SveUkupnoMAX As Decimal
        Get
            Return m_SveUkupnoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMAX = Value
            NotifyPropertyChanged("SveUkupnoMAX")
        End Set
    End Property

    Public Property SveUkupnoMIN As Decimal
        Get
            Return m_SveUkupnoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMIN = Value
            NotifyPropertyChanged("SveUkupnoMIN")
        End Set
    End Property

    Public Property SveUkupnoAVG As Decimal
        Get
            Return m_SveUkupnoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoAVG = Value
            NotifyPropertyChanged("SveUkupnoAVG")
        End Set
    End Property

    ''' <summary>
    ''' The column order of _TablicaArtikli has to match the column order of the SELECT in
    ''' PopuniArtikle, because rows are copied by index. Adding or reordering a column here without
    ''' changing that query shifts the values into the wrong columns.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        m_Tablica = New DataTable
        With m_Tablica.Columns
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(Integer))
            .Add("Komentar", GetType(String))
            .Add("Artikala", GetType(Integer))
            .Add("OdgovorDatum", GetType(Date))
            .Add("OdgovorIznos", GetType(Decimal))
            .Add("OdgovorPorez", GetType(Decimal))
            .Add("OdgovorUkupno", GetType(Decimal))
            .Add("NabavnaAkcija", GetType(Integer))
            .Add("UlazniRacun", GetType(Integer))
            .Add("storno", GetType(Integer))
            .Add("UlazniRacunString", GetType(String))
            .Add("BrojInt", GetType(Integer))
            .Add("UlazniRacunDatum", GetType(Date))
            .Add("IDDostavnicaDobavljaca", GetType(Integer))
            .Add("Kvacica", GetType(Integer))
            ' New rows start unticked; rows from Popuni take the stored value instead, which may
            ' be DBNull.
            .Item("Kvacica").DefaultValue = 0
            .Add("Izradio", GetType(String))
            .Add("ImaPrivitke", GetType(Integer))
            .Add("ElectronicID", GetType(Integer))
            .Add("ERacunStatus", GetType(String))
            .Add("IDOperater", GetType(Integer))

        End With

        _TablicaArtikli = New DataTable("Artikli")

        With _TablicaArtikli.Columns
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Mjera", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
        End With

    End Function

    ''' <summary>
    ''' Toggles the tick of one order: 0 becomes 1, and any other value, including 2, becomes 0. The
    ''' database is written first, and the in-memory row changes only if the UPDATE did not throw. A
    ''' DBNull Kvacica makes CInt throw, which is caught and shown, and the method then returns
    ''' False.
    ''' </summary>
    Public Function Kvacica(ByVal redak As DataRow) As Boolean

        Using connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                connection.Open()

                Dim novaKvacica As Integer

                If CInt(redak.Item("Kvacica")) = 0 Then
                    novaKvacica = 1
                End If

                Dim SqlString As String = "UPDATE Narudzbenica SET Kvacica = " + novaKvacica.ToString + " WHERE ID = " + redak.Item("ID").ToString

                Dim command As New SQLiteCommand(SqlString, connection)
                command.ExecuteNonQuery()
                redak.Item("Kvacica") = novaKvacica
                Kvacica = True

            Catch ex As Exception
                Kvacica = False
                MsgBox(ex.Message)
            Finally
                connection.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Renumbers all orders of DatumOd's year in date order, so the earliest gets 1, the next 2,
    ''' and so on. DatumDo's year is ignored. All UPDATEs run in one transaction, so a failure
    ''' leaves every number as it was.
    ''' </summary>
    Public Function Renumeriraj() As Boolean

        Dim transaction As SQLiteTransaction = Nothing
        Dim temp As Hashtable


        Using connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                ' Blocks item reloads while the rows are being edited; the Finally block clears it
                ' whether the renumbering worked or not.
                _Popunjavam = True

                temp = New Hashtable
                connection.Open()
                transaction = connection.BeginTransaction
                ' strftime returns the year as text, so it is compared against a quoted four-digit
                ' string.
                Dim command As New SQLiteCommand("SELECT ID FROM Narudzbenica WHERE strftime('%Y',datum) = '" + m_DatumOd.Year.ToString + "' ORDER BY Datum", connection)
                command.Transaction = transaction
                Dim reader As SQLiteDataReader
                reader = command.ExecuteReader
                Dim rbr As Integer = 1
                While reader.Read
                    ' Maps order ID to its new running number; IDs are unique, so Add does not hit
                    ' a duplicate key.
                    temp.Add(reader(0), rbr)
                    rbr += 1
                End While
                reader.Close()


                For Each entry As DictionaryEntry In temp
                    command.CommandText = "UPDATE Narudzbenica SET Broj = " + entry.Value.ToString + " WHERE ID = " + entry.Key.ToString
                    Dim res = command.ExecuteNonQuery
                    If res > 0 Then
                        'promjeni tablicu
                        Dim pronaden() As DataRow
                        pronaden = m_Tablica.Select("ID=" + entry.Key.ToString)
                        ' Only rows already loaded in m_Tablica are updated in memory. Orders of
                        ' that year outside the loaded range change only in the database.
                        If pronaden.Length = 1 Then
                            pronaden(0).Item("BrojInt") = entry.Value
                            ' Rebuilds the display number the same way Popuni does: 7 becomes
                            ' "007", 12 becomes "012" and 123 stays "123", followed by "/" and the
                            ' order's four-digit year.
                            pronaden(0).Item("Broj") = Format(pronaden(0).Item("BrojInt"), "00#") + "/" + Format(pronaden(0).Item("Datum"), "yyyy")
                        End If

                    End If

                Next
                ' The result is set before Commit, so a failing Commit still reaches the Catch,
                ' which returns False and rolls back.
                Renumeriraj = True

                transaction.Commit()

            Catch ex As Exception
                Renumeriraj = False
                If transaction IsNot Nothing Then
                    transaction.Rollback()
                End If
                MsgBox(ex.Message)
            Finally
                connection.Close()
                _Popunjavam = False
            End Try
        End Using

        ' Logging runs after the connection is closed and only on success; a failure to log is
        ' swallowed and does not change the result.
        If Renumeriraj Then
            If bLog IsNot Nothing Then
                Try
                    bLog.Upis(LogK.ZapisTipoviLog.PromjeniRedniBroj, " godina " & m_DatumOd.Year.ToString, String.Empty, -1, -1)
                Catch ex As Exception
                End Try
            End If
        End If

    End Function
    ''' <summary>
    ''' Builds a filter limited to orders that contain any of the given item codes. strArtikli is
    ''' placed right after IN, so the caller has to pass a parenthesised SQL list. The matching IDs
    ''' are joined with OR into the filter, which is also stored as m_StringFilter. Unlike
    ''' FilterString, it uses DatumOd and DatumDo as they are, without widening them to whole days,
    ''' and it ignores the operator.
    ''' </summary>
    Public Function PopuniFilter(ByVal strArtikli As String) As String

        PopuniFilter = String.Empty
        Dim sw As Boolean
        Dim StringArtikli As String = String.Empty

        Using connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                connection.Open()


                Dim sqlstring As String = "SELECT Narudzbenica.ID FROM NarudzbenicaArtikli LEFT JOIN Narudzbenica ON NarudzbenicaArtikli.IDNarudzbenica = Narudzbenica.ID WHERE Sifra IN " + strArtikli + " GROUP BY Narudzbenica.ID"

                Dim Command As New SQLiteCommand(sqlstring, connection)
                Dim Reader As SQLite.SQLiteDataReader

                Reader = Command.ExecuteReader(CommandBehavior.CloseConnection)
                While Reader.Read
                    ' sw marks the first ID so that only the IDs after it are prefixed with OR;
                    ' three matches give "ID = a OR ID = b OR ID = c".
                    If sw = False Then
                        StringArtikli = "ID = " + Reader(0).ToString
                        sw = True
                    Else
                        StringArtikli += " OR ID = " + Reader(0).ToString
                    End If
                End While
                Reader.Close()
            Catch myerror As System.Data.SQLite.SQLiteException
                MsgBox(myerror.Message)
            Finally
                connection.Close()

            End Try
        End Using

        PopuniFilter = "Datum >= " + Vratidatum(m_DatumOd, False, True) + " AND Datum <= " + Vratidatum(m_DatumDo, True, True)

        If m_Partner > -1 Then
            PopuniFilter += " AND Partner = " + m_Partner.ToString
        End If

        If StringArtikli.Length > 0 Then
            PopuniFilter += " AND (" + StringArtikli + ")"
        Else
            ' When no order matches, an ID = -1 clause is added so the result does not fall back
            ' to every order in the date range.
            PopuniFilter += " AND ID = -1"
        End If
        m_StringFilter = PopuniFilter

    End Function

    ''' <summary>
    ''' Reloads the item lines of _SelektiraniID. The quantity column order is fixed by
    ''' InicijalizirajTablice, and rbr is shifted by one in the query, so a stored 0 shows as 1.
    ''' </summary>
    Private Function PopuniArtikle() As Byte
        If _SelektiraniID > -1 Then
            Dim IzvozCommand As SQLiteCommand
            Dim IzvozReader As SQLite.SQLiteDataReader
            Dim rowStavka As DataRow = Nothing

            Using connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    ' The table is cleared before the query, so after a failed query the item grid
                    ' is empty and not stale.
                    _TablicaArtikli.Rows.Clear()
                    connection.Open()

                    IzvozCommand = New SQLiteCommand("SELECT Sifra, Naziv, Mjera, Kolicina, NabCijena, (rbr +1), IDArtikal FROM NarudzbenicaArtikli WHERE IDNarudzbenica =" + _SelektiraniID.ToString, connection)
                    IzvozReader = IzvozCommand.ExecuteReader

                    While IzvozReader.Read
                        rowStavka = _TablicaArtikli.NewRow
                        For i As Integer = 0 To IzvozReader.FieldCount - 1
                            rowStavka(i) = IzvozReader(i)
                        Next
                        _TablicaArtikli.Rows.Add(rowStavka)

                    End While
                    IzvozReader.Close()

                Catch myerror As System.Data.SQLite.SQLiteException
                    MsgBox(myerror.Message)
                Finally
                    connection.Close()
                End Try
            End Using

        Else
            ' With no selection, the table is cleared only if it has rows, which avoids a needless
            ' change notification on an empty table.
            If _TablicaArtikli.Rows.Count > 0 Then
                _TablicaArtikli.Rows.Clear()
            End If
        End If
    End Function
    ''' <summary>
    ''' Removes an order from the in-memory table only; the database is not touched. It returns True
    ''' when exactly one row with that ID exists, and False otherwise. Tablica is announced as
    ''' changed in both cases.
    ''' </summary>
    Public Function MrezaBrisiNarudzbenicu(ByVal _id_racun As Integer) As Boolean

        Try
            _Popunjavam = True
            If m_Tablica.Select("ID = " + _id_racun.ToString).Length = 1 Then
                'obrisi ga iz tabele
                Dim row As DataRow
                row = m_Tablica.Select("ID = " + _id_racun.ToString)(0)
                m_Tablica.Rows.Remove(row)
                Return True
            End If
        Catch ex As Exception
        Finally
            _Popunjavam = False
            NotifyPropertyChanged("Tablica")
        End Try

    End Function

    ''' <summary>
    ''' With the default -1, clears m_Tablica and reloads every order between the loaded day bounds,
    ''' returning the last row added, or Nothing when none match. With an ID, it reloads that one
    ''' order, updating its existing row in place or adding it if it is missing, and returns that
    ''' row.
    ''' </summary>
    Public Function Popuni(Optional ByVal _id_racun As Integer = -1) As DataRow
        Popuni = Nothing

        Dim vrati As Boolean
        Dim Datumnovi1 As Date
        Dim Datumdo1 As Date

        Using connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' The dates are widened to whole days, from 00:00:00 of the first day to 23:59:59
                ' of the last, so orders with any time of day at the range edges are included.
                Datumnovi1 = New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Datumdo1 = New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                ' Only a full reload clears the table and raises the busy flag; a single-ID
                ' refresh keeps the other rows.
                If _id_racun = -1 Then
                    _Popunjavam = True
                    m_Tablica.Rows.Clear()
                End If
                connection.Open()

                ' The CTEs count item lines and attachments per order and choose, for each
                ' document, the e-invoice record with the highest ID of one document type (rn =
                ' 1). Because of the LEFT JOINs, an order with no items or attachments gets
                ' DBNull, not 0, in Artikala and ImaPrivitke.
                Dim sqlstring As String = "WITH NarudzbenicaArtikliCTE AS (
                                            SELECT IDNarudzbenica,
                                                    COUNT(IDArtikal) AS BrojArtikala
                                                FROM NarudzbenicaArtikli
                                                GROUP BY IDNarudzbenica
                                        ),
                                        NarudzbenicaPrivitciCTE AS (
                                            SELECT IDNaruzbenica,
                                                    COUNT( * ) AS BrojPrivitaka
                                                FROM NarudzbenicaPrivitci
                                                GROUP BY IDNaruzbenica
                                        ),
                                        ERacuniCTE AS (
                                            SELECT IDDokument,
                                                    ElectronicID,
                                                    StatusDokumenta,
                                                ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                                FROM ERacuni
                                                WHERE ERacuni.VrstaDokumenta = 7
                                        )
                                        SELECT Narudzbenica.ID,
                                                Narudzbenica.Datum,
                                                Narudzbenica.Broj,
                                                Narudzbenica.Storno,
                                                Narudzbenica.Komentar,
                                                Narudzbenica.IDPartner,
                                                NarudzbenicaArtikliCTE.BrojArtikala AS Artikala,
                                                Narudzbenica.IDUFaktura,
                                                UFakture.Broj AS UBroj,
                                                UFakture.Datum AS UDatum,
                                                Narudzbenica.IDDostavnicaDobavljaca,
                                                DostavniceDobavljaca.Broj AS UDostavnicaBroj,
                                                DostavniceDobavljaca.Datum AS UDostavnicaDatum,
                                                Narudzbenica.Kvacica,
                                                Narudzbenica.Izradio,
                                                NarudzbenicaPrivitciCTE.BrojPrivitaka AS ImaPrivitke,
                                                ERacuniCTE.ElectronicID,
                                                CASE ERacuniCTE.StatusDokumenta WHEN 10 THEN 'U pripremi' WHEN 30 THEN 'Poslan' WHEN 40 THEN 'Dostavljen' WHEN 45 THEN 'Ispisan' WHEN 50 THEN 'Neuspjelo slanje' WHEN 60 THEN 'Storniran' END AS ERacuniStatus,
                                                CASE WHEN Narudzbenica.IDOperater <> -1 THEN Narudzbenica.IDOperater ELSE -4 END AS IDOperater
                                            FROM Narudzbenica
                                                LEFT JOIN
                                                NarudzbenicaArtikliCTE ON Narudzbenica.ID = NarudzbenicaArtikliCTE.IDNarudzbenica
                                                LEFT JOIN
                                                ERacuniCTE ON Narudzbenica.ID = ERacuniCTE.IDDokument AND ERacuniCTE.rn = 1   
                                                LEFT OUTER JOIN
                                                NarudzbenicaPrivitciCTE ON Narudzbenica.ID = NarudzbenicaPrivitciCTE.IDNaruzbenica
                                                LEFT OUTER JOIN
                                                UFakture ON Narudzbenica.IDUfaktura = UFakture.ID
                                                LEFT OUTER JOIN
                                                DostavniceDobavljaca ON Narudzbenica.IDDostavnicaDobavljaca = DostavniceDobavljaca.ID "
                If _id_racun = -1 Then
                    sqlstring = sqlstring + " WHERE Narudzbenica.Datum >= @DatumOd AND Narudzbenica.Datum <= @DatumDo ORDER BY Narudzbenica.Datum"
                Else
                    ' The ID is an Integer, so concatenating it gives a plain number. The date
                    ' parameters are bound only in the range branch.
                    sqlstring = sqlstring + " WHERE Narudzbenica.ID = " + _id_racun.ToString
                End If

                Dim Command As New SQLiteCommand(sqlstring, connection)
                If _id_racun = -1 Then
                    Command.Parameters.AddWithValue("@DatumOd", Datumnovi1)
                    Command.Parameters.AddWithValue("@DatumDo", Datumdo1)
                End If

                Dim Reader As SQLite.SQLiteDataReader
                Reader = Command.ExecuteReader
                While Reader.Read
                    If _id_racun = -1 Then
                        Popuni = m_Tablica.NewRow
                    ElseIf m_Tablica.Select("ID = " + _id_racun.ToString).Length = 1 Then
                        vrati = True
                        Popuni = m_Tablica.Select("ID = " + _id_racun.ToString)(0)
                        ' BeginEdit on an existing row holds change events until EndEdit, so bound
                        ' controls see one update instead of one per column.
                        Popuni.BeginEdit()

                    Else
                        vrati = False
                        Popuni = m_Tablica.NewRow
                    End If

                    Popuni.Item("ID") = Reader.Item("ID")
                    Popuni.Item("Broj") = Format(Reader.Item("Broj"), "00#") + "/" + Format(Reader.Item("Datum"), "yyyy")
                    Popuni.Item("BrojInt") = Reader.Item("Broj")
                    Popuni.Item("Komentar") = Reader.Item("Komentar")
                    Popuni.Item("Artikala") = Reader.Item("Artikala")
                    Popuni.Item("storno") = Reader.Item("Storno")
                    Popuni.Item("Partner") = Reader.Item("IDPartner")
                    Popuni.Item("Datum") = Reader.Item("Datum")
                    ' An incoming invoice takes priority over a supplier delivery note. When both
                    ' are set, only the invoice fills UlazniRacunString and UlazniRacunDatum.
                    ' Invoice number 5 shows as "UL.RČN. BR.005/" followed by the invoice year.
                    If Reader.Item("IDUFaktura").Equals(DBNull.Value) = False Then
                        Popuni.Item("UlazniRacun") = Reader.Item("IDUFaktura")
                        Popuni.Item("UlazniRacunString") = "UL.RČN. BR." + Format(Reader.Item("UBroj"), "00#") + "/" + Format(Reader.Item("UDatum"), "yyyy")
                        Popuni.Item("UlazniRacunDatum") = Reader.Item("UDatum")
                    ElseIf Reader.Item("IDDostavnicaDobavljaca").Equals(DBNull.Value) = False Then
                        Popuni.Item("IDDostavnicaDobavljaca") = Reader.Item("IDDostavnicaDobavljaca")
                        Popuni.Item("UlazniRacunString") = "DOST.DOBAV. BR." + Format(Reader.Item("UDostavnicaBroj"), "00#") + "/" + Format(Reader.Item("UDostavnicaDatum"), "yyyy")
                        Popuni.Item("UlazniRacunDatum") = Reader.Item("UDostavnicaDatum")
                    End If
                    Popuni.Item("Kvacica") = Reader.Item("Kvacica")
                    Popuni.Item("Izradio") = Reader.Item("Izradio")
                    Popuni.Item("ImaPrivitke") = Reader.Item("ImaPrivitke")
                    Popuni.Item("IDOperater") = Reader.Item("IDOperater")

                    If _id_racun = -1 Then
                        m_Tablica.Rows.Add(Popuni)
                    Else
                        If vrati = True Then
                            Popuni.EndEdit()
                            vrati = False
                        Else
                            m_Tablica.Rows.Add(Popuni)
                        End If
                    End If
                End While
                Reader.Close()
            Catch myerror As System.Data.SQLite.SQLiteException
                MsgBox(myerror.Message)
            Finally
                connection.Close()
            End Try
            ' Cleared even after a single-ID refresh or a caught SQLite error, which also ends the
            ' busy state set by the first load.
            _Popunjavam = False
        End Using

    End Function

    ''' <summary>
    ''' Builds the DataView-style filter from the current range, widened to whole days, plus
    ''' optional partner and operator clauses. With partner 12 and no operator, it gives the two
    ''' date clauses followed by " AND Partner = 12". Every setter of those values calls it, and the
    ''' result is kept in m_StringFilter for BindFilter.
    ''' </summary>
    Public Function FilterString() As String

        Dim Datumnovi1 As Date
        Dim Datumdo1 As Date
        Datumnovi1 = New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Datumdo1 = New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)

        m_StringFilter = "Datum >= " + Vratidatum(Datumnovi1, False, True) + " AND Datum <= " + Vratidatum(Datumdo1, True, True)

        If m_Partner > -1 Then
            m_StringFilter = m_StringFilter + " AND Partner = " + m_Partner.ToString
        End If
        If _IDOperater > -1 Then
            m_StringFilter = m_StringFilter + " AND IDOperater = " + _IDOperater.ToString
        End If


        Return m_StringFilter


    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Only the header table is disposed, and the global kNarudzbenice reference set by the
            ' constructor is released. disposedValue makes any later call do nothing.
            m_Tablica.Dispose()
            kNarudzbenice = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Marks the order as cancelled in the database only; the in-memory storno column is left as it
    ''' was. Anything other than exactly one affected row counts as failure, is shown to the user
    ''' and returns False.
    ''' </summary>
    Public Function StornoNarudzbenica(ByVal m_IDFakture As Integer) As Boolean

        Using connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                connection.Open()

                Dim command As New SQLiteCommand(String.Empty, connection)
                command.CommandText = "UPDATE Narudzbenica SET storno = 1 WHERE ID = " + m_IDFakture.ToString
                Dim res = command.ExecuteNonQuery
                If res = 1 Then
                    'sve je proslo kako treba                   
                    StornoNarudzbenica = True
                Else
                    'nesto nije dobro proslo
                    Throw New Exception("Storniranje narudžbenice nije uspijelo !!!")
                End If
            Catch ex As Exception
                StornoNarudzbenica = False
                MsgBox(ex.Message)
            Finally
                connection.Close()
            End Try
        End Using

        If StornoNarudzbenica = True AndAlso bLog IsNot Nothing Then
            Try
                Dim row As DataRow
                ' The row is looked up in the in-memory table for the log. If the order is not
                ' loaded, the index error is swallowed and nothing is logged, but the method still
                ' returns True.
                row = Me.Tablica.Select("ID = " + m_IDFakture.ToString)(0)
                Dim odgovor_xml = bLog.SerijalizirajXML(row)
                bLog.Upis(LogK.ZapisTipoviLog.StornoPrimkaNarudzbenica, row.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(row.Item("Partner")), odgovor_xml, row.Item("ID"), -1)
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes attachments, then item lines, then the header, in one transaction. It commits only
    ''' if the header DELETE removed exactly one row. Otherwise the thrown exception rolls back the
    ''' child deletions as well, and the method returns False.
    ''' </summary>
    Public Function BrisiNarudzbenicu(ByVal m_IDFakture As Integer) As Boolean
        Dim transaction As SQLiteTransaction = Nothing

        Using connection As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                connection.Open()

                transaction = connection.BeginTransaction

                Dim command As New SQLiteCommand(String.Empty, connection)

                command.Transaction = transaction

                command.CommandText = "DELETE FROM NarudzbenicaPrivitci WHERE IDNaruzbenica = " + m_IDFakture.ToString
                Dim res1 = command.ExecuteNonQuery

                command.CommandText = "DELETE FROM NarudzbenicaArtikli WHERE IDNarudzbenica = " + m_IDFakture.ToString
                Dim res2 = command.ExecuteNonQuery

                command.CommandText = "DELETE FROM Narudzbenica WHERE ID = " + m_IDFakture.ToString
                Dim res = command.ExecuteNonQuery
                If res = 1 Then
                    'sve je proslo kako treba                   
                    BrisiNarudzbenicu = True
                    transaction.Commit()
                Else
                    'nesto nije dobro proslo
                    Throw New Exception("Brisanje narudžbenice nije uspijelo !!!")
                End If
            Catch ex As Exception
                BrisiNarudzbenicu = False
                If transaction IsNot Nothing Then
                    transaction.Rollback()
                End If
                MsgBox(ex.Message)
            Finally
                connection.Close()
            End Try
        End Using
        If BrisiNarudzbenicu = True AndAlso bLog IsNot Nothing Then
            Try
                Dim row As DataRow
                ' m_Tablica is not changed by this method, so the deleted order's row is still
                ' there to serialise for the log. Removing it from the grid is left to
                ' MrezaBrisiNarudzbenicu.
                row = Me.Tablica.Select("ID = " + m_IDFakture.ToString)(0)
                Dim odgovor_xml = bLog.SerijalizirajXML(row)
                bLog.Upis(LogK.ZapisTipoviLog.ObrisiPrimkuNarudzbenica, row.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(row.Item("Partner")), odgovor_xml, row.Item("ID"), -1)
            Catch ex As Exception
            End Try
        End If

    End Function
#Region "Konstruktori"

    Public Sub New()
        ' Registers this instance in the global kNarudzbenice, which Dispose clears again.
        kNarudzbenice = Me
        ' The default range runs from the start of the current year to the end of today. Both
        ' edges are also stored as the loaded bounds, so the first widening check compares against
        ' them.
        m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = m_DatumOd
        m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = m_DatumDo
        m_Partner = -1
        FilterString()
        ' The tables have to exist before Popuni, which clears and fills m_Tablica. After this
        ' full load, _Popunjavam is False and the setters start reacting.
        InicijalizirajTablice()
        Popuni()
    End Sub

#End Region

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
