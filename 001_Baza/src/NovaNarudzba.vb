' Holds one order in memory and loads it from or saves it to a SQLite database: its header fields,
' a table of line items and a table of attached files. A new order takes the next free number for
' its year from NoviBroj. It also reserves the key made of that number and the year in the shared
' list kGlavna.IntegeriNarudzbe, which keeps another open order from picking the same number, and
' Dispose releases that key. Lines come from UcitajNarudzbenicu (edit), UcitajNarudzbenicuLIKE
' (copy into a new order), UcitajRobu (catalogue filters) or the incoming-invoice and offer
' loaders. SpremiNarudzbenicu writes header, lines and attachments in one transaction, inserting
' or updating according to the Uredi flag. Datum, Odgoda and DatumValute keep each other
' consistent through their setters.
Imports System.IO
Imports System.Text
Imports System.Data.SQLite
Imports System.ComponentModel
Public Class NovaNarudzba
    Implements IDisposable
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Line items of the order. InicijalizirajTablice creates the columns, every loader appends
    ''' rows here, and SpremiNarudzbenicu writes the rows out one by one.
    ''' </summary>
    Private m_Tablica As DataTable
    ' Storage for the property value.
    Private m_Partner As Integer = -1
    ''' <summary>
    ''' Order number within the calendar year of _Datum. NoviBroj or a loader sets it, and the key
    ''' search may then raise it until its key is free.
    ''' </summary>
    Private m_Broj As Integer
    ''' <summary>
    ''' Changed by the Datum setter when the reserved key is replaced; apart from that, only the
    ''' public StariBroj property writes it.
    ''' </summary>
    Private _StariBroj As Integer
    ''' <summary>
    ''' Number of days between Datum and DatumValute, stored in the VrijediDana column.
    ''' </summary>
    Private m_Odgoda As Integer = 0
    ''' <summary>
    ''' Database row ID of the order. An insert sets it from last_insert_rowid and
    ''' UcitajNarudzbenicu sets it in edit mode; lines and attachments are tied to the header
    ''' through it.
    ''' </summary>
    Private m_IDNarudzbenice As Integer
    Private _Datum As Date
    Private mjenjam As Boolean
    ''' <summary>
    ''' Holds 0 for a new or copied order and 1 after UcitajNarudzbenicu. It chooses between INSERT
    ''' and UPDATE, stops renumbering when the date changes, and makes BrojPostoji ignore this
    ''' order's own row.
    ''' </summary>
    Private Uredi As Integer
    Private _BrojDodatno As String = String.Empty
    ''' <summary>
    ''' Last date applied. The Datum setter compares against it, so renumbering happens only when
    ''' the calendar day actually changes.
    ''' </summary>
    Private _StariDatum As Date
    Private _Komentar As String = String.Empty
    Private _TekstPrijePopisaArtikala As String = String.Empty
    Private _TekstPoslijePopisaArtikala As String = String.Empty
    Private _DatumValute As Date
    ''' <summary>
    ''' Guard that is set while one of the Datum, Odgoda and DatumValute setters updates another, so
    ''' the chained setter does not call back into the first.
    ''' </summary>
    Private _MjenjamDatumValute As Boolean
    ''' <summary>
    ''' Attachments of the order. A row with a null ID is a file not yet stored, read from its
    ''' FilePath on save; a row with a non-null ID is already in NarudzbenicaPrivitci.
    ''' </summary>
    Private _TablicaDatoteke As DataTable
    Private _Izradio As String = String.Empty
    ''' <summary>
    ''' SpremiNarudzbenicu reads the field behind this property, so replacing the table changes
    ''' which attachments a save keeps or adds.
    ''' </summary>
    Public Property TablicaDatoteke() As DataTable
        Get
            Return _TablicaDatoteke
        End Get
        Set(ByVal value As DataTable)
            _TablicaDatoteke = value
            NotifyPropertyChanged("TablicaDatoteke")
        End Set
    End Property
    Public Property Izradio As String
        Get
            Return _Izradio
        End Get
        Set(value As String)
            _Izradio = value
            NotifyPropertyChanged("Izradio")
        End Set
    End Property
    ''' <summary>
    ''' Zero until an insert or UcitajNarudzbenicu sets it.
    ''' </summary>
    Public ReadOnly Property IDNarudzbenice As Integer
        Get
            Return m_IDNarudzbenice
        End Get
    End Property
    ''' <summary>
    ''' Setting this recalculates Odgoda as the whole days from Datum, e.g. Datum 1 March and
    ''' DatumValute 31 March give Odgoda 30. When the call comes from the Odgoda or Datum setter the
    ''' guard is already set, so Odgoda is left as it is.
    ''' </summary>
    Public Property DatumValute As Date
        Get
            Return _DatumValute
        End Get
        Set(value As Date)
            _DatumValute = value
            If _MjenjamDatumValute = False Then
                _MjenjamDatumValute = True
                Odgoda = CInt(DateDiff(DateInterval.Day, _Datum, _DatumValute))
                _MjenjamDatumValute = False
            End If
            NotifyPropertyChanged("DatumValute")
        End Set
    End Property
    ''' <summary>
    ''' Moves DatumValute to Datum plus this many days, e.g. Odgoda 15 on 1 March gives 16 March.
    ''' The guard stops DatumValute from recomputing Odgoda in turn.
    ''' </summary>
    Public Property Odgoda As Integer
        Get
            Return m_Odgoda
        End Get
        Set(value As Integer)
            m_Odgoda = value
            If _MjenjamDatumValute = False Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If
            NotifyPropertyChanged("Odgoda")
        End Set
    End Property
    ''' <summary>
    ''' Setting the date first moves DatumValute so that Odgoda stays fixed. For a new or copied
    ''' order whose calendar day changed, it then takes the next number from NoviBroj for the new
    ''' date's year and rebuilds the reserved key. Datum raises no PropertyChanged of its own; only
    ''' DatumValute and Broj notify during the set.
    ''' </summary>
    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(value As Date)
            _Datum = value
            If _MjenjamDatumValute = False Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If
            ' Edit mode keeps its stored number. Any change of day, even within the same year,
            ' reruns NoviBroj, e.g. moving a 2024 order from 3 to 4 May sets Broj to the highest
            ' stored number of that year plus one.
            If _StariDatum.Date <> _Datum.Date And Uredi = 0 Then
                NoviBroj()
                ' The key is the number followed by the year, e.g. Broj 15 in 2024 gives "152024".
                Dim gID As String = m_Broj.ToString & _Datum.Year.ToString
                ' Without a reserved key there is nothing to compare against, so the search for a
                ' free key is skipped.
                If Not IsNothing(MojID) Then
                    ' Steps past numbers whose key another open order holds, and past numbers
                    ' already stored for that year. It stops as soon as the key equals this
                    ' order's own current key.
                    While gID <> _MojID AndAlso kGlavna.IntegeriNarudzbe.Contains(gID)
                        Broj = Broj + 1
                        While BrojPostoji()
                            Broj = Broj + 1
                        End While
                        gID = m_Broj.ToString & _Datum.Year.ToString
                    End While
                End If
                ' The shared list entry is replaced in place, so the old key is freed and the new
                ' one taken in one step. If this order's key is not in the list, neither the key
                ' nor StariBroj changes.
                If kGlavna.IntegeriNarudzbe.IndexOf(_MojID) > -1 Then
                    kGlavna.IntegeriNarudzbe(kGlavna.IntegeriNarudzbe.IndexOf(_MojID)) = gID
                    _StariBroj = m_Broj
                    _MojID = gID
                End If
            End If
            ' Recorded after the renumbering check, so the next set compares against this date.
            _StariDatum = _Datum
        End Set
    End Property
    Public Property Komentar As String
        Get
            Return _Komentar
        End Get
        Set(value As String)
            _Komentar = value
        End Set
    End Property
    Public Property TekstPrijePopisaArtikala As String
        Get
            Return _TekstPrijePopisaArtikala
        End Get
        Set(value As String)
            _TekstPrijePopisaArtikala = value
        End Set
    End Property
    Public Property TekstPoslijePopisaArtikala As String
        Get
            Return _TekstPoslijePopisaArtikala
        End Get
        Set(value As String)
            _TekstPoslijePopisaArtikala = value
        End Set
    End Property
    Public Property StariBroj As Integer
        Get
            Return _StariBroj
        End Get
        Set(value As Integer)
            _StariBroj = value
        End Set
    End Property
    Public Property BrojDodatno As String
        Get
            Return _BrojDodatno
        End Get
        Set(value As String)
            _BrojDodatno = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live line-items table, so edits made through it are exactly what
    ''' SpremiNarudzbenicu saves.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal Nesto As DataTable)
        End Set
    End Property
    Public Property Partner As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal Nesto As Integer)
            m_Partner = Nesto
            NotifyPropertyChanged("Partner")
        End Set
    End Property
    Public Property Broj As Integer
        Get
            Return m_Broj
        End Get
        Set(ByVal Nesto As Integer)
            m_Broj = Nesto
            NotifyPropertyChanged("Broj")
        End Set
    End Property
    ''' <summary>
    ''' Returns the next free position number: the highest rbr plus one, e.g. rows with rbr 1, 2 and
    ''' 5 give 6. An empty or missing table gives 1. A failing Compute, such as when every rbr is
    ''' null and CInt meets DBNull, is swallowed and also gives 1.
    ''' </summary>
    Public Function MaxRbrArtikli() As Integer
        Dim MaxR As Integer = 1
        If Not m_Tablica Is Nothing Then
            If m_Tablica.Rows.Count > 0 Then
                Try
                    MaxR = CInt(m_Tablica.Compute("MAX(rbr)", String.Empty)) + 1
                Catch ex As Exception

                End Try
            End If
        End If
        Return MaxR
    End Function
    ''' <summary>
    ''' Builds both tables empty. It must run before any loader, because the loaders add rows to
    ''' these columns by name.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        m_Tablica = New DataTable()
        With m_Tablica.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            ' Naziv and Kolicina reject DBNull, so adding a row without them throws.
            .Item("Naziv").AllowDBNull = False
            .Add("DodatniTekst", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Item("Kolicina").AllowDBNull = False
            .Add("NabCijena", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            ' rbr fills itself for rows added without one, as the invoice and offer loaders do;
            ' the other loaders assign it explicitly.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementStep = 1
            .Add("Mjera", GetType(String))
        End With
        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' DisplayName is computed. When FilePath is null the concatenation is null and ISNULL
            ' turns it into '', so stored attachments show only their FileName, while new ones
            ' show e.g. "a.pdf  (docs\a.pdf)".
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With
    End Function
    ''' <summary>
    ''' Returns True when another stored order in the same calendar year as _Datum already uses
    ''' m_Broj; the callers use it to skip taken numbers while searching for a free key. A missing
    ''' or null count gives False, and so does an error, after a message box.
    ''' </summary>
    Public Function BrojPostoji() As Boolean
        Dim k As Boolean
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                con.Open()
                ' The start bound is included and the end bound is not, so an order dated exactly
                ' 00:00:00 on 1 January falls inside this window.
                Dim DatumOd As New Date(_Datum.Year, 1, 1, 0, 0, 0)
                Dim DatumDo As New Date(_Datum.Year, 12, 31, 23, 59, 59)
                Dim cmd As New SQLiteCommand("SELECT COUNT(*) FROM Narudzbenica WHERE Datum >= " & Vratidatum(DatumOd, True, False) + " AND datum < " & Vratidatum(DatumDo, True, False) + " AND Broj = " & m_Broj.ToString, con)
                ' In edit mode the order's own row is excluded; otherwise its own number would
                ' always count as taken.
                If Uredi = 1 Then
                    cmd.CommandText = cmd.CommandText + " AND ID <> " + m_IDNarudzbenice.ToString
                End If
                Dim result As Object
                result = cmd.ExecuteScalar
                If Not result Is Nothing Then
                    If Not result.Equals(DBNull.Value) Then
                        If CInt(result) > 0 Then
                            k = True
                        Else
                            k = False
                        End If
                    Else
                        k = False
                    End If
                Else
                    k = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                con.Close()
            End Try
        End Using
        Return k
    End Function
    ''' <summary>
    ''' Finds an article in the cached kGlavna.TablaArtikli by code (JeSifra = 1) or by name,
    ''' limited to active articles when the company option says so, and returns its ID or -1. On
    ''' success the ByRef outputs receive the other identifier (the name for a code search, the code
    ''' for a name search), the extra text, the purchase price and the unit name.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByVal opis As String, ByRef VratiString As String, ByRef strDodatniTekst As String, ByRef NabCijena As Decimal, ByRef strMjera As String) As Integer
        Dim ArtOpis As String
        If JeSifra = 1 Then
            ' Single quotes are doubled so the text can sit inside the quoted literal of the
            ' DataTable filter.
            ArtOpis = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            ArtOpis = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If
        Dim rows() As DataRow = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos = True, ArtOpis & " AND Aktivan = 1", ArtOpis).ToString)
        ' Only a unique match is taken here. No match, or several, falls through to a search on
        ' the Dodatno field, where the first match wins.
        If rows.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = rows(0)("Naziv").ToString
            Else
                VratiString = rows(0)("Sifra").ToString
            End If
            ' strDodatniTekst keeps whatever value the caller passed in when the article has no
            ' extra text.
            If Not IsDBNull(rows(0)("Dodatno")) Then
                strDodatniTekst = rows(0)("Dodatno").ToString
            End If
            NabCijena = CDec(rows(0)("NabCijena"))
            ' The unit is looked up by IDMjera in the cached unit table; anything but a single
            ' match gives Nothing.
            Dim rowM() As DataRow = kGlavna.TablaMjere.Select("ID = " & rows(0)("IDMjera").ToString, String.Empty)
            If rowM.Length = 1 Then
                strMjera = rowM(0)("Naziv").ToString
            Else
                strMjera = Nothing
            End If
            TraziID = CInt(rows(0)("ID"))
        Else
            rows = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos = True, "Dodatno ='" & opis.Replace("'", "''") & "' AND Aktivan = 1", "Dodatno ='" & opis.Replace("'", "''") & "'").ToString)
            If rows.Length > 0 Then
                If JeSifra = 1 Then
                    VratiString = rows(0)("Naziv").ToString
                    opis = rows(0)("Sifra").ToString
                Else
                    VratiString = rows(0)("Sifra").ToString
                    opis = rows(0)("Naziv").ToString
                End If
                If Not IsDBNull(rows(0)("Dodatno")) Then
                    strDodatniTekst = rows(0)("Dodatno").ToString
                End If
                NabCijena = CDec(rows(0)("NabCijena"))
                Dim rowM() As DataRow = kGlavna.TablaMjere.Select("ID = " & rows(0)("IDMjera").ToString, String.Empty)
                If rowM.Length = 1 Then
                    strMjera = rowM(0)("Naziv").ToString
                Else
                    strMjera = Nothing
                End If
                TraziID = CInt(rows(0)("ID"))
            Else
                TraziID = -1
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes header, lines and attachments in one transaction and returns True only after the
    ''' commit. Any exception rolls everything back and is logged; the method then returns False and
    ''' shows the message in a box after the connection is closed.
    ''' </summary>
    Public Function SpremiNarudzbenicu() As Boolean
        Dim Provjera As Boolean = False
        Dim tekst As String = String.Empty
        Dim Trans As SQLiteTransaction = Nothing
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Trans = cn.BeginTransaction
                Dim cmd As New SQLiteCommand(String.Empty, cn)
                If Uredi = 0 Then
                    ' The insert and the ID read share one command: ExecuteScalar returns the
                    ' value of the trailing last_insert_rowid() select.
                    cmd.CommandText = "INSERT INTO Narudzbenica ( Broj, Datum, IDPartner, storno, VrijediDana, Komentar, TekstPrije, TekstPoslije, Izradio, IDOperater) " & _
                    "VALUES ( @Broj, @Datum, @Partner, 0, @VrijediDana, @Komentar, @TekstPrije, @TekstPoslije, @Izradio, @IDOperater);" & _
                    "SELECT last_insert_rowid()"
                Else
                    cmd.CommandText = "UPDATE  Narudzbenica SET Broj=@Broj, Datum=@Datum, IDPartner=@Partner, storno=0, VrijediDana=@VrijediDana, Komentar=@Komentar, TekstPrije=@TekstPrije, TekstPoslije=@TekstPoslije, Izradio=@Izradio, IDOperater=@IDOperater WHERE ID=@ID"
                End If
                cmd.Transaction = Trans
                With cmd.Parameters
                    .Clear()
                    ' @ID appears only in the UPDATE text, so it is added only in edit mode.
                    If Uredi > 0 Then .AddWithValue("@ID", m_IDNarudzbenice)
                    .AddWithValue("@Broj", m_Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@Partner", m_Partner)
                    .AddWithValue("@VrijediDana", m_Odgoda)

                    ' Empty texts are stored as NULL, which matches the loaders leaving a field
                    ' empty when they read NULL.
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If
                    If _TekstPrijePopisaArtikala.Length = 0 Then
                        .AddWithValue("@TekstPrije", DBNull.Value)
                    Else
                        .AddWithValue("@TekstPrije", _TekstPrijePopisaArtikala)
                    End If
                    If _TekstPoslijePopisaArtikala.Length = 0 Then
                        .AddWithValue("@TekstPoslije", DBNull.Value)
                    Else
                        .AddWithValue("@TekstPoslije", _TekstPoslijePopisaArtikala)
                    End If
                    If _Izradio.Length = 0 Then
                        .AddWithValue("@Izradio", DBNull.Value)
                    Else
                        .AddWithValue("@Izradio", _Izradio)
                    End If
                    ' Without a current operator, -1 is stored.
                    If bTrenutniOperater Is Nothing Then
                        .AddWithValue("@IDOperater", -1)
                    Else
                        .AddWithValue("@IDOperater", bTrenutniOperater.IDOperater)
                    End If
                End With
                Dim Result As Object
                Dim Vratio As Integer
                If Uredi = 0 Then
                    Result = cmd.ExecuteScalar
                    If Not Result Is Nothing Then
                        If Not Result.Equals(DBNull.Value) Then
                            ' The new row's ID is kept in the object so the lines and attachments
                            ' below can reference it.
                            m_IDNarudzbenice = CInt(Result)
                            Vratio = 1
                        Else
                            Throw New Exception("Unos normativa u dostavnicu nije uspio !!!")
                        End If
                    Else
                        Throw New Exception("Unos normativa u dostavnicu nije uspio !!!")
                    End If
                Else
                    ' An update must affect exactly one row to continue. Zero rows, when no order
                    ' has that ID, lead to the generic failure below and a rollback.
                    Vratio = cmd.ExecuteNonQuery
                End If
                If Vratio = 1 Then
                    ' Lines are not compared one by one. In edit mode every stored line is deleted
                    ' and every current row is inserted again, so rows removed from m_Tablica also
                    ' disappear from the database.
                    If Uredi = 1 Then
                        cmd.CommandText = "DELETE FROM NarudzbenicaArtikli WHERE IDNarudzbenica = " & m_IDNarudzbenice.ToString
                        cmd.ExecuteNonQuery()
                    End If
                    With cmd.Parameters
                        .Clear()
                        ' The parameters are declared once and only their values change per row,
                        ' so the same command is reused for each INSERT.
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@IDNarudzbenica", DbType.Int32)
                        .Add("@Sifra", DbType.String)
                        .Add("@Naziv", DbType.String)
                        .Add("@NabCijena", DbType.Decimal)
                        .Add("@Kolicina", DbType.Decimal)
                        .Add("@rbr", DbType.Int32)
                        .Add("@DodatniTekst", DbType.String)
                        .Add("@Mjera", DbType.String)
                    End With
                    Dim ArtikliDodavanje As String = "INSERT INTO NarudzbenicaArtikli (IDArtikal, IDNarudzbenica, Sifra, Naziv, NabCijena, Kolicina, rbr, DodatniTekst, Mjera) " & _
                            "VALUES (@IDArtikal, @IDNarudzbenica, @Sifra, @Naziv, @NabCijena, @Kolicina, @rbr, @DodatniTekst, @Mjera)"
                    cmd.CommandText = ArtikliDodavanje
                    ' Rows are written in table order with their current rbr, and each goes in
                    ' with the order's ID.
                    For i As Integer = 0 To m_Tablica.Rows.Count - 1
                        Dim row As DataRow = m_Tablica.Rows(i)
                        With cmd.Parameters
                            .Item("@IDArtikal").Value = row("IDArtikal")
                            .Item("@IDNarudzbenica").Value = m_IDNarudzbenice
                            .Item("@Sifra").Value = row("Sifra")
                            .Item("@Naziv").Value = row("Naziv")
                            .Item("@Mjera").Value = row("Mjera")
                            .Item("@NabCijena").Value = row("NabCijena")
                            .Item("@Kolicina").Value = row("Kolicina")
                            .Item("@rbr").Value = row("rbr")
                            .Item("@DodatniTekst").Value = row("DodatniTekst")
                        End With
                        cmd.ExecuteNonQuery()
                    Next
                    ' Stored attachments are synced only in edit mode, because a new order has
                    ' none stored yet.
                    If Uredi = 1 Then
                        ' With no attachments left in memory, or only unsaved ones, every stored
                        ' attachment of this order is deleted.
                        If _TablicaDatoteke.Rows.Count = 0 Then
                            cmd.CommandText = "DELETE FROM NarudzbenicaPrivitci WHERE IDNaruzbenica = " & m_IDNarudzbenice.ToString
                            cmd.ExecuteNonQuery()
                        Else
                            Dim Datoteke() As DataRow = _TablicaDatoteke.Select("ID IS NOT NULL")
                            If Datoteke.Length = 0 Then
                                cmd.CommandText = "DELETE FROM NarudzbenicaPrivitci WHERE IDNaruzbenica = " & m_IDNarudzbenice.ToString
                                cmd.ExecuteNonQuery()
                            Else
                                ' Builds an IN list of the IDs that are kept, e.g. IDs 4 and 9
                                ' give "(4,9)", so only attachments removed from the table are
                                ' deleted.
                                Dim vrati As String = "("
                                Dim Vec As Boolean
                                For i As Integer = 0 To Datoteke.Length - 1
                                    If Vec = True Then
                                        vrati += "," & Datoteke(i).Item("ID").ToString
                                    Else
                                        vrati += Datoteke(i).Item("ID").ToString
                                        Vec = True
                                    End If
                                Next
                                vrati += ")"
                                cmd.CommandText = "DELETE FROM NarudzbenicaPrivitci WHERE IDNaruzbenica = " & m_IDNarudzbenice.ToString & " AND ID NOT IN " & vrati
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                    End If
                    ' Rows without an ID are new files. Each one is read from disk and stored
                    ' Base64-encoded in the File column under its FileName.
                    Dim Datoteke2() As DataRow = _TablicaDatoteke.Select("ID IS NULL")
                    If Datoteke2.Length > 0 Then
                        With cmd.Parameters
                            .Clear()
                            .AddWithValue("@IDFaktura", m_IDNarudzbenice)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)
                        End With
                        cmd.CommandText = "INSERT INTO NarudzbenicaPrivitci(IDNaruzbenica,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"
                        For i As Integer = 0 To Datoteke2.Length - 1
                            ' A path that no longer exists is skipped without an error, so that
                            ' attachment is simply not saved.
                            If File.Exists(Datoteke2(i).Item("FilePath").ToString) Then
                                Dim [cByte] As String = String.Empty
                                Dim fs As System.IO.FileStream = Nothing
                                Try
                                    fs = New System.IO.FileStream(Datoteke2(i).Item("FilePath").ToString, IO.FileMode.Open, IO.FileAccess.Read)
                                    ' The buffer is sized to the whole file, and the entire
                                    ' content is encoded as one Base64 string.
                                    Dim FileData As Byte() = New Byte(CInt(fs.Length) - 1) {}
                                    Dim RetVal As Long = fs.Read(FileData, 0, CInt(fs.Length))
                                    fs.Close()
                                    [cByte] = Convert.ToBase64String(FileData, 0, FileData.Length)
                                    With cmd.Parameters
                                        .Item("@FileName").Value = Datoteke2(i).Item("FileName").ToString
                                        .Item("@File").Value = [cByte]
                                    End With
                                    cmd.ExecuteNonQuery()
                                Catch ex As Exception
                                    ' Rethrown so the outer handler rolls back the whole save;
                                    ' Finally still closes the stream.
                                    Throw
                                Finally
                                    If fs IsNot Nothing Then fs.Close()
                                End Try
                            End If
                        Next
                    End If
                    ' Commits only after the header, every line and every attachment step has
                    ' succeeded.
                    Trans.Commit()
                    Provjera = True
                Else
                    Throw New Exception("Unos nije uspio !!!")
                End If
            Catch ex As Exception
                If Not Trans Is Nothing Then
                    Trans.Rollback()
                End If
                bLogger.Error("NovaNarudzba-SpremiNarudzbenicu", ex)
                tekst = ex.Message
                Provjera = False
            Finally
                cn.Close()
            End Try
        End Using
        ' The message appears after the Using block has ended, so the connection is already
        ' released while the user reads it.
        If Provjera = False Then
            MsgBox("Opis greške :" + vbNewLine + tekst, MsgBoxStyle.Critical, "Spremanje narudžbenice - Greška")
        End If
        Return Provjera
    End Function
    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Runs once: it disposes the line table and frees this order's reserved key in the shared
        ' list so the number can go to the next new order. Later calls do nothing.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
            ' Only a key that this order actually holds in the list is removed.
            If kGlavna.IntegeriNarudzbe.Contains(_MojID) Then
                kGlavna.IntegeriNarudzbe.Remove(_MojID)
            End If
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
    ''' Copies partner, payment days, texts and lines of an existing order into this new one. Uredi
    ''' stays 0, so saving inserts a new row and keeps the number and date the constructor reserved;
    ''' Broj, Datum and Izradio are not read from the source. The return value is always 0.
    ''' </summary>
    Public Function UcitajNarudzbenicuLIKE(ByVal ID_LIKE As Integer) As Integer
        Uredi = 0
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                con.Open()
                Dim vratiString As String = String.Empty
                Dim cmd As New SQLiteCommand("SELECT IDPartner, VrijediDana, Komentar, TekstPrije, TekstPoslije, Datum FROM Narudzbenica WHERE ID = @ID", con)
                cmd.Parameters.AddWithValue("@ID", ID_LIKE)
                Dim dr As SQLiteDataReader
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                Dim UvecMijenjao As Boolean = False
                If dr.Read Then
                    With dr
                        ' Partner goes through its property and raises PropertyChanged. m_Odgoda
                        ' is set directly, so DatumValute is not recomputed here; the constructor
                        ' does that after the call.
                        Partner = .GetInt32(0)
                        m_Odgoda = .GetInt32(1)
                        If Not .IsDBNull(2) Then
                            _Komentar = .GetString(2)
                        End If
                        If Not .IsDBNull(3) Then
                            _TekstPrijePopisaArtikala = .GetString(3)
                        End If
                        If Not .IsDBNull(4) Then
                            _TekstPoslijePopisaArtikala = .GetString(4)
                        End If
                        Dim DatumEvra As Date = CDate(.Item("Datum"))
                        ' And evaluates all three operands, so kGlavna.UcitajEuroIzKune is called
                        ' whenever a source row was read, even when the year tests fail. Prices
                        ' are converted only when a source dated before 2023 is copied into an
                        ' order dated after 2022.
                        UvecMijenjao = DatumEvra.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()
                    End With
                End If
                dr.Close()
                cmd.CommandText = "SELECT IDArtikal, Sifra, Naziv, Kolicina, DodatniTekst, NabCijena, Mjera, rbr FROM NarudzbenicaArtikli WHERE IDNarudzbenica = @ID ORDER BY rbr"
                If UvecMijenjao = True Then
                    ' The conversion happens in SQL: the stored NabCijena is divided by 7.5345 and
                    ' rounded to two decimals, e.g. 75.35 becomes 10.00.
                    cmd.CommandText = "SELECT IDArtikal, Sifra, Naziv, Kolicina, DodatniTekst, round((NabCijena/7.5345),2) AS NabCijena, Mjera, rbr FROM NarudzbenicaArtikli WHERE IDNarudzbenica = @ID ORDER BY rbr"
                End If
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim dr2 As DataRow = Nothing
                Dim i As Integer = 1
                With dr
                    Do While .Read
                        dr2 = m_Tablica.NewRow
                        dr2("IDArtikal") = .Item("IDArtikal")
                        dr2("Sifra") = .Item("Sifra")
                        dr2("Naziv") = .Item("Naziv")
                        dr2("Kolicina") = .Item("Kolicina")
                        dr2("DodatniTekst") = .Item("DodatniTekst")
                        dr2("Mjera") = .Item("Mjera")
                        dr2("NabCijena") = .Item("NabCijena")
                        dr2("rbr") = .Item("rbr")
                        ' The stored rbr is overwritten with a running count, so positions are
                        ' renumbered without gaps, e.g. stored 1, 3 and 7 become 1, 2 and 3.
                        dr2("rbr") = i
                        i += 1
                        m_Tablica.Rows.Add(dr2)
                    Loop
                    .Close()
                End With
            Catch ex As Exception
                ' On any error only a message is shown; lines read before the failure stay in the
                ' table.
                MsgBox(ex.Message)
            Finally
                mjenjam = False
            End Try
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens an existing order for editing. It sets edit mode and the row ID, then fills the header
    ''' fields, the lines and the attachment names. Apart from Partner, fields are written directly,
    ''' so no date chaining or renumbering runs. If no header row exists, the fields keep their
    ''' previous values and the line and attachment queries still run. The return value is always 0.
    ''' </summary>
    Public Function UcitajNarudzbenicu(ByVal ID_Fakture As Integer) As Integer
        Uredi = 1
        m_IDNarudzbenice = ID_Fakture
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                con.Open()
                Dim vratiString As String = String.Empty
                Dim cmd As New SQLiteCommand("SELECT Datum, Broj, IDPartner, VrijediDana, Komentar, TekstPrije, TekstPoslije, Izradio FROM Narudzbenica WHERE ID = @ID", con)
                cmd.Parameters.AddWithValue("@ID", m_IDNarudzbenice)
                Dim dr As SQLiteDataReader
                dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read Then
                    With dr
                        _Datum = .GetDateTime(0)
                        ' _StariDatum is set equal to the loaded date, so a later Datum set
                        ' compares against it.
                        _StariDatum = _Datum
                        m_Broj = .GetInt32(1)
                        Partner = .GetInt32(2)
                        m_Odgoda = .GetInt32(3)
                        If Not .IsDBNull(4) Then
                            _Komentar = .GetString(4)
                        End If
                        If Not .IsDBNull(5) Then
                            _TekstPrijePopisaArtikala = .GetString(5)
                        End If
                        If Not .IsDBNull(6) Then
                            _TekstPoslijePopisaArtikala = .GetString(6)
                        End If
                        If Not .IsDBNull(7) Then
                            _Izradio = .GetString(7)
                        End If
                    End With
                End If
                dr.Close()
                cmd.CommandText = "SELECT IDArtikal, Sifra, Naziv, Kolicina, DodatniTekst, NabCijena, rbr, Mjera FROM NarudzbenicaArtikli WHERE IDNarudzbenica = @ID ORDER BY rbr"
                ' This reader does not close the connection, which the attachment query below
                ' still needs.
                dr = cmd.ExecuteReader
                Dim dr2 As DataRow = Nothing
                Dim i As Integer = 1
                With dr
                    Do While .Read
                        dr2 = m_Tablica.NewRow
                        dr2("IDArtikal") = .Item("IDArtikal")
                        dr2("Sifra") = .Item("Sifra")
                        dr2("Naziv") = .Item("Naziv")
                        dr2("Kolicina") = .Item("Kolicina")
                        dr2("DodatniTekst") = .Item("DodatniTekst")
                        dr2("Mjera") = .Item("Mjera")
                        dr2("NabCijena") = .Item("NabCijena")
                        dr2("rbr") = .Item("rbr")
                        ' Same renumbering as in the copy loader: stored positions become 1, 2, 3
                        ' and so on in rbr order.
                        dr2("rbr") = i
                        i += 1
                        m_Tablica.Rows.Add(dr2)
                    Loop
                    .Close()
                End With

                ' Only ID and FileName are loaded, not the file content. FilePath stays null, so
                ' these rows count as stored attachments and show just their name.
                cmd.CommandText = "SELECT ID, [FileName] FROM NarudzbenicaPrivitci WHERE IDNaruzbenica = " + m_IDNarudzbenice.ToString
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                With dr
                    Do While .Read
                        dr2 = _TablicaDatoteke.NewRow
                        dr2(0) = .Item(0)
                        dr2(1) = .Item(1)
                        _TablicaDatoteke.Rows.Add(dr2)
                    Loop
                    .Close()
                End With

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
            End Try
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Sets m_Broj to the highest number among stored orders in _Datum's calendar year plus one,
    ''' e.g. 41 becomes 42, or to 1 when the year has none. On error a message box appears and
    ''' m_Broj keeps its value. It writes the field directly, so no PropertyChanged is raised.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                con.Open()
                Dim DatumOd As New Date(_Datum.Year, 1, 1, 0, 0, 0)
                Dim DatumDo As New Date(_Datum.Year, 12, 31, 23, 59, 59)
                Dim cmd As New SQLiteCommand("SELECT MAX(Broj) FROM Narudzbenica WHERE Datum >= @DatumOd AND Datum < @DatumDo", con)
                With cmd.Parameters
                    .AddWithValue("@DatumOd", DatumOd)
                    .AddWithValue("@DatumDo", DatumDo)
                End With
                Dim result As Object
                result = cmd.ExecuteScalar
                If Not result Is Nothing Then
                    If Not result.Equals(DBNull.Value) Then
                        m_Broj = CInt(result) + 1
                    Else
                        m_Broj = 1
                    End If
                Else
                    m_Broj = 1
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                con.Close()
            End Try
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Filter settings read by UcitajRobu. SvaRoba True means no sales filter.
    ''' </summary>
    Private _SvaRoba As Boolean = True
    Private _DatumProdaneOd As Date
    Private _DatumProdaneDo As Date
    Private _ChkKolicinaSkladiste As Boolean
    ''' <summary>
    ''' The rb flags choose between a fixed amount (True) and a percentage of the sold quantity
    ''' (False) for the stock option and the order-quantity option.
    ''' </summary>
    Private _rbKolicinaSkladiste As Boolean = True
    Private _KolicinaSkladisteKolicina As Decimal
    Private _KolicinaSkladistePosto As Decimal
    Private _DatumSkladisteOd As Date
    Private _DatumSkladisteDo As Date
    Private _DobavljacJeDobavljac As Boolean
    Private _ChkKolicinaNarudba As Boolean
    Private _rbKolicinaNarudba As Boolean = True
    Private _KolicinaNarudzbenica As Decimal
    Private _PostoNarudzbenica As Decimal
    Private _DatumNarudzbenicaOd As Date
    Private _DatumNarudzbenicaDo As Date


    Public Property SvaRoba As Boolean
        Get
            Return _SvaRoba
        End Get
        Set(ByVal value As Boolean)
            _SvaRoba = value
        End Set
    End Property
    Public Property DatumProdaneOd As Date
        Get
            Return _DatumProdaneOd
        End Get
        Set(ByVal value As Date)
            _DatumProdaneOd = value
        End Set
    End Property
    Public Property DatumProdaneDo As Date
        Get
            Return _DatumProdaneDo
        End Get
        Set(ByVal value As Date)
            _DatumProdaneDo = value
        End Set
    End Property
    Public Property ChkKolicinaSkladiste As Boolean
        Get
            Return _ChkKolicinaSkladiste
        End Get
        Set(ByVal value As Boolean)
            _ChkKolicinaSkladiste = value
        End Set
    End Property
    Public Property rbKolicinaSkladiste As Boolean
        Get
            Return _rbKolicinaSkladiste
        End Get
        Set(ByVal value As Boolean)
            _rbKolicinaSkladiste = value
        End Set
    End Property
    Public Property KolicinaSkladisteKolicina As Decimal
        Get
            Return _KolicinaSkladisteKolicina
        End Get
        Set(ByVal value As Decimal)
            _KolicinaSkladisteKolicina = value
        End Set
    End Property
    Public Property KolicinaSkladistePosto As Decimal
        Get
            Return _KolicinaSkladistePosto
        End Get
        Set(ByVal value As Decimal)
            _KolicinaSkladistePosto = value
        End Set
    End Property
    Public Property DatumSkladisteOd As Date
        Get
            Return _DatumSkladisteOd
        End Get
        Set(ByVal value As Date)
            _DatumSkladisteOd = value
        End Set
    End Property
    Public Property DatumSkladisteDo As Date
        Get
            Return _DatumSkladisteDo
        End Get
        Set(ByVal value As Date)
            _DatumSkladisteDo = value
        End Set
    End Property
    Public Property DobavljacJeDobavljac As Boolean
        Get
            Return _DobavljacJeDobavljac
        End Get
        Set(ByVal value As Boolean)
            _DobavljacJeDobavljac = value
        End Set
    End Property
    Public Property ChkKolicinaNarudzba As Boolean
        Get
            Return _ChkKolicinaNarudba
        End Get
        Set(ByVal value As Boolean)
            _ChkKolicinaNarudba = value
        End Set
    End Property
    Public Property rbKolicinaNarudzba As Boolean
        Get
            Return _rbKolicinaNarudba
        End Get
        Set(ByVal value As Boolean)
            _rbKolicinaNarudba = value
        End Set
    End Property
    Public Property KolicinaNarudzbenica As Decimal
        Get
            Return _KolicinaNarudzbenica
        End Get
        Set(ByVal value As Decimal)
            _KolicinaNarudzbenica = value
        End Set
    End Property
    Public Property PostoNarudzbenica As Decimal
        Get
            Return _PostoNarudzbenica
        End Get
        Set(ByVal value As Decimal)
            _PostoNarudzbenica = value
        End Set
    End Property

    Public Property DatumNarudzbenicaOd As Date
        Get
            Return _DatumNarudzbenicaOd
        End Get
        Set(ByVal value As Date)
            _DatumNarudzbenicaOd = value
        End Set
    End Property
    Public Property DatumNarudzbenicaDo As Date
        Get
            Return _DatumNarudzbenicaDo
        End Get
        Set(ByVal value As Date)
            _DatumNarudzbenicaDo = value
        End Set
    End Property


    ''' <summary>
    ''' Builds one Artikli query from the filter properties, then merges the results into the line
    ''' table. An article already present once gets its quantity increased; any other becomes a new
    ''' line. Returns True only if the whole run finished; an error shows a message box and leaves
    ''' the rows added so far.
    ''' </summary>
    Public Function UcitajRobu() As Boolean
        Dim Vratio As Boolean
        Using con As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                con.Open()
                Dim cmd As New SQLiteCommand(String.Empty, con)

                Dim SQLdodatakArtikli As String = "SELECT ID, Sifra, Naziv, NabCijena, Dodatno, Mjera"
                ' ProdanaKolicina is selected only when the order quantity is a percentage of
                ' sales. The loop below reads it only under the same condition, so the column is
                ' never missing when it is used.
                If ChkKolicinaNarudzba = True And rbKolicinaNarudzba = False Then
                    ' Each CASE turns a missing sum into 0, so wholesale plus retail sales never
                    ' add up to NULL. Only rows with artikal = 1 count here.
                    SQLdodatakArtikli += ", ((SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " + _
                    "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal=1) IS NULL " + _
                    "THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " + _
                    "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal=1) END) + " + _
                    "(SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " + _
                    "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal =1 ) " + _
                    "IS NULL THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " + _
                    "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal =1 ) END)) AS ProdanaKolicina "
                    With cmd.Parameters
                        ' The window covers whole days, from midnight of the first day to 23:59:59
                        ' of the last, compared with strict > and <.
                        .AddWithValue("@DatumKolicinaNarudzbaProdajaOd", New Date(_DatumNarudzbenicaOd.Year, _DatumNarudzbenicaOd.Month, _DatumNarudzbenicaOd.Day, 0, 0, 0))
                        .AddWithValue("@DatumKolicinaNarudzbaProdajaDo", New Date(_DatumNarudzbenicaDo.Year, _DatumNarudzbenicaDo.Month, _DatumNarudzbenicaDo.Day, 23, 59, 59))
                    End With
                End If
                SQLdodatakArtikli += " FROM Artikli "

                Dim DaliVećImaWHERE As Boolean
                ' Keeps only articles that appear on a wholesale or retail invoice with storno = 0
                ' inside the sales window.
                If _SvaRoba = False Then
                    SQLdodatakArtikli += "WHERE ((ID IN (SELECT IDArtikal FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " + _
                        "WHERE Datum > @DatumRobaProdajaOd AND Datum < @DatumRobaProdajaDo AND storno = 0)) " + _
                        "OR (ID IN (SELECT IDArtikal FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " + _
                        "WHERE Datum > @DatumRobaProdajaOd AND Datum < @DatumRobaProdajaDo AND storno = 0)))"
                    cmd.Parameters.AddWithValue("@DatumRobaProdajaOd", New DateTime(_DatumProdaneOd.Year, _DatumProdaneOd.Month, _DatumProdaneOd.Day, 0, 0, 0))
                    cmd.Parameters.AddWithValue("@DatumRobaProdajaDo", New DateTime(_DatumProdaneDo.Year, _DatumProdaneDo.Month, _DatumProdaneDo.Day, 23, 59, 59))
                    DaliVećImaWHERE = True
                End If
                ' DaliVećImaWHERE records whether a WHERE already exists, so each later filter is
                ' joined with AND instead.
                If _ChkKolicinaSkladiste = True Then
                    If DaliVećImaWHERE = True Then
                        SQLdodatakArtikli += " AND "
                    Else
                        SQLdodatakArtikli += " WHERE "
                        DaliVećImaWHERE = True
                    End If
                    ' Fixed mode keeps articles whose stock is at most the given amount.
                    ' Percentage mode compares stock with that share of the sales in the stock
                    ' window, e.g. 40 sold at 25 percent keeps articles with stock up to 10.
                    If _rbKolicinaSkladiste = True Then
                        SQLdodatakArtikli += "Kolicina <= @KolicinaSkladiste"
                        cmd.Parameters.AddWithValue("@KolicinaSkladiste", _KolicinaSkladisteKolicina)
                    Else
                        SQLdodatakArtikli += "Kolicina <= ((((SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " + _
                        "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) IS NULL " + _
                        "THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " + _
                        "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) END) + " + _
                        "(SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " + _
                        "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) IS NULL " + _
                        "THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " + _
                        "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) END))/100) " + _
                        "* @PostotakRobaSkladiste)"
                        cmd.Parameters.AddWithValue("@DatumKolicinaRobaProdajaOd", New DateTime(_DatumSkladisteOd.Year, _DatumSkladisteOd.Month, _DatumSkladisteOd.Day, 0, 0, 0))
                        cmd.Parameters.AddWithValue("@DatumKolicinaRobaProdajaDo", New DateTime(_DatumSkladisteDo.Year, _DatumSkladisteDo.Month, _DatumSkladisteDo.Day, 23, 59, 59))
                        cmd.Parameters.AddWithValue("@PostotakRobaSkladiste", _KolicinaSkladistePosto)
                    End If
                End If

                ' The supplier filter applies only when a partner is chosen. It keeps articles
                ' that appear on at least one incoming invoice from that partner.
                If _DobavljacJeDobavljac = True And m_Partner > -1 Then
                    If DaliVećImaWHERE = True Then
                        SQLdodatakArtikli += " AND "
                    Else
                        SQLdodatakArtikli += " WHERE "
                        DaliVećImaWHERE = True
                    End If
                    SQLdodatakArtikli += " (SELECT COUNT(IDArtikal) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON UFaktureArtikli.IDUfaktura = UFakture.ID " + _
                        "WHERE IDArtikal = Artikli.ID AND Partner = @Partner) > 0"
                    cmd.Parameters.AddWithValue("@Partner", m_Partner)
                End If
                SQLdodatakArtikli += " ORDER BY Naziv"

                cmd.CommandText = SQLdodatakArtikli
                Dim dr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                ' New lines continue numbering after the highest existing rbr.
                Dim il As Integer = MaxRbrArtikli()
                With dr
                    Dim dr2 As DataRow = Nothing
                    Do While .Read
                        ' Articles already on the order are matched by ID. Only a single match is
                        ' updated; none or several lead to a new line.
                        Dim red() As DataRow = m_Tablica.Select("IDArtikal = " & .Item("ID").ToString)
                        If red.Length = 1 Then
                            If _ChkKolicinaNarudba = True Then
                                If _rbKolicinaNarudba = True Then
                                    red(0)("Kolicina") = CDec(red(0)("Kolicina")) + _KolicinaNarudzbenica
                                Else
                                    ' Percentage mode rounds up, e.g. 17 sold at 30 percent gives
                                    ' 5.1 and so 6.
                                    red(0)("Kolicina") = CDec(red(0)("Kolicina")) + Math.Ceiling((CDec(.Item("ProdanaKolicina")) / 100) * _PostoNarudzbenica)
                                End If
                            End If
                        Else
                            dr2 = m_Tablica.NewRow
                            dr2("IDArtikal") = .Item("ID")
                            dr2("Sifra") = .Item("Sifra")
                            dr2("Naziv") = .Item("Naziv")
                            dr2("NabCijena") = .Item("NabCijena")
                            dr2("DodatniTekst") = .Item("Dodatno")
                            If _ChkKolicinaNarudba = True Then
                                If _rbKolicinaNarudba = True Then
                                    dr2("Kolicina") = _KolicinaNarudzbenica
                                Else
                                    dr2("Kolicina") = Math.Ceiling((CDec(.Item("ProdanaKolicina")) / 100) * _PostoNarudzbenica)
                                End If
                            Else
                                ' Without the quantity option new lines start at 0, and lines
                                ' already present are left untouched.
                                dr2("Kolicina") = 0
                            End If
                            ' Artikli.Mjera holds a unit ID. A null reads as empty text and is
                            ' skipped; otherwise the unit name comes from the cached table.
                            If .Item("Mjera").ToString.Length > 0 Then
                                red = kGlavna.TablaMjere.Select("ID = " & .Item("Mjera").ToString)
                                If red.Length > 0 Then
                                    dr2("Mjera") = red(0)("Naziv")
                                End If
                            End If
                            dr2("rbr") = il
                            il += 1
                            m_Tablica.Rows.Add(dr2)
                        End If
                    Loop
                    .Close()
                End With
                Vratio = True
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                con.Close()
            End Try
        End Using
        Return Vratio
    End Function
    ''' <summary>
    ''' Appends one line per article, with quantities summed over the given incoming invoices. It
    ''' joins on the article code and counts only rows with artikal = 1, e.g. indices 3 and 8 give
    ''' the condition "IDUFaktura = 3 OR IDUFaktura =8". Rows are added without checking lines
    ''' already present, NabCijena is left null and rbr comes from the table's auto-increment. A
    ''' null array does nothing.
    ''' </summary>
    Public Function UcitajRobuIzUlaznih(ByVal mIndexi() As Integer) As Byte
        If Not mIndexi Is Nothing Then
            Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim cmdStr As String = "SELECT IDArtikal, UFaktureArtikli.Sifra, UFaktureArtikli.Naziv, SUM(UFaktureArtikli.Kolicina) AS Kolicina, Dodatno, Mjere.Naziv AS Mjera FROM UFaktureArtikli INNER JOIN Artikli ON UFaktureArtikli.Sifra = Artikli.Sifra LEFT OUTER JOIN Mjere ON Artikli.Mjera = Mjere.ID WHERE artikal = 1 AND (IDUFaktura = "
                    Dim ima As Boolean
                    For i As Integer = 0 To mIndexi.Length - 1
                        If ima = False Then
                            cmdStr += mIndexi(i).ToString
                            ima = True
                        Else
                            cmdStr += " OR IDUFaktura =" + mIndexi(i).ToString
                        End If
                    Next
                    cmdStr += ") GROUP BY IDArtikal, UFaktureArtikli.Sifra, UFaktureArtikli.Naziv, Dodatno ORDER BY UFaktureArtikli.Sifra, UFaktureArtikli.Naziv, Mjere.Naziv"

                    cn.Open()
                    Dim cmd As New SQLiteCommand(cmdStr, cn)
                    Dim dr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim dr2 As DataRow = Nothing
                    Do While dr.Read
                        dr2 = m_Tablica.NewRow
                        dr2("IDArtikal") = dr("IDArtikal")
                        dr2("Sifra") = dr("Sifra")
                        dr2("Naziv") = dr("Naziv")
                        dr2("Kolicina") = dr("Kolicina")
                        dr2("DodatniTekst") = dr("Dodatno")
                        dr2("Mjera") = dr("Mjera")
                        m_Tablica.Rows.Add(dr2)
                    Loop
                    dr.Close()
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Appends lines from the given offers in two passes: first plain articles (artikal = 1) summed
    ''' per article, then items with artikal = 2 expanded through NormativPraviArtikli into their
    ''' component articles. An article that appears both directly and as a component gets two
    ''' separate lines.
    ''' </summary>
    Public Function UcitajRobuIzPonuda(ByVal mIndexi() As Integer) As Byte
        If Not mIndexi Is Nothing Then
            Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim cmdStr As String = "SELECT Artikli.ID, Artikli.Sifra, Artikli.Naziv, SUM(PonudaArtikli.Kolicina) AS Kolicina, Artikli.Dodatno, Mjere.Naziv AS Mjera, Artikli.NabCijena AS NabCijena FROM PonudaArtikli INNER JOIN Artikli ON PonudaArtikli.Sifra = Artikli.Sifra LEFT OUTER JOIN Mjere ON Artikli.Mjera = Mjere.ID WHERE artikal = 1 AND (IDPonuda = "
                    Dim ima As Boolean
                    For i As Integer = 0 To mIndexi.Length - 1
                        If ima = False Then
                            cmdStr += mIndexi(i).ToString
                            ima = True
                        Else
                            cmdStr += " OR IDPonuda =" + mIndexi(i).ToString
                        End If
                    Next
                    cmdStr += ") GROUP BY Artikli.ID, Artikli.Sifra, Artikli.Naziv, Artikli.Dodatno, Mjere.Naziv "

                    cn.Open()
                    Dim cmd As New SQLiteCommand(cmdStr, cn)
                    ' This reader leaves the connection open for the normative query; Finally
                    ' closes it.
                    Dim dr As SQLiteDataReader = cmd.ExecuteReader
                    Dim RedRez As DataRow = Nothing
                    With dr
                        Do While .Read
                            RedRez = m_Tablica.NewRow
                            RedRez("IDArtikal") = .Item("ID")
                            RedRez("Sifra") = .Item("Sifra")
                            RedRez("Naziv") = .Item("Naziv")
                            RedRez("Kolicina") = .Item("Kolicina")
                            RedRez("DodatniTekst") = .Item("Dodatno")
                            RedRez("Mjera") = .Item("Mjera")
                            RedRez("NabCijena") = .Item("NabCijena")
                            m_Tablica.Rows.Add(RedRez)
                        Loop
                        .Close()
                    End With
                    'normativi
                    cmdStr = "SELECT Artikli.ID, Artikli.Sifra, Artikli.Naziv, SUM(PonudaArtikli.Kolicina * NormativPraviArtikli.Kolicina) AS Kolicina, Artikli.Dodatno, Mjere.Naziv AS Mjera, Artikli.NabCijena AS NabCijena  FROM PonudaArtikli INNER JOIN NormativPraviArtikli " + _
                        "ON PonudaArtikli.IDArtikal = NormativPraviArtikli.IDNormativ INNER JOIN Artikli ON NormativPraviArtikli.IDArtikal = Artikli.ID LEFT OUTER JOIN Mjere ON Artikli.Mjera = Mjere.ID " + _
                        " WHERE PonudaArtikli.artikal = 2 AND (IDPonuda="
                    ' The flag must start over for the second list; otherwise the first index
                    ' would be prefixed with OR, as in "(IDPonuda= OR IDPonuda =3".
                    ima = False
                    For i As Integer = 0 To mIndexi.Length - 1
                        If ima = False Then
                            cmdStr += mIndexi(i).ToString
                            ima = True
                        Else
                            cmdStr += " OR IDPonuda =" + mIndexi(i).ToString
                        End If
                    Next
                    cmdStr += ") GROUP BY Artikli.ID, Artikli.Sifra, Artikli.Naziv, Artikli.Dodatno, Mjere.Naziv "
                    ' A component's quantity is the offer quantity times the amount per normative,
                    ' summed, e.g. 3 normatives needing 2 each give 6.
                    cmd.CommandText = cmdStr
                    dr = cmd.ExecuteReader
                    RedRez = Nothing
                    With dr
                        Do While .Read
                            RedRez = m_Tablica.NewRow
                            RedRez("IDArtikal") = .Item("ID")
                            RedRez("Sifra") = .Item("Sifra")
                            RedRez("Naziv") = .Item("Naziv")
                            RedRez("Kolicina") = .Item("Kolicina")
                            RedRez("DodatniTekst") = .Item("Dodatno")
                            RedRez("Mjera") = .Item("Mjera")
                            RedRez("NabCijena") = .Item("NabCijena")
                            m_Tablica.Rows.Add(RedRez)
                        Loop
                        .Close()
                    End With
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
        Return Nothing
    End Function
    Private strArtikliNaziv As String = String.Empty
    Private bArtikliNaziv As Boolean

    Public Property StringArtikliNaziv As String
        Get
            Return strArtikliNaziv
        End Get
        Set(ByVal value As String)
            strArtikliNaziv = value
        End Set
    End Property
    Public Property ArtikliNaziv As Boolean
        Get
            Return bArtikliNaziv
        End Get
        Set(ByVal value As Boolean)
            bArtikliNaziv = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new order dated now, with filter windows from 1 January to the end of today. It
    ''' takes the next number for the year and reserves its key in kGlavna.IntegeriNarudzbe. When
    ''' another open order holds the key, the number rises and skips numbers already stored, e.g. in
    ''' 2024 a held 12 and a stored 13 lead to 14 and the key "142024". The tables are built last.
    ''' </summary>
    Public Sub New(ByVal numer As Integer, ByVal start As Integer)
        _Datum = Now
        _DatumProdaneOd = New Date(_Datum.Year, 1, 1, 0, 0, 0)
        _DatumProdaneDo = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)
        _DatumSkladisteOd = _DatumProdaneOd
        _DatumSkladisteDo = _DatumProdaneDo
        _DatumNarudzbenicaOd = _DatumProdaneOd
        _DatumNarudzbenicaDo = _DatumProdaneDo
        ' Fields are set directly so the Datum setter does not renumber during construction.
        _StariDatum = _Datum
        _DatumValute = _Datum
        NoviBroj()
        _MojID = m_Broj.ToString & _Datum.Year.ToString
        While kGlavna.IntegeriNarudzbe.Contains(_MojID)
            Broj = Broj + 1
            While BrojPostoji()
                Broj = Broj + 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        End While
        kGlavna.IntegeriNarudzbe.Add(_MojID)
        InicijalizirajTablice()
    End Sub
    ''' <summary>
    ''' Key reserved in kGlavna.IntegeriNarudzbe, made of the number and the year; Dispose removes
    ''' it again.
    ''' </summary>
    Private _MojID As String
    Public Property MojID As String
        Get
            Return _MojID
        End Get
        Set(value As String)
            _MojID = value
        End Set
    End Property

    ''' <summary>
    ''' Opens order ID for editing. The tables must exist before UcitajNarudzbenicu fills them. No
    ''' key is reserved here; DatumValute comes from the loaded date plus the payment days, and the
    ''' filter windows use today.
    ''' </summary>
    Public Sub New(ByVal numer As Integer, ByVal start As Integer, ByVal ID As Integer)
        mjenjam = True
        InicijalizirajTablice()
        UcitajNarudzbenicu(ID)
        _DatumValute = _Datum.AddDays(m_Odgoda)
        _DatumProdaneOd = New Date(Now.Year, 1, 1, 0, 0, 0)
        _DatumProdaneDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _DatumSkladisteOd = _DatumProdaneOd
        _DatumSkladisteDo = _DatumProdaneDo
        _DatumNarudzbenicaOd = _DatumProdaneOd
        _DatumNarudzbenicaDo = _DatumProdaneDo
    End Sub
    ''' <summary>
    ''' Creates a new order numbered and reserved as in the first constructor, then fills it from
    ''' order IDLIKE.
    ''' </summary>
    Public Sub New(ByVal numer As Integer, ByVal start As Integer, ByVal IDLIKE As Integer, ByVal nesto As Byte)
        mjenjam = True
        InicijalizirajTablice()
        ' _Datum is set before the copy, so the price-conversion test in UcitajNarudzbenicuLIKE
        ' sees today's year.
        _Datum = Now
        _StariDatum = _Datum
        _DatumProdaneOd = New Date(_Datum.Year, 1, 1, 0, 0, 0)
        _DatumProdaneDo = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)
        _DatumSkladisteOd = _DatumProdaneOd
        _DatumSkladisteDo = _DatumProdaneDo
        _DatumNarudzbenicaOd = _DatumProdaneOd
        _DatumNarudzbenicaDo = _DatumProdaneDo
        NoviBroj()
        _MojID = m_Broj.ToString & _Datum.Year.ToString
        While kGlavna.IntegeriNarudzbe.Contains(_MojID)
            Broj = Broj + 1
            While BrojPostoji()
                Broj = Broj + 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString
        End While
        kGlavna.IntegeriNarudzbe.Add(_MojID)
        UcitajNarudzbenicuLIKE(IDLIKE)
        ' After the copy, DatumValute is rebuilt from today and the copied payment days.
        _DatumValute = _Datum.AddDays(m_Odgoda)
        mjenjam = False
    End Sub

    ''' <summary>
    ''' Only TablicaDatoteke, Izradio, DatumValute, Odgoda, Partner and Broj raise this event; Datum
    ''' and the text properties change without notifying.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
