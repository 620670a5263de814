' Converts a company's SQLite database from kuna to euro prices. It decides which databases still
' need converting and reads the currency and bank-account IDs. It then loads every article,
' service and norm not yet converted, divides their prices by 7.5345, writes the euro prices back
' and records both prices in the matching Euro table. A caller uses TrebaPrebacivanjeNaEuro to
' decide, PopuniTablice to fill the three in-memory tables, ProgresMax to size a progress display,
' and then PrebaciNaEuro, which reads the IDs again through PopuniPodatke and walks the tables.
' Currency and account IDs are shared fields that hold -1 for "not found".
Option Compare Text

Public Class EuroPrebacivanje

    ''' <summary>
    ''' Firms to check, read as DictionaryEntry pairs. Only the key is used: "0" selects the
    ''' database in the root directory, and any other key names a subdirectory.
    ''' </summary>
    Private _listaFirme As SortedList
    Private bEuroConversion As EuroConversion
    Private _tablaSkladiste As DataTable
    Private _tablaUsluge As DataTable
    Private _tablaNormativi As DataTable
    ''' <summary>
    ''' Currency IDs from Valute. A value of -1 means no matching row was found, and the comparisons
    ''' in TrebaPrebacivanjeNaEuro and PrebaciNaEuro rely on that sentinel.
    ''' </summary>
    Private _IDOsnovnaValuta As Integer
    Private _IDValutaEuro As Integer
    Private _IDValutaKuna As Integer
    ''' <summary>
    ''' Bank-account (Zirac) IDs for the euro account, for the account of the latest bank statement
    ''' and for the kuna account. A value of -1 means none was found.
    ''' </summary>
    Private _IDZiracEuro As Integer
    Private _IDZiracStari As Integer
    Private _IDZiracKuna As Integer
    ''' <summary>
    ''' Closing balance of the latest bank statement. PrebaciNaEuro divides it by 7.5345 in place
    ''' and then uses it as the euro account's opening balance.
    ''' </summary>
    Private _ZiracStariZavrsnoStanje As Decimal
    Private _ImaZiracEuro As Boolean

    ''' <summary>
    ''' Builds the empty tables immediately, so ProgresMax and PopuniTablice can run without
    ''' checking the tables for Nothing.
    ''' </summary>
    Sub New(listaFirme As SortedList)
        ' Every ID starts at the -1 sentinel. The only later reset is of the three currency IDs,
        ' in TrebaPrebacivanjeNaEuro.
        IDOsnovnaValuta = -1
        IDValutaEuro = -1
        IDValutaKuna = -1
        IDZiracEuro = -1
        IDZiracStari = -1
        IDZiracKuna = -1
        _listaFirme = listaFirme
        InicijalizirajTablice()
    End Sub

    Public Property ListaFirme() As SortedList
        Get
            Return _listaFirme
        End Get
        Set(ByVal value As SortedList)
            _listaFirme = value
        End Set
    End Property

    Public Property EuroConversion() As EuroConversion
        Get
            Return bEuroConversion
        End Get
        Set(ByVal value As EuroConversion)
            bEuroConversion = value
        End Set
    End Property

    ''' <summary>
    ''' PrebaciNaEuro writes whatever these tables hold, reading by column name. A replacement table
    ''' therefore needs the Id, CijenaKN, MaloprodajnaCijenaKN, CijenaEUR and MaloprodajnaCijenaEUR
    ''' columns.
    ''' </summary>
    Public Property TablaSkladiste() As DataTable
        Get
            Return _tablaSkladiste
        End Get
        Set(ByVal value As DataTable)
            _tablaSkladiste = value
        End Set
    End Property

    Public Property TablaUsluge() As DataTable
        Get
            Return _tablaUsluge
        End Get
        Set(ByVal value As DataTable)
            _tablaUsluge = value
        End Set
    End Property

    Public Property TablaNormativi() As DataTable
        Get
            Return _tablaNormativi
        End Get
        Set(ByVal value As DataTable)
            _tablaNormativi = value
        End Set
    End Property

    ''' <summary>
    ''' Private wrappers over the ID fields, used by PopuniPodatke and PrebaciNaEuro.
    ''' TrebaPrebacivanjeNaEuro writes the backing fields directly, so both paths share the same
    ''' values.
    ''' </summary>
    Private Property IDOsnovnaValuta() As Integer
        Get
            Return _IDOsnovnaValuta
        End Get
        Set(ByVal value As Integer)
            _IDOsnovnaValuta = value
        End Set
    End Property

    Private Property IDValutaEuro() As Integer
        Get
            Return _IDValutaEuro
        End Get
        Set(ByVal value As Integer)
            _IDValutaEuro = value
        End Set
    End Property

    Private Property IDValutaKuna() As Integer
        Get
            Return _IDValutaKuna
        End Get
        Set(ByVal value As Integer)
            _IDValutaKuna = value
        End Set
    End Property

    Private Property IDZiracEuro() As Integer
        Get
            Return _IDZiracEuro
        End Get
        Set(ByVal value As Integer)
            _IDZiracEuro = value
        End Set
    End Property

    Private Property IDZiracStari() As Integer
        Get
            Return _IDZiracStari
        End Get
        Set(ByVal value As Integer)
            _IDZiracStari = value
        End Set
    End Property

    Private Property IDZiracKuna() As Integer
        Get
            Return _IDZiracKuna
        End Get
        Set(ByVal value As Integer)
            _IDZiracKuna = value
        End Set
    End Property

    Private Property ZiracStariZavrsnoStanje() As Decimal
        Get
            Return _ZiracStariZavrsnoStanje
        End Get
        Set(ByVal value As Decimal)
            _ZiracStariZavrsnoStanje = value
        End Set
    End Property

    Private Property ImaZiracEuro() As Boolean
        Get
            Return _ImaZiracEuro
        End Get
        Set(ByVal value As Boolean)
            _ImaZiracEuro = value
        End Set
    End Property

    ''' <summary>
    ''' Gives all three tables the same five columns. Column order matters: PopuniTablice copies
    ''' reader fields by position, so the selected ID, Cijena and MaloprodajnaCijena land in Id,
    ''' CijenaKN and MaloprodajnaCijenaKN, and the two EUR columns are filled afterwards.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        'Kreira tablice
        _tablaSkladiste = New DataTable("Skladiste")
        With _tablaSkladiste.Columns
            .Add("Id", GetType(Integer))
            .Add("CijenaKN", GetType(Decimal))
            .Add("MaloprodajnaCijenaKN", GetType(Decimal))
            .Add("CijenaEUR", GetType(Decimal))
            .Add("MaloprodajnaCijenaEUR", GetType(Decimal))
        End With

        _tablaUsluge = New DataTable("Usluge")
        With _tablaUsluge.Columns
            .Add("Id", GetType(Integer))
            .Add("CijenaKN", GetType(Decimal))
            .Add("MaloprodajnaCijenaKN", GetType(Decimal))
            .Add("CijenaEUR", GetType(Decimal))
            .Add("MaloprodajnaCijenaEUR", GetType(Decimal))
        End With

        _tablaNormativi = New DataTable("Normativi")
        With _tablaNormativi.Columns
            .Add("Id", GetType(Integer))
            .Add("CijenaKN", GetType(Decimal))
            .Add("MaloprodajnaCijenaKN", GetType(Decimal))
            .Add("CijenaEUR", GetType(Decimal))
            .Add("MaloprodajnaCijenaEUR", GetType(Decimal))
        End With

    End Function

    ''' <summary>
    ''' ProgresInfo carries a status text for each stage, and ProgresOne marks one step of the
    ''' ProgresMax total. PrebaciNaEuro raises both.
    ''' </summary>
    Public Event ProgresInfo(ByVal info As String)
    Public Event ProgresOne()
    Public Event FirmaDone()

    ''' <summary>
    ''' Equals the number of ProgresOne events PrebaciNaEuro raises: one per loaded row, plus one
    ''' after the currency step and one after the account step. It only means something after
    ''' PopuniTablice has filled the tables. For example, 10 articles, 3 services and 0 norms give
    ''' 15.
    ''' </summary>
    Public Function ProgresMax() As Integer
        Return _tablaNormativi.Rows.Count + _tablaSkladiste.Rows.Count + _tablaUsluge.Rows.Count + 2 ' +1 žiro +1 za valutu
    End Function

    ''' <summary>
    ''' Returns True when a database still needs converting. With no connection string it walks the
    ''' firms in ListaFirme and stops at the first one that needs it. With a connection string it
    ''' checks only that database. An empty firm list returns False.
    ''' </summary>
    Public Function TrebaPrebacivanjeNaEuro(Optional _ConnectionString As String = "") As Boolean
        Dim _TrebaPrebacivanje As Boolean

        Dim _brojArtikala As Integer
        Dim _brojUsluga As Integer
        Dim _brojNormativa As Integer

        If _ConnectionString.Length = 0 Then
            For Each firma As DictionaryEntry In _listaFirme

                ' Reset for each firm, so a currency missing from this database reads as -1
                ' instead of keeping the previous firm's ID.
                _IDOsnovnaValuta = -1
                _IDValutaKuna = -1
                _IDValutaEuro = -1

                'Build ConnectionString
                If firma.Key.ToString = "0" Then
                    ' The path is built from the configured database directory, with backslashes
                    ' turned into forward slashes. FailIfMissing makes Open throw for a firm
                    ' without a database instead of creating an empty one.
                    _ConnectionString = ("Data Source=" & bOpcijeLokalno.DatabaseDirectory & "/Baza.db;Version=3;New=False;Compress=True;FailIfMissing=True;").Replace("\", "/")
                Else
                    _ConnectionString = ("Data Source=" & bOpcijeLokalno.DatabaseDirectory & "/" & firma.Key.ToString & "/Baza.db;Version=3;New=False;Compress=True;FailIfMissing=True;").Replace("\", "/")
                End If

                'Try open connection
                Using cnn As New SQLite.SQLiteConnection(_ConnectionString)
                    Try
                        cnn.Open()

                        Dim cmd As New SQLite.SQLiteCommand("SELECT ID FROM Valute WHERE Sifra = 'EUR'", cnn)
                        Dim _tmp As Object = cmd.ExecuteScalar

                        ' ExecuteScalar returns Nothing when no row matches, so the ID then stays
                        ' at -1.
                        If _tmp IsNot Nothing Then
                            _IDValutaEuro = CInt(_tmp)
                        End If

                        cmd.CommandText = "SELECT ID FROM Valute WHERE Sifra = 'HRK'"
                        _tmp = cmd.ExecuteScalar

                        If _tmp IsNot Nothing Then
                            _IDValutaKuna = CInt(_tmp)
                        End If

                        cmd.CommandText = "SELECT ID FROM Valute WHERE Osnovna = 1"
                        _tmp = cmd.ExecuteScalar

                        If _tmp IsNot Nothing Then
                            _IDOsnovnaValuta = CInt(_tmp)
                        End If

                        'Broji artikle
                        cmd.CommandText = "SELECT COUNT(*) FROM Artikli WHERE UpdatedAt IS NULL AND  ID NOT IN (SELECT IDArtikal FROM ArtikliEuro)"
                        ' Counts rows never converted: those not yet stamped in UpdatedAt and
                        ' absent from the Euro history table. PrebaciNaEuro sets both for each row
                        ' it writes, so converted rows drop out of this count.
                        _tmp = cmd.ExecuteScalar()
                        If _tmp IsNot Nothing Then
                            _brojArtikala = CInt(_tmp)
                        End If

                        'Broji usluge
                        cmd.CommandText = "SELECT COUNT(*) FROM Usluge WHERE UpdatedAt IS NULL AND  ID NOT IN (SELECT IDUsluga FROM UslugeEuro)"
                        _tmp = cmd.ExecuteScalar()
                        If _tmp IsNot Nothing Then
                            _brojUsluga = CInt(_tmp)
                        End If

                        'Broji normative
                        cmd.CommandText = "SELECT COUNT(*) FROM NormativPravi WHERE UpdatedAt IS NULL AND  ID NOT IN (SELECT IDNormativ FROM NormativPraviEuro)"
                        _tmp = cmd.ExecuteScalar()
                        If _tmp IsNot Nothing Then
                            _brojNormativa = CInt(_tmp)
                        End If

                    Catch ex As Exception
                        ' Errors, including a missing database, are shown to the user and not
                        ' rethrown. The decision below then uses whatever IDs and counts were read
                        ' before the failure.
                        MsgBox(ex.Message)
                    Finally
                        cnn.Close()
                        cnn.Dispose()
                    End Try
                End Using

                'Nađi prvu firmu koja treba prebacivanje pa prekini
                If _IDOsnovnaValuta <> _IDValutaEuro Then
                    ' Example: with no EUR row the euro ID is -1 against a base of 4, so the
                    ' result is True. When the two IDs are equal, including both being -1, the
                    ' answer depends on whether any rows remain unconverted.
                    _TrebaPrebacivanje = True
                Else
                    _TrebaPrebacivanje = (_brojArtikala + _brojNormativa + _brojUsluga) > 0
                End If
                If _TrebaPrebacivanje Then
                    ' Stops at the first firm that needs conversion, so later firms are not
                    ' opened.
                    Exit For
                End If

            Next
        Else

            ' Runs the same check as the loop body, for the single database the caller named.
            _IDOsnovnaValuta = -1
            _IDValutaKuna = -1
            _IDValutaEuro = -1

            'Try open connection
            Using cnn As New SQLite.SQLiteConnection(_ConnectionString)
                Try
                    cnn.Open()

                    Dim cmd As New SQLite.SQLiteCommand("SELECT ID FROM Valute WHERE Sifra = 'EUR'", cnn)
                    Dim _tmp As Object = cmd.ExecuteScalar

                    If _tmp IsNot Nothing Then
                        _IDValutaEuro = CInt(_tmp)
                    End If

                    cmd.CommandText = "SELECT ID FROM Valute WHERE Sifra = 'HRK'"
                    _tmp = cmd.ExecuteScalar

                    If _tmp IsNot Nothing Then
                        _IDValutaKuna = CInt(_tmp)
                    End If

                    cmd.CommandText = "SELECT ID FROM Valute WHERE Osnovna = 1"
                    _tmp = cmd.ExecuteScalar

                    If _tmp IsNot Nothing Then
                        _IDOsnovnaValuta = CInt(_tmp)
                    End If

                    'Broji artikle
                    cmd.CommandText = "SELECT COUNT(*) FROM Artikli WHERE UpdatedAt IS NULL AND  ID NOT IN (SELECT IDArtikal FROM ArtikliEuro)"
                    _tmp = cmd.ExecuteScalar
                    If _tmp IsNot Nothing Then
                        _brojArtikala = CInt(_tmp)
                    End If

                    'Broji usluge
                    cmd.CommandText = "SELECT COUNT(*) FROM Usluge WHERE UpdatedAt IS NULL AND  ID NOT IN (SELECT IDUsluga FROM UslugeEuro)"
                    _tmp = cmd.ExecuteScalar
                    If _tmp IsNot Nothing Then
                        _brojUsluga = CInt(_tmp)
                    End If

                    'Broji normative
                    cmd.CommandText = "SELECT COUNT(*) FROM NormativPravi WHERE UpdatedAt IS NULL AND  ID NOT IN (SELECT IDNormativ FROM NormativPraviEuro)"
                    _tmp = cmd.ExecuteScalar
                    If _tmp IsNot Nothing Then
                        _brojNormativa = CInt(_tmp)
                    End If


                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    cnn.Close()
                    cnn.Dispose()
                End Try
            End Using

            If _IDOsnovnaValuta <> _IDValutaEuro Then
                _TrebaPrebacivanje = True
            Else
                _TrebaPrebacivanje = (_brojArtikala + _brojNormativa + _brojUsluga) > 0
            End If
        End If

        Return _TrebaPrebacivanje

    End Function

    ''' <summary>
    ''' Reads the currency IDs into the shared fields. It also reads the account of the most recent
    ''' bank statement with its closing balance, and the euro and kuna account IDs. A field is set
    ''' only when a value is found; otherwise it keeps its earlier value. Unlike
    ''' TrebaPrebacivanjeNaEuro, this method rethrows errors to its caller.
    ''' </summary>
    Private Sub PopuniPodatke(cnnString As String)
        Using cnn As New SQLite.SQLiteConnection(cnnString)
            Try
                cnn.Open()

                Dim cmd As New SQLite.SQLiteCommand("SELECT ID FROM Valute WHERE Sifra = 'EUR'", cnn)
                Dim _tmp As Object = cmd.ExecuteScalar

                If _tmp IsNot Nothing Then
                    IDValutaEuro = CInt(_tmp)
                End If

                cmd.CommandText = "SELECT ID FROM Valute WHERE Sifra = 'HRK'"
                _tmp = cmd.ExecuteScalar

                If _tmp IsNot Nothing Then
                    IDValutaKuna = CInt(_tmp)
                End If

                cmd.CommandText = "SELECT ID FROM Valute WHERE Osnovna = 1"
                _tmp = cmd.ExecuteScalar

                If _tmp IsNot Nothing Then
                    IDOsnovnaValuta = CInt(_tmp)
                End If

                ' Takes the newest statement by DatumIzvadka. The LEFT JOIN keeps it even when its
                ' account has no currency; the code column is then NULL.
                cmd.CommandText = "SELECT IDZirac, ZavrsnoStanje, Sifra FROM BankaIzvodi JOIN Zirac on IDZirac = Zirac.ID LEFT JOIN Valute ON IDValuta = Valute.ID ORDER BY DatumIzvadka DESC  limit 1"
                Dim _data As SQLite.SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)

                ' With no statement at all, IDZiracStari, the balance and IDZiracKuna keep their
                ' earlier values.
                If _data.Read Then
                    IDZiracStari = _data.GetInt32(0)
                    ZiracStariZavrsnoStanje = _data.GetDecimal(1)
                    If Not _data.IsDBNull(2) Then
                        ' Under Option Compare Text this match ignores case. Here, only the
                        ' account whose latest statement is in HRK becomes the kuna account.
                        If _data.GetString(2) = "HRK" Then
                            IDZiracKuna = IDZiracStari
                        End If
                    End If
                End If
                ' The reader has to be closed before the same command runs another query on this
                ' connection.
                _data.Close()

                ' The euro currency ID is an integer, so concatenating it yields a plain number in
                ' the SQL. The first euro account found is used.
                cmd.CommandText = "SELECT ID FROM Zirac WHERE IDValuta = " & IDValutaEuro.ToString & " LIMIT 1"
                _tmp = cmd.ExecuteScalar

                If _tmp IsNot Nothing Then
                    IDZiracEuro = CInt(_tmp)
                End If

                'Ako uopće ima žiro na kunama
                If IDZiracKuna = -1 And IDValutaKuna > -1 Then
                    ' Reached when the latest statement was not in kuna, or there was none, but an
                    ' HRK currency exists. The first account in that currency is then taken as the
                    ' kuna account.
                    cmd.CommandText = "SELECT ID FROM Zirac WHERE IDValuta = " & IDValutaKuna.ToString & " LIMIT 1"
                    _tmp = cmd.ExecuteScalar
                    If _tmp IsNot Nothing Then
                        IDZiracKuna = CType(_tmp, Integer)
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Loads every unconverted article, service and norm and computes its euro prices, replacing
    ''' rows left from an earlier call. The three queries run as one batch. Their order must match
    ''' the three read loops, which move on with NextResult.
    ''' </summary>
    Public Sub PopuniTablice(cnnString As String)

        'Počisti tablice ako su bile popunjene
        _tablaSkladiste.Rows.Clear()
        _tablaUsluge.Rows.Clear()
        _tablaNormativi.Rows.Clear()

        Dim objData As SQLite.SQLiteDataReader = Nothing
        Using cnn As New SQLite.SQLiteConnection(cnnString)
            Try
                cnn.Open()
                Dim rowKalk As DataRow = Nothing

                objData = New SQLite.SQLiteCommand("SELECT a.ID,
                                               a.Cijena,
                                               a.MaloprodajnaCijena
                                          FROM Artikli a WHERE UpdatedAt IS NULL AND  a.ID NOT IN (SELECT IDArtikal FROM ArtikliEuro);
                                        SELECT u.ID,
                                               Cijena,
                                               MaloprodajnaCijena
                                          FROM Usluge u WHERE UpdatedAt IS NULL AND  u.ID NOT IN (SELECT IDUsluga FROM UslugeEuro);
                                          SELECT np.Id,
                                                np.Cijena,
                                                np.MaloprodajnaCijena
                                          FROM NormativPravi np WHERE UpdatedAt IS NULL AND  np.ID NOT IN (SELECT IDNormativ FROM NormativPraviEuro);", cnn).ExecuteReader

                'Čitamo artikle
                While objData.Read

                    ' NewRow gives this table's columns, so the reader's three fields fill Id,
                    ' CijenaKN and MaloprodajnaCijenaKN by position.
                    rowKalk = _tablaSkladiste.NewRow
                    For i = 0 To objData.FieldCount - 1
                        rowKalk(i) = objData(i)
                    Next

                    'Konvertiraj u euro 
                    rowKalk("CijenaEUR") = If(rowKalk("CijenaKN").ToString.Length > 0, CObj(Math.Round(CDec(rowKalk("CijenaKN")) / 7.5345, 2, MidpointRounding.AwayFromZero)), DBNull.Value)

                    ' A NULL price becomes DBNull, whose ToString is empty, so it stays DBNull.
                    ' Otherwise the kuna price is divided by 7.5345 and rounded to two places,
                    ' halves away from zero: 100.00 gives 13.27228… and is stored as 13.27. A NULL
                    ' retail price falls back to the euro purchase price computed just above.
                    rowKalk("MaloprodajnaCijenaEUR") = If(rowKalk("MaloprodajnaCijenaKN").ToString.Length > 0, CObj(Math.Round(CDec(rowKalk("MaloprodajnaCijenaKN")) / 7.5345, 2, MidpointRounding.AwayFromZero)), IIf(rowKalk("CijenaEUR").ToString.Length > 0, rowKalk("CijenaEUR"), DBNull.Value))

                    _tablaSkladiste.Rows.Add(rowKalk)

                End While

                'Usluge
                objData.NextResult()
                ' NextResult moves to the second SELECT of the batch, the services.
                While objData.Read

                    rowKalk = _tablaUsluge.NewRow
                    For i = 0 To objData.FieldCount - 1
                        rowKalk(i) = objData(i)
                    Next

                    'Konvertiraj u euro
                    rowKalk("CijenaEUR") = If(rowKalk("CijenaKN").ToString.Length > 0, CObj(Math.Round(CDec(rowKalk("CijenaKN")) / 7.5345, 2, MidpointRounding.AwayFromZero)), DBNull.Value)

                    ' Uses the same rules as for articles. The retail fallback reads CijenaEUR, so
                    ' the two assignments must stay in this order.
                    rowKalk("MaloprodajnaCijenaEUR") = If(rowKalk("MaloprodajnaCijenaKN").ToString.Length > 0, CObj(Math.Round(CDec(rowKalk("MaloprodajnaCijenaKN")) / 7.5345, 2, MidpointRounding.AwayFromZero)), IIf(rowKalk("CijenaEUR").ToString.Length > 0, rowKalk("CijenaEUR"), DBNull.Value))

                    _tablaUsluge.Rows.Add(rowKalk)

                End While

                'Normativi
                objData.NextResult()
                ' Third result set: the norms, converted with the same rules.
                While objData.Read

                    rowKalk = _tablaNormativi.NewRow
                    For i = 0 To objData.FieldCount - 1
                        rowKalk(i) = objData(i)
                    Next

                    'Konvertiraj u euro 
                    rowKalk("CijenaEUR") = If(rowKalk("CijenaKN").ToString.Length > 0, CObj(Math.Round(CDec(rowKalk("CijenaKN")) / 7.5345, 2, MidpointRounding.AwayFromZero)), DBNull.Value)

                    rowKalk("MaloprodajnaCijenaEUR") = If(rowKalk("MaloprodajnaCijenaKN").ToString.Length > 0, CObj(Math.Round(CDec(rowKalk("MaloprodajnaCijenaKN")) / 7.5345, 2, MidpointRounding.AwayFromZero)), IIf(rowKalk("CijenaEUR").ToString.Length > 0, rowKalk("CijenaEUR"), DBNull.Value))

                    _tablaNormativi.Rows.Add(rowKalk)

                End While
                objData.Close()
                objData = Nothing

            Catch ex As Exception
                ' Errors go to the caller, and the tables may then hold only some of the rows.
                Throw
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Writes the conversion into one database. It sets up the euro currency and account, then
    ''' updates each row loaded by PopuniTablice and records that row's old and new prices.
    ''' PopuniTablice must be called first for the same connection string, because this method only
    ''' walks the in-memory tables. Each statement runs on its own, so rows written before an error
    ''' stay written. Those rows are already in the Euro tables, so a later PopuniTablice leaves
    ''' them out.
    ''' </summary>
    Public Function PrebaciNaEuro(cnnString As String) As Boolean

        PopuniPodatke(cnnString)
        Using cnn As New SQLite.SQLiteConnection(cnnString)
            Try
                Dim sSQL As String
                Dim param As Object

                RaiseEvent ProgresInfo("Provjeravam valute..")

                'preračunaj žiralno stanje
                ZiracStariZavrsnoStanje = Math.Round(ZiracStariZavrsnoStanje / 7.5345, 2, MidpointRounding.AwayFromZero)

                cnn.Open()
                sSQL = String.Empty

                Dim cmd As New SQLite.SQLiteCommand(sSQL, cnn)

                ' A database without EUR gets a new currency row. last_insert_rowid, in the same
                ' command, returns its ID for the updates that follow.
                If IDValutaEuro = -1 Then
                    cmd.CommandText = "INSERT INTO Valute(Sifra, Naziv, Oznaka, NazivIspis, PodNazivIspis, NazivIspisMnozina, PodNazivIspisMnozina) VALUES('EUR', 'Euro', '€','euro', 'cent', 'euros', 'cents');SELECT last_insert_rowid()"
                    param = cmd.ExecuteScalar
                    IDValutaEuro = CInt(param)
                End If

                'Makni staru
                If IDValutaKuna > -1 Then
                    ' The kuna row is kept but marked as old and no longer the base currency.
                    cmd.CommandText = "UPDATE Valute SET Stara = 1, Osnovna = 0, JeManjaOdOsnovne = 1 WHERE ID = " & IDValutaKuna.ToString
                    cmd.ExecuteNonQuery()
                End If

                If IDValutaEuro <> IDOsnovnaValuta Then
                    ' Example: with base 4 and euro 7, the euro row is flagged as base. When euro
                    ' is already the base, nothing is written.
                    cmd.CommandText = "UPDATE Valute SET Osnovna = 1 WHERE ID =" & IDValutaEuro.ToString
                    cmd.ExecuteNonQuery()
                End If
                RaiseEvent ProgresOne()

                RaiseEvent ProgresInfo("Provjeravam žiro..")
                'Jeste li imali kuna račun
                If IDZiracEuro = -1 AndAlso IDZiracKuna > -1 Then

                    'Napravi kopiju kunskog računa u euro račun s preračunatim početnim stanjem
                    cmd.CommandText = "INSERT INTO Zirac(Ziro, Pocetno, Banka, DatumOtvoren, IBAN, IDValuta, Osnovni) " &
                        "SELECT Ziro, @Pocetno, Banka, DATETIME(), IBAN, " & IDValutaEuro & ", 1 FROM Zirac WHERE ID =" & IDZiracKuna.ToString
                    ' The copy takes the kuna account's number, bank and IBAN, opens with the
                    ' current time, is marked Osnovni and starts from the converted balance. It is
                    ' made only when no euro account exists yet, so a repeated run adds none.
                    cmd.Parameters.AddWithValue("@Pocetno", ZiracStariZavrsnoStanje)
                    cmd.ExecuteNonQuery()
                End If
                RaiseEvent ProgresOne()

                'Sad konačno kreni prebacivati podatke u EUR
                'Artikli
                RaiseEvent ProgresInfo("Zapisujem artikle..")

                cmd.CommandText = "UPDATE Artikli SET Cijena = @CijenaEUR, MaloprodajnaCijena = @MaloprodajnaCijenaEUR WHERE ID = @ID;
                                        INSERT INTO ArtikliEuro (IDArtikal, CijenaKN, MaloprodajnaCijenaKN, CijenaEUR, MaloprodajnaCijenaEUR) 
                                        VALUES (@ID, @CijenaKN, @MaloprodajnaCijenaKN, @CijenaEUR, @MaloprodajnaCijenaEUR)"

                ' Removes the @Pocetno parameter left from the account insert before the five
                ' price parameters are declared. These same parameter objects are reused for all
                ' three tables.
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@ID", DbType.Int32)
                cmd.Parameters.Add("@CijenaKN", DbType.Decimal)
                cmd.Parameters.Add("@CijenaEUR", DbType.Decimal)
                cmd.Parameters.Add("@MaloprodajnaCijenaKN", DbType.Decimal)
                cmd.Parameters.Add("@MaloprodajnaCijenaEUR", DbType.Decimal)


                For i = 0 To _tablaSkladiste.Rows.Count - 1

                    ' Each row sets all five values, so nothing carries over from the previous
                    ' row. A DBNull price is written as NULL to both the main table and
                    ' ArtikliEuro.
                    cmd.Parameters("@ID").Value = _tablaSkladiste.Rows(i)("Id")
                    cmd.Parameters("@CijenaKN").Value = _tablaSkladiste.Rows(i)("CijenaKN")
                    cmd.Parameters("@MaloprodajnaCijenaKN").Value = _tablaSkladiste.Rows(i)("MaloprodajnaCijenaKN")
                    cmd.Parameters("@CijenaEUR").Value = _tablaSkladiste.Rows(i)("CijenaEUR")
                    cmd.Parameters("@MaloprodajnaCijenaEUR").Value = _tablaSkladiste.Rows(i)("MaloprodajnaCijenaEUR")
                    cmd.ExecuteNonQuery()
                    RaiseEvent ProgresOne()
                Next
                ' Stamps every article that has a history row, including articles from earlier
                ' runs. After this they fail the UpdatedAt IS NULL test and are no longer loaded
                ' or counted.
                cmd.CommandText = "UPDATE Artikli SET UpdatedAt = DATETIME() WHERE ID IN (SELECT IDArtikal FROM ArtikliEuro)"
                cmd.ExecuteNonQuery()

                'Usluge
                RaiseEvent ProgresInfo("Zapisujem usluge..")
                ' Only the command text changes. The parameters declared for articles have the
                ' same names here and are refilled for each row.
                cmd.CommandText = "UPDATE Usluge SET Cijena = @CijenaEUR, MaloprodajnaCijena = @MaloprodajnaCijenaEUR WHERE ID = @ID;
                                        INSERT INTO UslugeEuro (IDUsluga, CijenaKN, MaloprodajnaCijenaKN, CijenaEUR, MaloprodajnaCijenaEUR) 
                                        VALUES (@ID, @CijenaKN, @MaloprodajnaCijenaKN, @CijenaEUR, @MaloprodajnaCijenaEUR)"


                For i = 0 To _tablaUsluge.Rows.Count - 1

                    cmd.Parameters("@ID").Value = _tablaUsluge.Rows(i)("Id")
                    cmd.Parameters("@CijenaKN").Value = _tablaUsluge.Rows(i)("CijenaKN")
                    cmd.Parameters("@MaloprodajnaCijenaKN").Value = _tablaUsluge.Rows(i)("MaloprodajnaCijenaKN")
                    cmd.Parameters("@CijenaEUR").Value = _tablaUsluge.Rows(i)("CijenaEUR")
                    cmd.Parameters("@MaloprodajnaCijenaEUR").Value = _tablaUsluge.Rows(i)("MaloprodajnaCijenaEUR")
                    cmd.ExecuteNonQuery()
                    RaiseEvent ProgresOne()

                Next
                cmd.CommandText = "UPDATE Usluge SET UpdatedAt = DATETIME() WHERE ID IN (SELECT IDUsluga FROM UslugeEuro)"
                cmd.ExecuteNonQuery()

                'Normativi
                RaiseEvent ProgresInfo("Zapisujem normative..")
                ' Same pattern for norms: the row in NormativPravi takes the euro prices, and
                ' NormativPraviEuro keeps both pairs.
                cmd.CommandText = "UPDATE NormativPravi SET Cijena = @CijenaEUR, MaloprodajnaCijena = @MaloprodajnaCijenaEUR WHERE ID = @ID;
                                        INSERT INTO NormativPraviEuro (IDNormativ, CijenaKN, MaloprodajnaCijenaKN, CijenaEUR, MaloprodajnaCijenaEUR) 
                                        VALUES (@ID, @CijenaKN, @MaloprodajnaCijenaKN, @CijenaEUR, @MaloprodajnaCijenaEUR)"

                For i = 0 To _tablaNormativi.Rows.Count - 1

                    cmd.Parameters("@ID").Value = _tablaNormativi.Rows(i)("Id")
                    cmd.Parameters("@CijenaKN").Value = _tablaNormativi.Rows(i)("CijenaKN")
                    cmd.Parameters("@MaloprodajnaCijenaKN").Value = _tablaNormativi.Rows(i)("MaloprodajnaCijenaKN")
                    cmd.Parameters("@CijenaEUR").Value = _tablaNormativi.Rows(i)("CijenaEUR")
                    cmd.Parameters("@MaloprodajnaCijenaEUR").Value = _tablaNormativi.Rows(i)("MaloprodajnaCijenaEUR")
                    cmd.ExecuteNonQuery()
                    RaiseEvent ProgresOne()
                Next
                cmd.CommandText = "UPDATE NormativPravi SET UpdatedAt = DATETIME() WHERE ID IN (SELECT IDNormativ FROM NormativPraviEuro)"
                cmd.ExecuteNonQuery()

                RaiseEvent ProgresInfo("Upisujem u bazu..")

                ' True only when every step finished. After an error in these steps the function
                ' returns False; "Gotovo" is reported in both cases. An error reading the IDs in
                ' PopuniPodatke is thrown before any change.
                Return True

            Catch ex As Exception
                ' The message box is the only report of the error at this point; nothing is
                ' rethrown to the caller.
                MsgBox(ex.Message)
            Finally

                RaiseEvent ProgresInfo("Gotovo")

            End Try

        End Using

    End Function

End Class
