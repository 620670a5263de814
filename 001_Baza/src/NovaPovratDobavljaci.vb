' Models one return of goods to a supplier: a header (number, date, partner), a DataTable of item
' lines with computed totals, and a table of file attachments. A constructor builds the in-memory
' tables and either assigns the next number for the year, loads an existing return, or copies
' prepared lines for one partner; UcitajPonuduKupac can instead pull lines from a customer return.
' Callers edit the Tablica rows, and every row change recomputes the purchase and sale totals
' unless the mjenjam flag is set during bulk loads. SpremiPovrat writes the header, lines and
' attachments in one SQLite transaction. On that save it reverses the stock effect of any lines
' previously stored for the return and applies the current ones.
Imports System.ComponentModel
Imports System.Data.SQLite
Public Class NovaPovratDobavljaci
    Implements IDisposable

    ''' <summary>
    ''' Item lines of the return; its RowChanged/RowDeleted events drive the totals in m_IznosNabava
    ''' and m_IznosProdaja.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Stays -1 until a partner is assigned through the property or the partner constructor.
    ''' </summary>
    Private m_Partner As Integer = -1
    Private m_Broj As Integer
    Private m_IDPovratnica As Integer
    ''' <summary>
    ''' Sum of the NabavaIznos column, kept current by m_TablaArtikli_RowChanged and written as
    ''' NabavaUkupno on save.
    ''' </summary>
    Private m_IznosNabava As Decimal
    ''' <summary>
    ''' Sum of the ProdajaIznos column, written as ProdajaUkupno on save.
    ''' </summary>
    Private m_IznosProdaja As Decimal
    ''' <summary>
    ''' When set, it is re-read after each totals recalculation so a bound control shows the new
    ''' amount.
    ''' </summary>
    Private m_BindIznos As System.Windows.Forms.Binding
    Private m_Datum As Date
    ''' <summary>
    ''' While True, row events do not recompute totals, so a load adds many rows without
    ''' recalculating after each one.
    ''' </summary>
    Private mjenjam As Boolean
    ''' <summary>
    ''' Save mode: 1 updates the existing header (set by UcitajPonudu); 0 and 2 insert a new header.
    ''' 0 is the default, is also set by UcitajPonuduKupac, and 2 is set by the partner constructor.
    ''' </summary>
    Private Uredi As Integer


    ''' <summary>
    ''' Filled by UcitajPonudu or by SpremiPovrat after an insert via last_insert_rowid.
    ''' </summary>
    Public ReadOnly Property IDPovratnica() As Integer
        Get
            Return m_IDPovratnica
        End Get
    End Property

    ''' <summary>
    ''' Attachments: rows with an ID already exist in the database, and rows whose ID is null are
    ''' new files that SpremiPovrat reads from FilePath and inserts.
    ''' </summary>
    Private _TablicaDatoteke As DataTable

    Public Property TablicaDatoteke() As DataTable
        Get
            Return _TablicaDatoteke
        End Get
        Set(value As DataTable)
            _TablicaDatoteke = value
        End Set
    End Property


    ''' <summary>
    ''' Exposes the item-line table created by InicijalizirajTablice; callers add and edit rows on
    ''' it directly.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal value As DataTable)

        End Set
    End Property


    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal value As Integer)
            m_Partner = value
        End Set
    End Property


    Public Property Datum() As Date
        Get
            Return m_Datum
        End Get
        Set(ByVal value As Date)
            m_Datum = value
        End Set
    End Property

    Public Property Broj() As Integer
        Get
            Return m_Broj
        End Get
        Set(ByVal value As Integer)
            m_Broj = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the purchase-price total, not the sale total.
    ''' </summary>
    Public Property Iznos() As Decimal
        Get
            Return m_IznosNabava
        End Get
        Set(value As Decimal)

        End Set
    End Property

    Public Property BindIznos() As System.Windows.Forms.Binding
        Get
            Return m_BindIznos
        End Get
        Set(ByVal value As System.Windows.Forms.Binding)
            m_BindIznos = value
        End Set
    End Property

    ''' <summary>
    ''' Must run before any loading or saving, because both go through m_Tablica and
    ''' _TablicaDatoteke. Each call replaces both tables with new ones.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        m_Tablica = New DataTable

        With m_Tablica
            With .Columns
                .Clear()
                .Add("IDArtikal", GetType(Integer))
                .Add("Sifra", GetType(String))
                .Add("Naziv", GetType(String))
                .Add("Mjera", GetType(Integer))
                .Add("Kolicina", GetType(Decimal))
                .Add("NabCijena", GetType(Decimal))
                .Add("Cijena", GetType(Decimal))
                ' Expression columns are computed by the DataTable, e.g. NabCijena 4.50 and
                ' Kolicina 2 give NabavaIznos 9.00, and they are never written back to the
                ' database directly.
                .Add("NabavaIznos", GetType(Decimal), "NabCijena * Kolicina")
                .Add("ProdajaIznos", GetType(Decimal), "Cijena * Kolicina")
                ' Line ordinal; rows that do not set it get the next auto-increment value with
                ' step 1, while loaded rows carry their stored value.
                .Add("rbr", GetType(Integer))
                .Item("rbr").AutoIncrement = True
                .Item("rbr").AutoIncrementStep = 1

                .Item("IDArtikal").AllowDBNull = False
                .Item("Sifra").AllowDBNull = False
                .Item("Naziv").AllowDBNull = False
                .Item("Mjera").AllowDBNull = False
                .Item("Kolicina").AllowDBNull = False
                ' A new row gets quantity 1 unless the caller sets another value.
                .Item("Kolicina").DefaultValue = 1
                .Item("NabCijena").AllowDBNull = False

            End With

            ' Deletion is routed to the same handler so removing a line also lowers the totals.
            AddHandler .RowChanged, AddressOf m_TablaArtikli_RowChanged
            AddHandler .RowDeleted, AddressOf m_TablaArtikli_RowChanged

        End With
        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' ISNULL turns the bracketed path into an empty string when FilePath is null, so
            ' loaded attachments show only their name and new ones show name plus path.
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With



    End Function


    ''' <summary>
    ''' Next return number for the year of m_Datum: MAX(Broj)+1 over that year's returns, e.g.
    ''' highest 17 gives 18. m_Datum must already be set before this is called.
    ''' </summary>
    Private Function NoviBroj() As Byte

        Using VezaSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim Naredba As SQLiteCommand
                Dim naredba_tekst As String
                Dim rezultat As New Object
                VezaSQLite.Open()
                Dim Pocetak, Kraj As DateTime
                ' The year window runs from 1 January 00:00:00 to 31 December 23:59:59, and both
                ' bounds are formatted by Vratidatum before being concatenated into the SQL.
                Pocetak = New Date(m_Datum.Year, 1, 1, 0, 0, 0)
                Kraj = New Date(m_Datum.Year, 12, 31, 23, 59, 59)

                naredba_tekst = "SELECT MAX(Broj) FROM PovratDobavljacima WHERE Datum >= " & Vratidatum(Pocetak, True, False) & " AND datum < " & Vratidatum(Kraj, True, False)

                Naredba = New SQLiteCommand(naredba_tekst, VezaSQLite)

                rezultat = Naredba.ExecuteScalar()


                ' MAX over no rows yields NULL, which arrives as DBNull, so the first return of a
                ' year is numbered 1.
                If Not rezultat Is Nothing Then
                    If Not rezultat.Equals(DBNull.Value) Then
                        m_Broj = CType(rezultat, Integer) + 1
                    Else
                        m_Broj = 1
                    End If
                Else
                    m_Broj = 1
                End If


            Catch ex As Exception

                ' On a database error only a message is shown and m_Broj keeps its previous value.
                MsgBox(ex.Message)


            Finally
                VezaSQLite.Close()

            End Try

        End Using

    End Function

    ''' <summary>
    ''' True when another return in the current calendar year (taken from Now, not from m_Datum)
    ''' already uses m_Broj, so a caller can reject a duplicate number before saving.
    ''' </summary>
    Public Function BrojPostoji() As Boolean

        Using VezaSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim Naredba As SQLiteCommand
                Dim naredba_tekst As String
                Dim rezultat As New Object
                VezaSQLite.Open()
                Dim Pocetak, Kraj As DateTime
                Pocetak = New Date(Now.Year, 1, 1, 0, 0, 0)
                Kraj = New Date(Now.Year, 12, 31, 23, 59, 59)

                naredba_tekst = "SELECT COUNT(*) FROM PovratDobavljacima WHERE Datum >= " & Vratidatum(Pocetak, True, False) & " AND datum < " & Vratidatum(Kraj, True, False) & _
                " AND Broj = " & m_Broj.ToString

                Naredba = New SQLiteCommand(naredba_tekst, VezaSQLite)

                ' When editing, the return's own header is excluded, so keeping its existing
                ' number does not count as a clash.
                If Me.Uredi = 1 Then
                    Naredba.CommandText &= " AND ID <> " & m_IDPovratnica.ToString
                End If

                rezultat = Naredba.ExecuteScalar()

                If Not rezultat Is Nothing Then
                    If Not rezultat.Equals(DBNull.Value) Then
                        If CType(rezultat, Integer) > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Catch ex As Exception

                ' After an error the function falls through and returns the Boolean default,
                ' False.
                MsgBox(ex.Message)

            Finally
                VezaSQLite.Close()
            End Try
        End Using


    End Function
    ''' <summary>
    ''' Finds one article in kGlavna.TablaArtikli by code (JeSifra = 1) or by name, returns its ID
    ''' and fills the other identifier, purchase price, unit and sale price through the ByRef
    ''' arguments. With zero or several matches nothing is filled and the function returns the
    ''' Integer default 0.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByVal opis As String, ByRef VratiString As String, ByRef NabCijena As Decimal, ByRef MjeraID As Integer, ByRef Cijena As Decimal) As Integer

        Dim Criteria As String

        If JeSifra = 1 Then
            ' Doubling single quotes keeps a value containing an apostrophe from breaking the
            ' DataTable filter expression.
            Criteria = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            Criteria = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If

        Dim Nadjeni As DataRow()
        ' The extra Aktivan = 1 condition is added only when the
        ' bOpcijeTvrtka.ArtikliSamoAktivniUnos option is on.
        Nadjeni = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos, Criteria & " AND Aktivan = 1", Criteria).ToString)

        ' An ambiguous search, for example two articles with the same name, is treated like no
        ' match.
        If Nadjeni.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = Nadjeni(0)("Naziv").ToString
            Else
                VratiString = Nadjeni(0)("Sifra").ToString
            End If

            NabCijena = CType(Nadjeni(0)("NabCijena"), Decimal)
            MjeraID = CType(Nadjeni(0)("IDMjera"), Integer)
            Cijena = CType(Nadjeni(0)("Cijena"), Decimal)

            Return CType(Nadjeni(0)("ID"), Integer)

        End If

    End Function

    ''' <summary>
    ''' Saves header, lines and attachments in one transaction and reports every article ID whose
    ''' stock it touched through indexiArtikli, so the caller can refresh those articles. On any
    ''' error everything is rolled back, a message box is shown, and False is returned.
    ''' </summary>
    Public Function SpremiPovrat(ByRef indexiArtikli As Integer()) As Boolean


        Dim nadjeno As Boolean = False
        Dim porukica As String = String.Empty
        Dim indexIzlaz As Integer = 0

        Dim Transakcija As SQLiteTransaction = Nothing
        Dim Naredba As SQLiteCommand

        Dim Novi As DataRow

        Dim Zapisi As Integer

        ' Holds the previously stored lines (article, quantity) so their stock effect can be
        ' reversed before the new lines are applied.
        Dim tablica_artikli_povrati As New DataTable
        With tablica_artikli_povrati.Columns
            .Add("ID_Artikla", GetType(Integer))
            .Add("Kolicina", GetType(Decimal))
        End With

        Using VezaSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                VezaSQLite.Open()
                ' Every command below shares this transaction, so stock changes, line rewrites and
                ' attachment changes commit or roll back together.
                Transakcija = VezaSQLite.BeginTransaction()
                Naredba = New SQLiteCommand(String.Empty, VezaSQLite)

                With Naredba

                    ' Modes 0 and 2 insert a new header and read back its rowid in the same
                    ' command; mode 1 updates the header identified by m_IDPovratnica.
                    If Me.Uredi = 0 Or Me.Uredi = 2 Then
                        .CommandText = "INSERT INTO PovratDobavljacima ( Broj, Datum, Partner, ProdajaUkupno, NabavaUkupno, storno, IDOperater) " &
                        "VALUES ( @Broj, @Datum, @Partner, @ProdajaUkupno, @NabavaUkupno, 0, @IDOperater);SELECT last_insert_rowid()"
                    Else
                        .CommandText = "UPDATE PovratDobavljacima SET Broj = @Broj, Datum = @Datum, Partner = @Partner, ProdajaUkupno = @ProdajaUkupno, " & _
                    "NabavaUkupno = @NabavaUkupno, storno = 0, IDOperater=@IDOperater WHERE ID = @ID"
                    End If

                    .Transaction = Transakcija

                    With .Parameters
                        .Clear()
                        ' @ID is only needed by the UPDATE text, so it is added only in edit mode.
                        If Me.Uredi = 1 Then .AddWithValue("@ID", m_IDPovratnica)
                        .AddWithValue("@Broj", m_Broj)
                        .AddWithValue("@Datum", m_Datum)
                        .AddWithValue("@Partner", m_Partner)
                        .AddWithValue("@NabavaUkupno", m_IznosNabava)
                        .AddWithValue("@ProdajaUkupno", m_IznosProdaja)

                        ' Without a current operator the header is stored with operator -1.
                        If bTrenutniOperater Is Nothing Then
                            .AddWithValue("@IDOperater", -1)
                        Else
                            .AddWithValue("@IDOperater", bTrenutniOperater.IDOperater)
                        End If


                    End With

                    Dim Rezultat As New Object

                    If Me.Uredi = 0 Or Me.Uredi = 2 Then

                        ' ExecuteScalar returns the result of the trailing SELECT
                        ' last_insert_rowid(), which becomes the new return ID used for all lines
                        ' and attachments.
                        Rezultat = .ExecuteScalar()

                        If Not Rezultat Is Nothing AndAlso Not Rezultat.Equals(DBNull.Value) Then
                            m_IDPovratnica = CType(Rezultat, Integer)
                            Zapisi = 1
                        Else
                            ' Throwing here sends control to the Catch, which rolls the
                            ' transaction back.
                            Throw New Exception("Unos povratnice nije uspio !!!")
                        End If
                    Else
                        ' In update mode Zapisi is the number of header rows changed; if it is not
                        ' 1, the old-line reversal and deletion below are skipped, but the new
                        ' lines are still written.
                        Zapisi = .ExecuteNonQuery

                    End If


                    If Zapisi = 1 Then

                        ' Reads the lines stored before this save; for a freshly inserted header
                        ' this lookup is expected to return nothing.
                        .CommandText = "SELECT IDArtikal, Kolicina FROM PovratDobavljaciArtikli WHERE IDPovrat = @IDFakture"

                        With .Parameters
                            .Clear()
                            .AddWithValue("@IDFakture", m_IDPovratnica)
                        End With

                        Dim tReader As SQLiteDataReader
                        tReader = .ExecuteReader

                        With tReader

                            While .Read

                                Novi = tablica_artikli_povrati.NewRow

                                ' Copies by position, which works because the SELECT lists
                                ' IDArtikal and Kolicina in the same order as the temporary
                                ' table's columns.
                                For i As Integer = 0 To .FieldCount - 1
                                    Novi(i) = tReader(i)
                                Next

                                tablica_artikli_povrati.Rows.Add(Novi)

                            End While

                        End With

                        tReader.Close()
                        tReader = Nothing

                        If tablica_artikli_povrati.Rows.Count > 0 Then
                            ' Adds the old returned quantities back to stock, undoing the
                            ' subtraction applied when those lines were saved.
                            .CommandText = "UPDATE Artikli SET kolicina = kolicina + @kolicina WHERE ID = @IDArtikla"

                            With .Parameters
                                .Clear()
                                .Add(New SQLiteParameter("@IDArtikla", DbType.Int32))
                                .Add(New SQLiteParameter("@kolicina", DbType.Decimal))
                            End With

                            For i As Integer = 0 To tablica_artikli_povrati.Rows.Count - 1

                                .Parameters(0).Value = tablica_artikli_povrati.Rows(i).Item(0)
                                .Parameters(1).Value = tablica_artikli_povrati.Rows(i).Item(1)

                                ' An article ID is reported only when exactly one article row was
                                ' updated. The array is grown one slot per entry, so an article
                                ' can appear twice: once for the reversal and once for the new
                                ' line.
                                If .ExecuteNonQuery = 1 Then

                                    Array.Resize(indexiArtikli, indexIzlaz + 1)
                                    indexiArtikli.SetValue(CType(tablica_artikli_povrati.Rows(i).Item(0), Integer), indexIzlaz)
                                    indexIzlaz += 1
                                End If
                            Next
                        End If


                        ' Old lines are removed so the current m_Tablica rows fully replace them.
                        ' Example: an old line of 2 units and a new line of 3 units of article 5
                        ' give stock +2 then -3, net -1.
                        .CommandText = "DELETE FROM PovratDobavljaciArtikli WHERE IDPovrat = " & m_IDPovratnica.ToString
                        .ExecuteNonQuery()

                    End If

                    ' One parameter set serves both the stock UPDATE and the line INSERT below, so
                    ' per row only the values and the command text change.
                    With .Parameters
                        .Clear()
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@IDPovrat", DbType.Int32)
                        .Add("@Sifra", DbType.String)
                        .Add("@Naziv", DbType.String)
                        .Add("@Mjera", DbType.Int32)
                        .Add("@NabCijena", DbType.Decimal)
                        .Add("@ProdCijena", DbType.Decimal)
                        .Add("@Kolicina", DbType.Decimal)
                        .Add("@rbr", DbType.Int32)
                    End With


                    ' Every current line lowers stock by its quantity and is stored with the
                    ' return ID just obtained or loaded.
                    For i As Integer = 0 To m_Tablica.Rows.Count - 1
                        Novi = m_Tablica.Rows(i)

                        With .Parameters
                            .Item("@IDArtikal").Value = Novi("IDArtikal")
                            .Item("@IDPovrat").Value = m_IDPovratnica

                            .Item("@Sifra").Value = Novi("Sifra")
                            .Item("@Naziv").Value = Novi("Naziv")
                            .Item("@Mjera").Value = Novi("Mjera")
                            .Item("@NabCijena").Value = Novi("NabCijena")
                            .Item("@ProdCijena").Value = Novi("Cijena")
                            .Item("@Kolicina").Value = Novi("Kolicina")
                            .Item("@rbr").Value = Novi("rbr")

                        End With

                        ' A return to a supplier takes goods out of stock, so quantity is
                        ' subtracted.
                        .CommandText = "UPDATE Artikli SET Kolicina = Kolicina - @Kolicina WHERE ID = @IDArtikal"

                        .ExecuteNonQuery()

                        ' Every current line's article is reported, whether or not the stock
                        ' update matched a row.
                        Array.Resize(indexiArtikli, indexIzlaz + 1)
                        indexiArtikli.SetValue(CType(Novi.Item("IDArtikal"), Integer), indexIzlaz)
                        indexIzlaz += 1

                        ' The command text is swapped after the stock update, while the parameter
                        ' values stay bound for the insert.
                        .CommandText = "INSERT INTO PovratDobavljaciArtikli (IDArtikal, IDPovrat, Sifra, Naziv, Mjera, NabCijena, ProdCijena, Kolicina, rbr) VALUES " & _
                        "(@IDArtikal, @IDPovrat, @Sifra, @Naziv, @Mjera, @NabCijena, @ProdCijena, @Kolicina, @rbr)"

                        .ExecuteNonQuery()

                    Next

                    ' Only an edited return can already have stored attachments, so pruning
                    ' happens only in mode 1.
                    If Me.Uredi = 1 Then
                        ' An empty attachment table means the user removed every attachment, so
                        ' all stored ones for this return are deleted.
                        If _TablicaDatoteke.Rows.Count = 0 Then
                            .CommandText = "DELETE FROM PovratDobavljacimaPrivitci WHERE IDPovrat = " & Me.m_IDPovratnica.ToString
                            .ExecuteNonQuery()
                        Else
                            ' Rows with an ID are the stored attachments the user kept; any stored
                            ' attachment not among them is deleted.
                            Dim sveID = _TablicaDatoteke.Select("ID IS NOT NULL")

                            If sveID.Length = 0 Then
                                .CommandText = "DELETE FROM PovratDobavljacimaPrivitci WHERE IDPovrat = " & Me.m_IDPovratnica.ToString
                                .ExecuteNonQuery()
                            Else
                                Dim prviID As Boolean
                                ' Builds an SQL list from the kept IDs, e.g. IDs 3 and 9 give
                                ' "(3,9)", and prviID controls when a comma is placed before an
                                ' ID.
                                Dim SQLID As String = "("

                                For i As Integer = 0 To sveID.Length - 1
                                    If prviID Then
                                        SQLID &= "," & sveID(i)("ID").ToString
                                    Else
                                        SQLID &= sveID(i)("ID").ToString
                                        prviID = True
                                    End If
                                Next

                                SQLID &= ")"

                                .CommandText = "DELETE FROM PovratDobavljacimaPrivitci WHERE IDPovrat = " & Me.m_IDPovratnica.ToString & " AND ID NOT IN " & SQLID
                                .ExecuteNonQuery()
                            End If
                        End If

                    End If
                    ' Rows without an ID are files added in this session and are inserted whatever
                    ' the save mode.
                    Dim sveIzmjene = _TablicaDatoteke.Select("ID IS NULL")
                    If sveIzmjene.Length > 0 Then
                        With .Parameters
                            .Clear()
                            .AddWithValue("@IDFaktura", Me.m_IDPovratnica)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)
                        End With
                        Naredba.CommandText = "INSERT INTO PovratDobavljacimaPrivitci(IDPovrat,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"
                        Dim Content As String
                        Dim stream As System.IO.FileStream
                        Dim Buffer As Byte()
                        Dim CitajRed As Long
                        For i As Integer = 0 To sveIzmjene.Length - 1
                            ' A new attachment whose file no longer exists at FilePath is skipped
                            ' without an error.
                            If System.IO.File.Exists(sveIzmjene(i)("FilePath").ToString) Then
                                Content = String.Empty
                                Try
                                    stream = New System.IO.FileStream(sveIzmjene(i)("FilePath").ToString, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                                    ' The whole file is read into one buffer sized to the stream
                                    ' length, so the file length must fit in an Integer.
                                    ReDim Buffer(CType(stream.Length, Integer) - 1)
                                    CitajRed = stream.Read(Buffer, 0, stream.Length)
                                    stream.Close()
                                    ' The file content is stored as a Base64 string in the File
                                    ' column.
                                    Content = Convert.ToBase64String(Buffer, 0, Buffer.Length)
                                    With Naredba.Parameters
                                        .Item("@FileName").Value = sveIzmjene(i)("FileName").ToString
                                        .Item("@File").Value = Content
                                    End With
                                    Naredba.ExecuteNonQuery()
                                Catch ex As Exception
                                    ' Rethrowing passes the failure to the outer Catch, which
                                    ' rolls back the whole save.
                                    Throw
                                Finally
                                    If Not stream Is Nothing Then stream.Close()
                                End Try

                            End If
                        Next
                    End If

                    ' Reached only if no step threw, and only then is the save reported as
                    ' successful.
                    Transakcija.Commit()
                    nadjeno = True

                End With

            Catch ex As Exception

                ' A failure at any step, including the header insert, undoes all stock and line
                ' changes made so far in this call.
                If Not Transakcija Is Nothing Then Transakcija.Rollback()

                nadjeno = False
                porukica = ex.Message

            Finally
                VezaSQLite.Close()
            End Try
        End Using

        ' Errors are reported here, after the connection is closed, with the exception message
        ' collected in the Catch.
        If Not nadjeno Then MsgBox("Opis greške :" & vbNewLine & porukica, vbCritical, "Spremanje povratnice - Greška")
        Return nadjeno

    End Function

    ''' <summary>
    ''' Recomputes both totals from the line table and refreshes the bound amount. Loaders call it
    ''' once with dummy arguments after clearing mjenjam, so totals are right after a bulk load.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If Not mjenjam Then

            Try
                m_IznosNabava = CType(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL"), Decimal)
            Catch ex As Exception
                ' With no rows, Compute returns DBNull and the cast throws, so an empty return
                ' gets total 0.
                m_IznosNabava = 0
            End Try

            Try
                m_IznosProdaja = CType(m_Tablica.Compute("SUM(ProdajaIznos)", "ProdajaIznos IS NOT NULL"), Decimal)
            Catch ex As Exception
                m_IznosProdaja = 0
            End Try

            ' Pushes the refreshed value to the bound control without waiting for another change
            ' notification.
            If Not m_BindIznos Is Nothing Then m_BindIznos.ReadValue()

        End If

    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The line table is disposed once; disposedValue makes later calls do nothing.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
    ''' <summary>
    ''' Loads an existing supplier return for editing: header fields, lines ordered by rbr, and
    ''' attachment IDs and names. It switches the save mode to update, and InicijalizirajTablice
    ''' must have run first. Errors are shown in a message and leave whatever was loaded so far.
    ''' </summary>
    Public Function UcitajPonudu(ByVal ID_Fakture As Integer) As Integer

        Uredi = 1

        m_IDPovratnica = ID_Fakture

        Using VezaSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                ' Suppresses the totals recalculation for each added row; it is reset and a single
                ' recalculation is run in Finally.
                mjenjam = True

                VezaSQLite.Open()

                Dim naredba_tekst As String = String.Empty
                Dim Naredba As SQLiteCommand
                Dim Reader As SQLiteDataReader

                naredba_tekst = "SELECT Datum, Broj, Partner FROM PovratDobavljacima WHERE ID = @ID"
                Naredba = New SQLiteCommand(naredba_tekst, VezaSQLite)

                With Naredba
                    .Parameters.AddWithValue("@ID", m_IDPovratnica)

                    Reader = .ExecuteReader(CommandBehavior.SingleRow)

                    ' If no header row exists, date, number and partner keep their current values
                    ' while lines and attachments are still queried.
                    If Reader.Read() Then

                        With Reader
                            m_Datum = .GetDateTime(0)
                            m_Broj = .GetInt32(1)
                            m_Partner = .GetInt32(2)
                        End With

                    End If

                    Reader.Close()

                    .CommandText = "SELECT IDArtikal, Sifra, Naziv, Mjera, NabCijena, ProdCijena, Kolicina, rbr FROM PovratDobavljaciArtikli WHERE IDPovrat = @ID ORDER BY rbr"

                    Reader = .ExecuteReader

                    Dim noviRed As DataRow = Nothing

                    With Reader
                        While .Read
                            noviRed = m_Tablica.NewRow
                            noviRed.Item("IDArtikal") = .Item("IDArtikal")
                            noviRed.Item("Sifra") = .Item("Sifra")
                            noviRed.Item("Naziv") = .Item("Naziv")
                            noviRed.Item("Mjera") = .Item("Mjera")
                            noviRed.Item("NabCijena") = .Item("NabCijena")
                            ' The database column ProdCijena maps to the in-memory Cijena column,
                            ' and SpremiPovrat maps it back the same way.
                            noviRed.Item("Cijena") = .Item("ProdCijena")
                            noviRed.Item("Kolicina") = .Item("Kolicina")
                            noviRed.Item("rbr") = .Item("rbr")

                            m_Tablica.Rows.Add(noviRed)

                        End While

                        .Close()
                    End With

                    ' Only ID and FileName are loaded, so FilePath stays null and these rows count
                    ' as already stored on save.
                    .CommandText = "SELECT ID, [FileName] FROM PovratDobavljacimaPrivitci WHERE IDPovrat = " & Me.m_IDPovratnica.ToString

                    ' CloseConnection closes the connection together with this last reader.
                    Reader = .ExecuteReader(CommandBehavior.CloseConnection)

                    Dim noviFile As DataRow
                    With Reader
                        While .Read
                            noviFile = _TablicaDatoteke.NewRow
                            noviFile(0) = .Item(0)
                            noviFile(1) = .Item(1)
                            _TablicaDatoteke.Rows.Add(noviFile)
                        End While
                        .Close()
                    End With

                End With


            Catch ex As Exception

                MsgBox(ex.Message)

            Finally
                ' Runs even after an error, so the flag never stays set and the totals match
                ' whatever lines were loaded.
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try

        End Using

    End Function

    ''' <summary>
    ''' New return: date is now, and the number is the next free one for this year. m_Datum is set
    ''' before NoviBroj because the year window comes from it.
    ''' </summary>
    Public Sub New()

        m_Datum = Now

        NoviBroj()

        Me.InicijalizirajTablice()


    End Sub

    ''' <summary>
    ''' Opens an existing return. Tables are created before loading because UcitajPonudu adds rows
    ''' to them.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)

        mjenjam = True

        Me.InicijalizirajTablice()

        Me.UcitajPonudu(ID)

    End Sub

    ''' <summary>
    ''' Fills this supplier return from a stored customer return: its date and lines, but not its
    ''' number or partner. Uredi = 0 makes the next save insert a new supplier return under
    ''' m_IDPovratnica, which is replaced by the new rowid on insert.
    ''' </summary>
    Public Function UcitajPonuduKupac(ByVal ID_Fakture As Integer) As Integer

        Uredi = 0

        m_IDPovratnica = ID_Fakture

        Using VezaSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                mjenjam = True

                VezaSQLite.Open()

                Dim naredba_tekst As String = String.Empty
                Dim Naredba As SQLiteCommand
                Dim Reader As SQLiteDataReader

                naredba_tekst = "SELECT Datum FROM PovratKupcima WHERE ID = @ID"
                Naredba = New SQLiteCommand(naredba_tekst, VezaSQLite)

                With Naredba
                    .Parameters.AddWithValue("@ID", ID_Fakture)

                    Reader = .ExecuteReader(CommandBehavior.SingleRow)

                    If Reader.Read() Then

                        With Reader
                            m_Datum = .GetDateTime(0)
                        End With

                    End If

                    Reader.Close()

                    .CommandText = "SELECT IDArtikal, Sifra, Naziv, Mjera, NabCijena, ProdCijena, Kolicina, rbr FROM PovratKupciArtikli WHERE IDPovrat = @ID ORDER BY rbr"

                    Reader = .ExecuteReader(CommandBehavior.CloseConnection)

                    Dim noviRed As DataRow = Nothing

                    With Reader
                        While .Read
                            noviRed = m_Tablica.NewRow
                            noviRed.Item("IDArtikal") = .Item("IDArtikal")
                            noviRed.Item("Sifra") = .Item("Sifra")
                            noviRed.Item("Naziv") = .Item("Naziv")
                            noviRed.Item("Mjera") = .Item("Mjera")
                            noviRed.Item("NabCijena") = .Item("NabCijena")
                            noviRed.Item("Cijena") = .Item("ProdCijena")
                            noviRed.Item("Kolicina") = .Item("Kolicina")
                            noviRed.Item("rbr") = .Item("rbr")
                            m_Tablica.Rows.Add(noviRed)
                        End While
                        .Close()
                    End With
                End With

            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try

        End Using

    End Function
    ''' <summary>
    ''' Source rows for the partner constructor; they are expected to carry IDPartner, rbr and the
    ''' line columns copied below.
    ''' </summary>
    Public _TabllicaArtikliSaPovratniceDobavljaca As DataTable

    ''' <summary>
    ''' New return for one partner, pre-filled with that partner's rows from the given table.
    ''' Tables, date and number are prepared before the rows are copied in.
    ''' </summary>
    Public Sub New(ByVal IDPartner As Integer, ByVal povrat As Boolean, ByVal m_TabllicaArtikliSaPovratniceDobavljaca As DataTable)

        InicijalizirajTablice()
        m_Datum = Now
        NoviBroj()

        Me.m_Partner = IDPartner
        ' Mode 2 makes the save insert a new header, like mode 0.
        Me.Uredi = 2

        Me._TabllicaArtikliSaPovratniceDobavljaca = m_TabllicaArtikliSaPovratniceDobavljaca
        DodajArtikalSaPovratniceKupca()
    End Sub


    ''' <summary>
    ''' Copies the rows of _TabllicaArtikliSaPovratniceDobavljaca that belong to m_Partner into
    ''' m_Tablica, keeping their rbr order. Does nothing when the source is missing or has no
    ''' matching rows.
    ''' </summary>
    Private Function DodajArtikalSaPovratniceKupca() As Byte
        Dim noviRed As DataRow
        Dim resRedChuvar() As DataRow
        If Not Me._TabllicaArtikliSaPovratniceDobavljaca Is Nothing Then
            If Me._TabllicaArtikliSaPovratniceDobavljaca.Rows.Count > 0 Then
                ' Rows come back sorted by their rbr, so the new lines keep that order.
                resRedChuvar = Me._TabllicaArtikliSaPovratniceDobavljaca.Select("IDPartner = " & Me.m_Partner.ToString, "rbr")
                If resRedChuvar.Length > 0 Then
                    For i As Integer = 0 To resRedChuvar.Length - 1
                        noviRed = Me.m_Tablica.NewRow
                        noviRed("IDArtikal") = resRedChuvar(i).Item("IDArtikal")
                        noviRed("Sifra") = resRedChuvar(i).Item("Sifra")
                        noviRed("Naziv") = resRedChuvar(i).Item("Naziv")
                        noviRed("Mjera") = resRedChuvar(i).Item("Mjera")
                        noviRed("Kolicina") = resRedChuvar(i).Item("Kolicina")
                        noviRed("NabCijena") = resRedChuvar(i).Item("NabCijena")
                        noviRed("Cijena") = resRedChuvar(i).Item("Cijena")

                        ' rbr is not copied, so each added row gets the next auto-increment
                        ' ordinal, and each Add also recomputes the totals because mjenjam is
                        ' False here.
                        Me.m_Tablica.Rows.Add(noviRed)
                    Next
                End If
            End If
        End If

    End Function


End Class
