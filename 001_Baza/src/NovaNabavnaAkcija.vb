' Keeps one purchasing action in memory: its article lines, partners, partner replies and reply
' lines in DataTables, plus header texts and money totals that raise PropertyChanged for binding.
' A constructor must run first, because it builds the tables that every other method reads and
' fills. Article lines come from a filtered catalogue query (UcitajRobu), from chosen incoming
' invoices (UcitajRobuIzUlaznih), or from a saved action (UcitajNabavnuAkciju, run by New(ID)).
' The five totals are recomputed by summing amount columns of the article table. SpremiPonudu
' writes the header to Narudzbenica and every article line to PonudaArtikli in one SQLite
' transaction; the Uredi flag, set by loading, decides between insert and update.
Imports System.Data.SQLite
Imports System.ComponentModel

Public Class NovaNabavnaAkcija
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Article lines of the action. Its columns are defined in InicijalizirajTablice, the three
    ''' loaders append to it, SpremiPonudu writes every row of it, and m_TablaArtikli_RowChanged
    ''' sums its amount columns into the totals.
    ''' </summary>
    Private m_Tablica As DataTable
    Private m_TablicaOdgovorArtikli As DataTable
    Private m_TablicaOdgovor As DataTable
    ''' <summary>
    ''' Partners of the action. In UcitajRobu their IDPartner values build the supplier filter. In
    ''' UcitajNabavnuAkciju their ID values pick which replies are loaded.
    ''' </summary>
    Private m_TablicaPartneri As DataTable
    Private m_TablicaNarudzbenice As DataTable
    Private _NazivAkcije As String = String.Empty
    Private _StariNazivAkcije As String = String.Empty
    ''' <summary>
    ''' Record ID of the action. UcitajNabavnuAkciju sets it for editing; for a new record
    ''' SpremiPonudu sets it to MAX(ID)+1 and also stores it as IDPonuda on each saved article line.
    ''' </summary>
    Private m_IDFakture As Integer
    Private m_Iznos As Decimal
    Private m_Rabat As Decimal
    Private m_Ukupno As Decimal
    Private m_Porez As Decimal
    Private m_SveUkupno As Decimal
    ''' <summary>
    ''' While True, m_TablaArtikli_RowChanged skips its recalculation, so a bulk load does not
    ''' recompute totals once per row. New(ID) and UcitajNabavnuAkciju set it, and the load's
    ''' Finally clears it.
    ''' </summary>
    Private mjenjam As Boolean
    ''' <summary>
    ''' 0 means SpremiPonudu inserts a new header, 1 means it updates the existing one and replaces
    ''' its article lines. Only UcitajNabavnuAkciju sets it to 1; a fresh instance starts at 0.
    ''' </summary>
    Private Uredi As Integer
    Private _PonudaTekstPrije As String = String.Empty
    Private _PonudaTekstPoslije As String = String.Empty
    Private _NarudzbenicaTekstPrije As String = String.Empty
    Private _NarudzbenicaTekstPoslije As String = String.Empty
    ''' <summary>
    ''' While True, UcitajRobu adds no sold-in-period condition, so every catalogue item is a
    ''' candidate unless the other filters remove it.
    ''' </summary>
    Private _SvaRoba As Boolean = True
    Private _DatumProdaneOd As Date
    Private _DatumProdaneDo As Date
    Private _ChkKolicinaSkladiste As Boolean
    ''' <summary>
    ''' True selects the fixed-quantity stock filter in UcitajRobu, False selects the
    ''' percentage-of-sales filter.
    ''' </summary>
    Private _rbKolicinaSkladiste As Boolean = True
    Private _KolicinaSkladisteKolicina As Decimal
    Private _KolicinaSkladistePosto As Decimal
    Private _DatumSkladisteOd As Date
    Private _DatumSkladisteDo As Date
    Private _DobavljacJeDobavljac As Boolean
    Private _ChkKolicinaNarudba As Boolean
    ''' <summary>
    ''' True makes UcitajRobu order the fixed _KolicinaNarudzbenica per item; False orders a
    ''' percentage of the quantity sold in the order date range.
    ''' </summary>
    Private _rbKolicinaNarudba As Boolean = True
    Private _KolicinaNarudzbenica As Decimal
    Private _PostoNarudzbenica As Decimal
    Private _DatumNarudzbenicaOd As Date
    Private _DatumNarudzbenicaDo As Date
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private disposedValue As Boolean = False    ' Da otkrije redudantne pozive
    Private bArtikliNaziv As Boolean
    Private strArtikliNaziv As String = String.Empty

    Public Property NazivAkcije As String
        Get
            Return _NazivAkcije
        End Get
        Set(ByVal value As String)
            _NazivAkcije = value
        End Set
    End Property

    Public Property PonudaTekstPrije As String
        Get
            Return _PonudaTekstPrije
        End Get
        Set(ByVal value As String)
            _PonudaTekstPrije = value
            NotifyPropertyChanged("PonudaTekstPrije")
        End Set
    End Property
    Public Property PonudaTekstPoslije As String
        Get
            Return _PonudaTekstPoslije
        End Get
        Set(ByVal value As String)
            _PonudaTekstPoslije = value
            NotifyPropertyChanged("PonudaTekstPoslije")
        End Set
    End Property
    Public Property NarudzbenicaTekstPrije As String
        Get
            Return _NarudzbenicaTekstPrije
        End Get
        Set(ByVal value As String)
            _NarudzbenicaTekstPrije = value
            NotifyPropertyChanged("NarudzbenicaTekstPrije")
        End Set
    End Property
    Public Property NarudzbenicaTekstPoslije As String
        Get
            Return _NarudzbenicaTekstPoslije
        End Get
        Set(ByVal value As String)
            _NarudzbenicaTekstPoslije = value
            NotifyPropertyChanged("NarudzbenicaTekstPoslije")
        End Set
    End Property
    ''' <summary>
    ''' Returns m_IDFakture, which is valid after a load or after a successful save of a new record.
    ''' </summary>
    Public ReadOnly Property IDNarudzbe() As Integer
        Get
            Return m_IDFakture
        End Get
    End Property
    ''' <summary>
    ''' The setter ignores its value, so the table returned is always the instance built in
    ''' InicijalizirajTablice. The same holds for the other three table properties.
    ''' </summary>
    Public Property TablicaArtikli As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal tbl As DataTable)
        End Set
    End Property
    Public Property TablicaOdgovor As DataTable
        Get
            Return m_TablicaOdgovor
        End Get
        Set(ByVal tbl As DataTable)
        End Set
    End Property
    Public Property TablicaOdgovorArtikli As DataTable
        Get
            Return m_TablicaOdgovorArtikli
        End Get
        Set(ByVal tbl As DataTable)
        End Set
    End Property
    Public Property TablicaPartneri() As DataTable
        Get
            Return m_TablicaPartneri
        End Get
        Set(ByVal tbl As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' The five total properties are normally set by m_TablaArtikli_RowChanged. Each setter raises
    ''' PropertyChanged under its own name, so bound controls refresh.
    ''' </summary>
    Public Property Iznos As Decimal
        Get
            Return m_Iznos
        End Get
        Set(ByVal value As Decimal)
            m_Iznos = value
            NotifyPropertyChanged("Iznos")
        End Set
    End Property
    Public Property Rabat As Decimal
        Get
            Return m_Rabat
        End Get
        Set(ByVal value As Decimal)
            m_Rabat = value
            NotifyPropertyChanged("Rabat")
        End Set
    End Property
    Public Property Ukupno As Decimal
        Get
            Return m_Ukupno
        End Get
        Set(ByVal value As Decimal)
            m_Ukupno = value
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property
    Public Property Porez As Decimal
        Get
            Return m_Porez
        End Get
        Set(ByVal value As Decimal)
            m_Porez = value
            NotifyPropertyChanged("Porez")
        End Set
    End Property
    Public Property SveUkupno As Decimal
        Get
            Return m_SveUkupno
        End Get
        Set(ByVal value As Decimal)
            m_SveUkupno = value
            NotifyPropertyChanged("SveUkupno")
        End Set
    End Property
    ''' <summary>
    ''' Builds the four empty tables with fixed column orders. UcitajNabavnuAkciju copies partner
    ''' and reply-line fields into them by position, so changing a column order here also changes
    ''' where loaded values land.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        Dim Stupci As DataColumnCollection

        m_Tablica = New DataTable("Artiklil")
        With m_Tablica
            Stupci = .Columns
            Stupci.Clear()
            Stupci.Add("IDArtikal", GetType(Integer))
            Stupci.Add("Sifra", GetType(String))
            Stupci.Add("Naziv", GetType(String))
            Stupci.Add("DodatniTekst", GetType(String))
            Stupci.Add("Kolicina", GetType(Decimal))
            Stupci.Add("rbr", GetType(Integer))
            Stupci.Add("NabCijena", GetType(Decimal))
            ' The price and tax columns that SpremiPonudu saves and UcitajRobuIzUlaznih fills. They
            ' come after the six that the load copies by position.
            Stupci.Add("Mjera", GetType(Integer))
            Stupci.Add("TBP", GetType(Integer))
            Stupci.Add("PorezStopa", GetType(Decimal))
            Stupci.Add("CijenaNabava", GetType(Decimal))
            Stupci.Add("RabatPosto", GetType(Decimal))
            Stupci.Add("Rabat", GetType(Decimal))
            Stupci.Add("Cijena", GetType(Decimal))
            Stupci.Add("RabatIznos", GetType(Decimal))
            Stupci.Add("NabavaIznos", GetType(Decimal))
            Stupci.Add("Iznos", GetType(Decimal))
            Stupci.Add("PorezIznos", GetType(Decimal))
            Stupci.Add("Ukupno", GetType(Decimal))
            Stupci.Add("artikal", GetType(Integer))
            ' Rows added without an explicit rbr get the next number in steps of 1. The loaders
            ' that copy rbr from the database overwrite that number with the stored one.
            .Columns("rbr").AutoIncrement = True
            .Columns("rbr").AutoIncrementStep = 1
            ' Adding any row whose Naziv is null throws, and the loader's catch block then shows
            ' the message.
            .Columns("Naziv").AllowDBNull = False
        End With

        m_TablicaOdgovor = New DataTable("Odgovor")
        With m_TablicaOdgovor
            Stupci = .Columns
            Stupci.Add("ID", GetType(Integer))
            Stupci.Add("IDPartner", GetType(Integer))
            Stupci.Add("IDNarudzbenicaPartner", GetType(Integer))
            Stupci.Add("Datum", GetType(Date))
            Stupci.Add("Iznos", GetType(Decimal))
            Stupci.Add("Porez", GetType(Decimal))
            Stupci.Add("Komentar", GetType(String))
        End With
        m_TablicaOdgovorArtikli = New DataTable("OdgovorArtikli")
        With m_TablicaOdgovorArtikli
            Stupci = .Columns
            Stupci.Add("IDOdgovor", GetType(Integer))
            Stupci.Add("IDArtikal", GetType(Integer))
            Stupci.Add("Sifra", GetType(String))
            Stupci.Add("Naziv", GetType(String))
            Stupci.Add("KolicinaMoguca", GetType(Decimal))
            Stupci.Add("KupovnaCijena", GetType(Decimal))
            Stupci.Add("RabatPosto", GetType(Decimal))
            Stupci.Add("Rabat", GetType(Decimal))
            Stupci.Add("Cijena", GetType(Decimal))
            Stupci.Add("PorezStopa", GetType(Decimal))
            Stupci.Add("Porez", GetType(Decimal))
            Stupci.Add("rbr", GetType(Integer))
            .Columns("rbr").AutoIncrement = True
            .Columns("rbr").AutoIncrementStep = 1
            Stupci.Add("Komentar", GetType(String))
            ' Computed column: DataTable evaluates Cijena + Porez itself, so this value is never
            ' assigned. For example, Cijena 100 and Porez 25 give 125.
            Stupci.Add("Ukupno", GetType(Decimal), "Cijena + Porez")
        End With
        m_TablicaPartneri = New DataTable("Partneri")
        With m_TablicaPartneri
            Stupci = .Columns
            Stupci.Add("ID", GetType(Integer))
            Stupci.Add("IDPartner", GetType(Integer))
            Stupci.Add("Naziv", GetType(String))
            Stupci.Add("Adresa", GetType(String))
            Stupci.Add("Mjesto", GetType(String))
            Stupci.Add("MB", GetType(String))
            Stupci.Add("eMail", GetType(String))
            Stupci.Add("Posta", GetType(String))
            ' A second partner row with the same ID throws a ConstraintException on Rows.Add.
            .Columns("ID").Unique = True
        End With
    End Function
    ''' <summary>
    ''' Looks up a catalogue article in kGlavna.TablaArtikli by code (JeSifra = 1) or by name (any
    ''' other value), returns its ID and passes back the other identifier and any additional text.
    ''' It returns -1 when nothing matches.
    ''' </summary>
    Public Function TraziID(JeSifra As Integer, opis As String, ByRef VratiString As String, ByRef strDodatniTekst As String, NabCijena As Decimal) As Integer
        Dim strTrazi As String
        Dim mArray() As DataRow

        If JeSifra = 1 Then
            ' Single quotes are doubled for the DataTable filter syntax. For example, a name
            ' O'Neil becomes the filter Naziv = 'O''Neil'.
            strTrazi = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            strTrazi = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If
        mArray = kGlavna.TablaArtikli.Select(strTrazi)  'Tablica nema zadani Primarni ključ
        ' Only a unique exact match is accepted here. Zero matches, and also several matches, both
        ' fall through to the search on the Dodatno column.
        If mArray.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = mArray(0).Item("Naziv").ToString
            Else
                VratiString = mArray(0).Item("Sifra").ToString
            End If
            If IsDBNull(mArray(0).Item("Dodatno")) = False Then strDodatniTekst = mArray(0).Item("Dodatno").ToString
            NabCijena = mArray(0).Item("NabCijena")
            TraziID = mArray(0).Item("ID")
        Else
            ' Fallback search on the additional-text column. Unlike the first search it accepts
            ' several matches and takes the first row returned.
            mArray = kGlavna.TablaArtikli.Select("Dodatno ='" & opis.Replace("'", "''") & "'")
            If mArray.Length > 0 Then
                If JeSifra = 1 Then
                    VratiString = mArray(0).Item("Naziv").ToString
                    opis = mArray(0).Item("Sifra").ToString
                Else
                    VratiString = mArray(0).Item("Sifra").ToString
                    opis = mArray(0).Item("Naziv").ToString
                End If
                If IsDBNull(mArray(0).Item("Dodatno")) = False Then strDodatniTekst = mArray(0).Item("Dodatno").ToString
                NabCijena = mArray(0).Item("NabCijena")
                TraziID = mArray(0).Item("ID")
            Else
                ' -1 signals that no article was found; the ByRef outputs are then left as the
                ' caller passed them.
                TraziID = -1
            End If
        End If

    End Function
    ''' <summary>
    ''' Saves the header and article lines in one transaction and returns True on success. On any
    ''' failure it rolls back, undoes the in-memory edit, shows a message box and returns False.
    ''' </summary>
    Public Function SpremiPonudu(_NumeriranjeRacuna As Byte) As Boolean

        Dim myTransakcija As SQLiteTransaction = Nothing
        Dim rowArtikal As DataRow
        Dim rowPonuda As DataRow
        Dim Redci() As DataRow = Nothing

        Using myConn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Both Popunjavam flags stay True for the whole save and are cleared in Finally on
                ' every path.
                kGlavna.Popunjavam = True
                kNarudzbenice.Popunjavam = True
                ' Accepting pending changes first means that RejectChanges in the catch block
                ' undoes only the edit made by this save.
                kNarudzbenice.Tablica.AcceptChanges()
                myConn.Open()

                myTransakcija = myConn.BeginTransaction
                Dim myCommand As New SQLiteCommand(String.Empty, myConn)

                Dim BrojPonude As String

                If Uredi = 0 Then
                    rowPonuda = kNarudzbenice.Tablica.NewRow
                    'UPIŠI u bazu
                    myCommand.CommandText = "SELECT MAX(ID) FROM Narudzbenica"
                    ' On an empty table MAX(ID) returns DBNull, so the first record gets ID 0.
                    ' Otherwise the new ID is one above the largest, for example 41 gives 42.
                    Dim myID As Object = myCommand.ExecuteScalar
                    If Not myID Is Nothing Then
                        If myID.Equals(DBNull.Value) = False Then m_IDFakture = CInt(myID) + 1 Else m_IDFakture = 0
                    Else
                        m_IDFakture = 0
                    End If
                Else
                    'URIJEDI bazu
                    Redci = kNarudzbenice.Tablica.Select("ID = " & m_IDFakture.ToString)
                    ' Editing needs exactly one cached header row with this ID; zero or several
                    ' rows throw, which leads to rollback and an error message.
                    If Redci.Length = 1 Then    'UREĐIVANJE postojeće
                        rowPonuda = Redci(0)
                        rowPonuda.BeginEdit()
                    Else
                        Throw New Exception("Uređivanje nije uspijelo !!!")
                    End If
                End If

                BrojPonude = String.Empty

                ' The cached row is updated before the database write. A new row joins the table
                ' only after commit, and an edited row is undone by RejectChanges if anything
                ' fails.
                With rowPonuda
                    .Item(0) = m_IDFakture
                    .Item("Broj") = BrojPonude
                    .Item("Iznos") = m_Iznos
                    .Item("Rabat") = m_Rabat
                    .Item("Ukupno") = m_Ukupno
                    .Item("Porez") = m_Porez
                    .Item("Sveukupno") = m_SveUkupno
                    .Item("storno") = 0
                End With

                ' Uredi picks between INSERT and UPDATE. Both statements force storno to 0.
                If Uredi = 0 Then
                    myCommand.CommandText = "INSERT INTO Narudzbenica (ID, Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno, Odgoda, BrojDodatno, Komentar) VALUES (@ID, @Broj, @Datum, @Partner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno, " _
                                            & " 0, @Odgoda, @BrojDodatno, @Komentar)"
                Else
                    myCommand.CommandText = "UPDATE Narudzbenica SET Broj = @Broj, Datum = @Datum, Partner = @Partner, Iznos = @Iznos, Rabat = @Rabat, Ukupno = @Ukupno, Porez = @Porez, Sveukupno = @Sveukupno, storno = 0, Odgoda = @Odgoda" _
                                            & ", BrojDodatno=@BrojDodatno, Komentar = @Komentar WHERE ID = @ID"
                End If

                ' Every command run through myCommand from here on, including the per-line
                ' inserts, is part of this transaction, so the header and lines commit or roll
                ' back together.
                myCommand.Transaction = myTransakcija

                With myCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", m_IDFakture)
                    .AddWithValue("@Iznos", m_Iznos)
                    .AddWithValue("@Rabat", m_Rabat)
                    .AddWithValue("@Ukupno", m_Ukupno)
                    .AddWithValue("@Porez", m_Porez)
                    .AddWithValue("@Sveukupno", m_SveUkupno)
                End With

                ' Anything other than exactly one affected header row counts as a failure and is
                ' thrown into the rollback path.
                If myCommand.ExecuteNonQuery = 1 Then
                    ' When editing, all existing lines stored under this ID are deleted and every
                    ' current line is inserted again, so the saved lines always mirror m_Tablica.
                    If Uredi = 1 Then
                        'ako je uredjivanje biljki obrisi record da ga nebi dupla spremio
                        myCommand.CommandText = "DELETE FROM PonudaArtikli WHERE IDPonuda = " & m_IDFakture.ToString
                        myCommand.ExecuteNonQuery()
                    End If

                    ' The parameter set is created once and only its values change for each row,
                    ' so one insert statement serves every line.
                    With myCommand.Parameters
                        .Clear()
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@IDPonuda", DbType.Int32)
                        .Add("@Sifra", DbType.String)
                        .Add("@Naziv", DbType.String)
                        .Add("@Mjera", DbType.Int32)
                        .Add("@TBP", DbType.Int32)
                        .Add("@PorezStopa", DbType.Decimal)
                        .Add("@CijenaNabava", DbType.Decimal)
                        .Add("@NabCijena", DbType.Decimal)
                        .Add("@Cijena", DbType.Decimal)
                        .Add("@Rabat", DbType.Decimal)
                        .Add("@RabatPosto", DbType.Decimal)
                        .Add("@PorezIznos", DbType.Decimal)
                        .Add("@Kolicina", DbType.Decimal)
                        .Add("@Ukupno", DbType.Decimal)
                        .Add("@rbr", DbType.Int32)
                        .Add("@artikal", DbType.Int32)
                        .Add("@DodatniTekst", DbType.String)
                    End With

                    Dim INSERTartikal As String = "INSERT INTO PonudaArtikli (IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst) VALUES (@IDArtikal, @IDPonuda, @Sifra, @Naziv, @Mjera, @TBP, @PorezStopa, @CijenaNabava, @NabCijena, @Cijena, @Rabat, @RabatPosto, @PorezIznos, @Kolicina, @Ukupno, @rbr, @artikal, @DodatniTekst)"

                    myCommand.CommandText = INSERTartikal

                    ' Each row of m_Tablica becomes one PonudaArtikli record under the current ID;
                    ' an empty table saves a header with no lines.
                    For n = 0 To m_Tablica.Rows.Count - 1
                        rowArtikal = m_Tablica.Rows(n)
                        With myCommand.Parameters
                            .Item("@IDArtikal").Value = rowArtikal.Item("IDArtikal")
                            .Item("@IDPonuda").Value = m_IDFakture
                            .Item("@Sifra").Value = rowArtikal.Item("Sifra")
                            .Item("@Naziv").Value = rowArtikal.Item("Naziv")
                            .Item("@Mjera").Value = rowArtikal.Item("Mjera")
                            .Item("@TBP").Value = rowArtikal.Item("TBP")
                            .Item("@PorezStopa").Value = rowArtikal.Item("PorezStopa")
                            .Item("@CijenaNabava").Value = rowArtikal.Item("CijenaNabava")
                            .Item("@NabCijena").Value = rowArtikal.Item("NabCijena")
                            .Item("@Cijena").Value = rowArtikal.Item("Cijena")
                            .Item("@Rabat").Value = rowArtikal.Item("Rabat")
                            .Item("@RabatPosto").Value = rowArtikal.Item("RabatPosto")
                            .Item("@PorezIznos").Value = rowArtikal.Item("PorezIznos")
                            .Item("@Kolicina").Value = rowArtikal.Item("Kolicina")
                            .Item("@Ukupno").Value = rowArtikal.Item("Ukupno")
                            .Item("@rbr").Value = rowArtikal.Item("rbr")
                            .Item("@artikal").Value = rowArtikal.Item("artikal")
                            .Item("@DodatniTekst").Value = rowArtikal.Item("DodatniTekst")
                        End With
                        myCommand.ExecuteNonQuery()
                    Next

                    ' The in-memory table is brought in line only after a successful commit, so
                    ' the cache never shows a row the database rejected.
                    myTransakcija.Commit()
                    If Uredi = 0 Then kNarudzbenice.Tablica.Rows.Add(rowPonuda) Else rowPonuda.EndEdit()
                    kNarudzbenice.Tablica.AcceptChanges()
                    kNarudzbenice.Popunjavam = False
                    Return True
                Else
                    Throw New Exception("Unos nije uspio !!!")
                End If

            Catch ex As Exception
                ' Rollback runs only when a transaction was opened. The edit undo applies only in
                ' update mode because a new row was never added to the table.
                If myTransakcija IsNot Nothing Then myTransakcija.Rollback()
                If Uredi = 1 Then kNarudzbenice.Tablica.RejectChanges()
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Spremanje ponude - Greška")
            Finally
                ' Runs on success and failure alike, so the shared Popunjavam flags never stay set
                ' after a save.
                myConn.Close()
                kGlavna.Popunjavam = False
                kNarudzbenice.Popunjavam = False
            End Try

        End Using
    End Function

    ''' <summary>
    ''' The properties from here to DatumNarudzbenicaDo are plain filter settings that UcitajRobu
    ''' reads when it builds its query.
    ''' </summary>
    Public Property SvaRoba As Boolean
        Get
            Return _SvaRoba
        End Get
        Set(value As Boolean)
            _SvaRoba = value
        End Set
    End Property

    Public Property DatumProdaneOd As Date
        Get
            Return _DatumProdaneOd
        End Get
        Set(value As Date)
            _DatumProdaneOd = value
        End Set
    End Property

    Public Property DatumProdaneDo As Date
        Get
            Return _DatumProdaneDo
        End Get
        Set(value As Date)
            _DatumProdaneDo = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on the stock-quantity filter in UcitajRobu; rbKolicinaSkladiste then picks its mode.
    ''' </summary>
    Public Property ChkKolicinaSkladiste As Boolean
        Get
            Return _ChkKolicinaSkladiste
        End Get
        Set(value As Boolean)
            _ChkKolicinaSkladiste = value
        End Set
    End Property
    Public Property rbKolicinaSkladiste As Boolean
        Get
            Return _rbKolicinaSkladiste
        End Get
        Set(value As Boolean)
            _rbKolicinaSkladiste = value
        End Set
    End Property
    Public Property KolicinaSkladisteKolicina As Decimal
        Get
            Return _KolicinaSkladisteKolicina
        End Get
        Set(value As Decimal)
            _KolicinaSkladisteKolicina = value
        End Set
    End Property
    Public Property KolicinaSkladistePosto As Decimal
        Get
            Return _KolicinaSkladistePosto
        End Get
        Set(value As Decimal)
            _KolicinaSkladistePosto = value
        End Set
    End Property

    Public Property DatumSkladisteOd As Date
        Get
            Return _DatumSkladisteOd
        End Get
        Set(value As Date)
            _DatumSkladisteOd = value
        End Set
    End Property

    Public Property DatumSkladisteDo As Date
        Get
            Return _DatumSkladisteDo
        End Get
        Set(value As Date)
            _DatumSkladisteDo = value
        End Set
    End Property
    ''' <summary>
    ''' Turns on the supplier filter, which only takes effect when m_TablicaPartneri has rows.
    ''' </summary>
    Public Property DobavljacJeDobavljac As Boolean
        Get
            Return _DobavljacJeDobavljac
        End Get
        Set(value As Boolean)
            _DobavljacJeDobavljac = value
        End Set
    End Property

    ''' <summary>
    ''' Turns on order-quantity calculation in UcitajRobu. While False, newly added items get
    ''' quantity 0 and existing lines are left unchanged.
    ''' </summary>
    Public Property ChkKolicinaNarudzba As Boolean
        Get
            Return _ChkKolicinaNarudba
        End Get
        Set(value As Boolean)
            _ChkKolicinaNarudba = value
        End Set
    End Property
    Public Property rbKolicinaNarudzba As Boolean
        Get
            Return _rbKolicinaNarudba
        End Get
        Set(value As Boolean)
            _rbKolicinaNarudba = value
        End Set
    End Property
    Public Property KolicinaNarudzbenica As Decimal
        Get
            Return _KolicinaNarudzbenica
        End Get
        Set(value As Decimal)
            _KolicinaNarudzbenica = value
        End Set
    End Property
    Public Property PostoNarudzbenica As Decimal
        Get
            Return _PostoNarudzbenica
        End Get
        Set(value As Decimal)
            _PostoNarudzbenica = value
        End Set
    End Property

    Public Property DatumNarudzbenicaOd As Date
        Get
            Return _DatumNarudzbenicaOd
        End Get
        Set(value As Date)
            _DatumNarudzbenicaOd = value
        End Set
    End Property

    Public Property DatumNarudzbenicaDo As Date
        Get
            Return _DatumNarudzbenicaDo
        End Get
        Set(value As Date)
            _DatumNarudzbenicaDo = value
        End Set
    End Property
    ''' <summary>
    ''' Builds and runs one SELECT on Artikli from the current filter settings and merges the
    ''' results into m_Tablica. It returns True on success; an error shows a message box and returns
    ''' False.
    ''' </summary>
    Public Function UcitajRobu() As Boolean
        Dim bJeLiWhere As Boolean

        Using myConn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                myConn.Open()
                Dim myCommand As New SQLiteCommand(String.Empty, myConn)

                Dim StrSQL As String = "SELECT ID, Sifra, Naziv, NabCijena"

                ' ProdanaKolicina is selected only in percentage ordering mode, and the read loop
                ' reads it only in that mode too. It adds sold quantities from FakturaArtikli and
                ' FakturaArtikliMalo, counts only non-storno rows with artikal = 1, and uses CASE
                ' to turn an empty sum into 0.
                If ChkKolicinaNarudzba = True And rbKolicinaNarudzba = False Then
                    StrSQL = StrSQL & ", ((SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " _
                                    & "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal=1) IS NULL THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " _
                                    & "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal=1) END) + " _
                                    & "(SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " _
                                    & "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal =1 ) IS NULL THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " _
                                    & "WHERE Datum > @DatumKolicinaNarudzbaProdajaOd AND Datum < @DatumKolicinaNarudzbaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID AND artikal =1 ) END)) AS ProdanaKolicina "
                    ' Dates are widened to whole days: 00:00:00 on the first day and 23:59:59 on
                    ' the last. Because the SQL comparisons are strict, those two exact instants
                    ' are not included.
                    myCommand.Parameters.AddWithValue("@DatumKolicinaNarudzbaProdajaOd", New Date(_DatumNarudzbenicaOd.Year, _DatumNarudzbenicaOd.Month, _DatumNarudzbenicaOd.Day, 0, 0, 0))
                    myCommand.Parameters.AddWithValue("@DatumKolicinaNarudzbaProdajaDo", New Date(_DatumNarudzbenicaDo.Year, _DatumNarudzbenicaDo.Month, _DatumNarudzbenicaDo.Day, 23, 59, 59))
                End If

                StrSQL = StrSQL & " FROM Artikli "

                ' Limits the items to those on at least one non-storno invoice line of either
                ' invoice table within the sold-items date range.
                If _SvaRoba = False Then

                    StrSQL = StrSQL & "WHERE ((ID IN (SELECT IDArtikal FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " _
                                    & "WHERE Datum > @DatumRobaProdajaOd AND Datum < @DatumRobaProdajaDo AND storno = 0)) " _
                                    & "OR (ID IN (SELECT IDArtikal FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " _
                                    & "WHERE Datum > @DatumRobaProdajaOd AND Datum < @DatumRobaProdajaDo AND storno = 0)))"
                    myCommand.Parameters.AddWithValue("@DatumRobaProdajaOd", New Date(_DatumProdaneOd.Year, _DatumProdaneOd.Month, _DatumProdaneOd.Day, 0, 0, 0))
                    myCommand.Parameters.AddWithValue("@DatumRobaProdajaDo", New Date(_DatumProdaneDo.Year, _DatumProdaneDo.Month, _DatumProdaneDo.Day, 23, 59, 59))
                    ' bJeLiWhere records that WHERE has already been written, so each later filter
                    ' joins with AND instead of starting a second WHERE.
                    bJeLiWhere = True
                End If
                ' Stock filter on Artikli.Kolicina, chained onto any earlier condition.
                If ChkKolicinaSkladiste = True Then
                    If bJeLiWhere Then
                        StrSQL = StrSQL & " AND "
                    Else
                        StrSQL = StrSQL & " WHERE "
                        bJeLiWhere = True
                    End If
                    If rbKolicinaSkladiste = True Then
                        StrSQL = StrSQL & "Kolicina <= @KolicinaSkladiste"
                        myCommand.Parameters.AddWithValue("@KolicinaSkladiste", _KolicinaSkladisteKolicina)
                    Else
                        ' Percentage mode keeps items whose stock is at most the given percent of
                        ' their sales in the stock date range. For example, 250 sold at 20 percent
                        ' gives 250/100*20 = 50, so stock 40 passes and stock 60 does not.
                        StrSQL = StrSQL & "Kolicina <= ((((SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " _
                                        & "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) IS NULL THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " _
                                        & "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) END) + " _
                                        & "(SELECT CASE WHEN (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " _
                                        & "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) IS NULL THEN 0 ELSE (SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " _
                                        & "WHERE Datum > @DatumKolicinaRobaProdajaOd AND Datum < @DatumKolicinaRobaProdajaDo AND storno = 0 AND IDArtikal = Artikli.ID) END))/100) * @PostotakRobaSkladiste)"
                        myCommand.Parameters.AddWithValue("@DatumKolicinaRobaProdajaOd", New Date(_DatumSkladisteOd.Year, _DatumSkladisteOd.Month, _DatumSkladisteOd.Day, 0, 0, 0))
                        myCommand.Parameters.AddWithValue("@DatumKolicinaRobaProdajaDo", New Date(_DatumSkladisteDo.Year, _DatumSkladisteDo.Month, _DatumSkladisteDo.Day, 23, 59, 59))
                        myCommand.Parameters.AddWithValue("@PostotakRobaSkladiste", _KolicinaSkladistePosto)
                    End If
                End If
                ' The supplier filter applies only when partners are loaded. With no partners
                ' every item passes this step. Each partner adds one OR branch that is true when
                ' the item appears on at least one incoming invoice from that partner's IDPartner.
                If DobavljacJeDobavljac = True And m_TablicaPartneri.Rows.Count > 0 Then
                    If bJeLiWhere Then
                        StrSQL = StrSQL & " AND ("
                    Else
                        StrSQL = StrSQL & " WHERE ("
                        bJeLiWhere = True
                    End If
                    For Partneri = 0 To m_TablicaPartneri.Rows.Count - 1
                        If Partneri > 0 Then StrSQL = StrSQL & " OR "
                        StrSQL = StrSQL & "(SELECT COUNT(IDArtikal) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON UFaktureArtikli.IDUfaktura = UFakture.ID " _
                                        & "WHERE IDArtikal = Artikli.ID AND Partner = " & m_TablicaPartneri.Rows(Partneri).Item("IDPartner").ToString _
                                        & ") > 0"
                    Next

                    StrSQL = StrSQL & " ) "
                End If
                'ORDER
                StrSQL = StrSQL & " ORDER BY Naziv"

                ' Every filter value is bound as a parameter. Only the partner IDs, which come
                ' from the partner table, are written directly into the text.
                myCommand.CommandText = StrSQL

                Dim myReader As SQLiteDataReader
                ' CloseConnection closes the connection as soon as the reader is closed.
                myReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

                Dim redak As DataRow = Nothing
                While myReader.Read
                    Dim Redci() As DataRow
                    ' An item already in the list is not duplicated: the calculated order quantity
                    ' is added to its existing Kolicina.
                    Redci = m_Tablica.Select("IDArtikal = " & myReader.Item("ID").ToString)
                    If Redci.Length = 1 Then
                        'VEC je ispunjen PROGRAM ime dodavno za 1
                        If ChkKolicinaNarudzba = True Then
                            If rbKolicinaNarudzba = True Then
                                Redci(0).Item("Kolicina") = CDec(Redci(0).Item("Kolicina")) + _KolicinaNarudzbenica
                            Else
                                ' Percentage ordering rounds up to a whole unit. For example, 37
                                ' sold at 15 percent is 5.55, which becomes 6.
                                Redci(0).Item("Kolicina") = CDec(Redci(0).Item("Kolicina")) + Math.Ceiling((CDec(myReader.Item("ProdanaKolicina")) / 100) * _PostoNarudzbenica)
                            End If
                        End If

                    Else
                        redak = m_Tablica.NewRow
                        redak.Item("IDArtikal") = myReader.Item("ID")
                        redak.Item("Sifra") = myReader.Item("Sifra")
                        redak.Item("Naziv") = myReader.Item("Naziv")
                        redak.Item("NabCijena") = myReader.Item("NabCijena")
                        If ChkKolicinaNarudzba = True Then
                            If rbKolicinaNarudzba = True Then
                                redak.Item("Kolicina") = _KolicinaNarudzbenica
                            Else
                                redak.Item("Kolicina") = Math.Ceiling((CDec(myReader.Item("ProdanaKolicina")) / 100) * _PostoNarudzbenica)
                            End If
                        Else
                            ' With quantity ordering turned off, a new item is added with quantity
                            ' 0 for the user to fill in.
                            redak.Item("Kolicina") = 0
                        End If
                        m_Tablica.Rows.Add(redak)
                    End If

                End While
                myReader.Close()
                myReader = Nothing
                ' Reaching this line means the query and the merge finished. The catch path
                ' returns the Boolean default, False.
                Return True

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                myConn.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Checks whether NabavneAkcije already has an action with the current name. Any error counts
    ''' as the name existing, so a caller that blocks duplicates also blocks saving when the check
    ''' fails.
    ''' </summary>
    Public Function NazivPostoji() As Boolean
        Dim bJestNaziv As Boolean = True
        Using myconn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                myconn.Open()
                Dim myCommand As New SQLiteCommand("SELECT COUNT(ID) FROM NabavneAkcije WHERE Naziv = @Naziv", myconn)
                myCommand.Parameters.AddWithValue("@Naziv", _NazivAkcije)
                Dim myID As Object = myCommand.ExecuteScalar
                If myID IsNot Nothing Then
                    ' A null or zero count means the name is free; any count above 0 means it is
                    ' taken.
                    If myID.Equals(DBNull.Value) = False AndAlso CInt(myID) > 0 Then bJestNaziv = True Else bJestNaziv = False
                Else
                    bJestNaziv = False
                End If
            Catch ex As Exception
                bJestNaziv = True
            Finally
                myconn.Close()
            End Try
        End Using

        Return bJestNaziv
    End Function
    ''' <summary>
    ''' Recomputes the five totals from the article table unless mjenjam is set. Iznos comes from
    ''' NabavaIznos, Rabat from RabatIznos, Ukupno from Iznos, Porez from PorezIznos and SveUkupno
    ''' from Ukupno. The arguments are not read.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If Not mjenjam Then

            Try
                ' With no rows, or all values null, Compute returns DBNull and CDec throws, so the
                ' catch sets the total to 0. The same applies to the four sums below.
                Iznos = CDec(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL"))
            Catch ex As Exception
                Iznos = 0
            End Try
            Try
                Rabat = CDec(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL"))
            Catch ex As Exception
                Rabat = 0
            End Try
            Try
                Ukupno = CDec(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL"))
            Catch ex As Exception
                Ukupno = 0
            End Try
            Try
                Porez = CDec(m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL"))
            Catch ex As Exception
                Porez = 0
            End Try
            Try
                SveUkupno = CDec(m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL"))
            Catch ex As Exception
                SveUkupno = 0
            End Try
        End If
    End Sub
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The tables are disposed only on the first call; disposedValue makes later calls do
        ' nothing. The narudzbenice table is checked for Nothing because no code in this class
        ' assigns it.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
            m_TablicaPartneri.Dispose()
            m_TablicaOdgovor.Dispose()
            m_TablicaOdgovorArtikli.Dispose()
            If m_TablicaNarudzbenice IsNot Nothing Then m_TablicaNarudzbenice.Dispose()
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne promijeni ovaj kod. Stavi kod za čišćenje u Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Loads a saved action by ID into this instance and switches it to update mode for
    ''' SpremiPonudu. Rows are appended to whatever the tables already hold, and an error is
    ''' reported in a message box.
    ''' </summary>
    Public Function UcitajNabavnuAkciju(ID_Fakture As Integer) As Integer
        ' Set before any query, so a later save updates this ID even if part of the load fails.
        Uredi = 1
        m_IDFakture = ID_Fakture
        Using myconn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                myconn.Open()
                Dim myBiljka As String = String.Empty
                ' The header fields are written directly to the backing fields, so no
                ' PropertyChanged events are raised for them. Null text columns leave the current
                ' values in place.
                Dim myCommand As New SQLiteCommand("SELECT Naziv, PonudaTekstPrije, PonudaTekstPoslije, TekstPrije, TekstPoslije FROM NabavneAkcije WHERE ID = @ID", myconn)
                myCommand.Parameters.AddWithValue("@ID", m_IDFakture)
                Dim myReader As SQLiteDataReader
                myReader = myCommand.ExecuteReader(CommandBehavior.SingleRow)

                Dim redak As DataRow
                If myReader.Read Then
                    With myReader
                        _NazivAkcije = .Item("Naziv").ToString
                        If myReader.IsDBNull(1) = False Then _PonudaTekstPrije = .Item("PonudaTekstPrije").ToString
                        If myReader.IsDBNull(2) = False Then _PonudaTekstPoslije = .Item("PonudaTekstPoslije").ToString
                        If myReader.IsDBNull(3) = False Then _NarudzbenicaTekstPrije = .Item("TekstPrije").ToString
                        If myReader.IsDBNull(4) = False Then _NarudzbenicaTekstPoslije = .Item("TekstPoslije").ToString
                    End With
                End If
                myReader.Close()

                'ARTIKLI-------------------------------------------------------------------------------------
                myCommand.CommandText = "SELECT IDArtikal, Sifra, Naziv, DodatniTekst, Kolicina, rbr " _
                                        & "FROM PonudaArtikli " _
                                        & "WHERE IDNabavneAkcije = @ID ORDER BY rbr"
                ' The six selected fields are copied by position into the first six columns of
                ' m_Tablica, whose order IDArtikal, Sifra, Naziv, DodatniTekst, Kolicina, rbr
                ' matches them.
                myReader = myCommand.ExecuteReader()
                redak = Nothing
                With myReader
                    Do While myReader.Read
                        redak = m_Tablica.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            redak.Item(i) = myReader.Item(i)
                        Next

                        m_Tablica.Rows.Add(redak)
                    Loop
                End With
                myReader.Close()
                myReader = Nothing

                'PARTNERI-------------------------------------------------------------------------------------
                myCommand.CommandText = "SELECT NabavneAkcijePartner.ID, IDPartner, Naziv, Adresa, Mjesto, MB, mail, Posta " _
                                        & "FROM NabavneAkcijePartner INNER JOIN Partneri ON IDPartner = Partneri.ID " _
                                        & "WHERE IDNabavneAkcije = @ID ORDER BY rbr"
                ' The eight selected fields map by position onto the eight partner columns, so the
                ' database column mail lands in eMail.
                myReader = myCommand.ExecuteReader()
                With myReader
                    Do While myReader.Read
                        redak = m_TablicaPartneri.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            redak.Item(i) = myReader.Item(i)
                        Next
                        m_TablicaPartneri.Rows.Add(redak)
                    Loop
                End With
                myReader.Close()
                myReader = Nothing
                'ODGOVOR-------------------------------------------------------------------------------------
                For Partner = 0 To m_TablicaPartneri.Rows.Count - 1
                    ' Replies are fetched per loaded partner, matched through the partner row's ID
                    ' in NabavneAkcijePartner rather than through its IDPartner.
                    myCommand.CommandText = "SELECT ID, IDNarudzbenicaPartner, Datum, Iznos, Porez, Komentar " _
                                            & "FROM NarudzbenicaOdgovor WHERE IDNarudzbenicaPartner =" & m_TablicaPartneri.Rows(Partner).Item("ID").ToString
                    myReader = myCommand.ExecuteReader()
                    With myReader
                        Do While myReader.Read
                            redak = m_TablicaOdgovor.NewRow
                            For i As Integer = 0 To .FieldCount - 1
                                ' Copied by name: the SELECT has no IDPartner, so by position
                                ' every field after ID would land one column early.
                                redak.Item(.GetName(i)) = myReader.Item(i)
                            Next
                            m_TablicaOdgovor.Rows.Add(redak)
                        Loop
                    End With
                    myReader.Close()
                    myReader = Nothing
                Next
                'ODGOVOR ARTIKLI-------------------------------------------------------------------------------------
                For Ponude = 0 To m_TablicaOdgovor.Rows.Count - 1
                    ' The thirteen fields map by position onto the first thirteen reply-line
                    ' columns; Ukupno is the computed column and receives no value.
                    myCommand.CommandText = "SELECT IDNarudzbenicaOdgovor, IDArtikal, Sifra, Naziv, KolicinaMoguca, KupovnaCijena, RabatPosto, Rabat, Cijena, PorezStopa, Porez, rbr, Komentar " _
                                            & "FROM NarudzbenicaOdgovorArtikli WHERE IDNarudzbenicaOdgovor = " & m_TablicaOdgovor.Rows(Ponude).Item("ID").ToString
                    myReader = myCommand.ExecuteReader()
                    With myReader
                        Do While myReader.Read
                            redak = m_TablicaOdgovorArtikli.NewRow
                            For i As Integer = 0 To .FieldCount - 1
                                redak.Item(i) = myReader.Item(i)
                            Next
                            m_TablicaOdgovorArtikli.Rows.Add(redak)
                        Loop
                    End With
                    myReader.Close()
                    myReader = Nothing
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Runs even after a failed load. It clears the guard and calls the recalculation
                ' directly with a placeholder event so the totals match whatever rows were loaded.
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using ' myConn
    End Function

    ''' <summary>
    ''' Appends the article lines (artikal = 1) of the chosen incoming invoices to m_Tablica,
    ''' ordered by invoice and line number, and computes each line's amounts. Errors are shown in a
    ''' message box.
    ''' </summary>
    Public Function UcitajRobuIzUlaznih(mIndexi As Integer()) As Byte
        Dim bJeBio As Boolean
        ' A Nothing array skips the whole load.
        If mIndexi Is Nothing = False Then
            Using myconn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim SQLstring As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno FROM UFaktureArtikli WHERE artikal = 1 AND (IDUFaktura = "
                    ' The first ID completes "IDUFaktura = " and each later one adds an OR. For
                    ' example, {5, 9} gives "(IDUFaktura = 5 OR IDUFaktura =9)".
                    For i As Integer = 0 To mIndexi.Length - 1
                        If bJeBio = False Then
                            SQLstring = SQLstring & mIndexi(i).ToString
                            bJeBio = True
                        Else
                            SQLstring = SQLstring & " OR IDUFaktura =" & mIndexi(i).ToString
                        End If
                    Next
                    SQLstring = SQLstring & ") ORDER BY IDUFaktura, rbr"
                    myconn.Open()
                    Dim myDataReader As SQLiteDataReader
                    ' The invoice IDs are joined into the SQL as integers; the connection closes
                    ' together with the reader.
                    myDataReader = New SQLiteCommand(SQLstring, myconn).ExecuteReader(CommandBehavior.CloseConnection)
                    Dim myRow As DataRow = Nothing
                    While myDataReader.Read
                        myRow = m_Tablica.NewRow
                        ' Fields are read by ordinal, so the SELECT column order must stay in step
                        ' with these indexes.
                        myRow.Item("IDArtikal") = myDataReader.Item(0)
                        myRow.Item("Sifra") = myDataReader.Item(1)
                        myRow.Item("Naziv") = myDataReader.Item(2)
                        ' The additional text is copied only when the offer template's
                        ' PonudaArtikliDodatno option is on; otherwise DodatniTekst stays null.
                        If bPredlozakPonuda.PonudaArtikliDodatno = True Then myRow.Item("DodatniTekst") = myDataReader.Item("Dodatno")
                        myRow.Item("Mjera") = myDataReader.Item(3)
                        myRow.Item("TBP") = myDataReader.Item(4)
                        myRow.Item("PorezStopa") = myDataReader.Item(5)
                        myRow.Item("Kolicina") = myDataReader.Item(6)
                        myRow.Item("CijenaNabava") = myDataReader.Item(7)
                        myRow.Item("NabCijena") = myDataReader.Item(8)
                        myRow.Item("RabatPosto") = 0
                        myRow.Item("Rabat") = 0
                        myRow.Item("Cijena") = myRow.Item("NabCijena")
                        ' Tax is price times quantity times rate percent and is not rounded. For
                        ' example, Cijena 10, Kolicina 3 and rate 25 give 30/100*25 = 7.5.
                        myRow.Item("PorezIznos") = (CDec(myRow.Item("Cijena")) * CDec(myRow.Item("Kolicina")) / 100) * CDec(myRow.Item("PorezStopa"))
                        ' The remaining amounts are rounded to 2 decimals. With Rabat set to 0
                        ' just above, RabatIznos is always 0 for lines loaded here.
                        myRow.Item("RabatIznos") = Math.Round((CDec(myRow.Item("Rabat")) * CDec(myRow.Item("Kolicina"))), 2)
                        myRow.Item("NabavaIznos") = Math.Round((CDec(myRow.Item("NabCijena")) * CDec(myRow.Item("Kolicina"))), 2)
                        myRow.Item("Iznos") = Math.Round((CDec(myRow.Item("Cijena")) * CDec(myRow.Item("Kolicina"))), 2)
                        myRow.Item("artikal") = myDataReader.Item(12)
                        m_Tablica.Rows.Add(myRow)

                    End While
                    myDataReader.Close()
                    myDataReader = Nothing
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    myconn.Close()

                End Try
            End Using
        End If

    End Function

    Public Property StringArtikliNaziv As String
        Get
            Return strArtikliNaziv
        End Get
        Set(value As String)
            strArtikliNaziv = value
        End Set
    End Property

    Public Property ArtikliNaziv As Boolean
        Get
            Return bArtikliNaziv
        End Get
        Set(value As Boolean)
            bArtikliNaziv = value
        End Set
    End Property

    ''' <summary>
    ''' Creates an empty action: empty tables, insert mode, and totals at their defaults.
    ''' </summary>
    Public Sub New()
        InicijalizirajTablice()
    End Sub

    ''' <summary>
    ''' mjenjam is set before the tables exist so nothing recomputes totals during the load.
    ''' UcitajNabavnuAkciju clears the flag when it finishes.
    ''' </summary>
    Public Sub New(ID As Integer)
        mjenjam = True
        InicijalizirajTablice()
        UcitajNabavnuAkciju(ID)
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged with the given name. Bindings only refresh when that string matches
    ''' the property name exactly.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
