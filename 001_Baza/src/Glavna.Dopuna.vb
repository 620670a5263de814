Option Compare Text

Imports System.ComponentModel
Imports System.Data.SQLite

''' <summary>
''' The rest of Glavna (kGlavna): the master-data tables the program shares, their loads from the
''' database, and the look-ups the documents make on them.
''' </summary>
Partial Public Class Glavna

    ''' <summary>
    ''' Each table field is created by InicijalizirajTablice and afterwards only refilled in place
    ''' by the loads below (Rows.Clear, row updates, row removals), never replaced, so the instance
    ''' a property hands out stays the one later loads change.
    ''' </summary>
    Private _TablicaFondovi As DataTable
    Private _TablaToDo As DataTable
    Private _TablaGrupe As DataTable
    Private _TablaPorezi As DataTable
    Private _TablaArtikli As DataTable
    ''' <summary>
    ''' The grouped articles and the products each come as a pair: a header table keyed by ID and a
    ''' lines table whose IDArtikal column holds the header's ID (aliased from IDNormativ), while
    ''' the line's own ID sits in ID.
    ''' </summary>
    Private _TablicaNormativiGrupe As DataTable
    Private _TablicaNormativiGrupeArtikli As DataTable
    Private _TablicaNormativiPravi As DataTable
    Private _TablicaNormativiPraviArtikli As DataTable
    Private _TablicaNacinPlacanja As DataTable
    Private _TablicaValute As DataTable
    Private _TablicaSifraNamjenePlacanje As DataTable
    Private _TablaBankeVBDI As DataTable
    Private _TablicaVrstaPartnera As DataTable

    ''' <summary>
    ''' Makes the tables and loads them all from the current company's database. kGlavna is set
    ''' first, since the loads and what registers on kGlavna (ZiracUplate) read it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        kGlavna = Me
        ' The tables must exist before PopuniSve runs, because the loads clear or fill the fields
        ' directly and would fail on a table that was never made.
        InicijalizirajTablice()
        PopuniSve()
    End Sub

    ''' <summary>Loads every master-data table; currencies first, as the accounts name theirs.</summary>
    Public Function PopuniSve() As Byte
        MrezaPopuniValute()
        MrezaPopuniPoreze()
        MrezaPopuniMjere()
        MrezaPopuniGrupe()
        MrezaPopuniSkladista()
        MrezaPopuniArtikle()
        MrezaPopuniUsluge()
        MrezaPopuniPartnere()
        MrezaPopuniNacinePlacanja()
        MrezaPopuniGrupiraneArtikle()
        MrezaPopuniNormative()
        MrezaPopuniFondove()
        MrezaPopuniOperatere()
        MrezaPopuniVozila()
        MrezaPopuniGrupePartnera()
        MrezaPopuniZiro()
        MrezaPopuniSkladisteGotoviProizvodi(-1, -1)
    End Function

#Region "Stanje"
    Public Property Popunjavam As Boolean
        Get
            ' PopuniTablicu, MrezaPopuniPartnere and MrezaObrisiRedak each raise this flag for the
            ' length of their change and lower it in Finally, so it reads True while one of them
            ' is writing rows; the setter lets other code raise it the same way.
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
        End Set
    End Property

    ''' <summary>The current company's database.</summary>
    Public ReadOnly Property PutDoBaze As String
        Get
            ' Read anew on each access, so it follows bOpcijeLokalno rather than a value captured
            ' when Glavna was made.
            Return bOpcijeLokalno.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' The licence the program runs under. Its source is not part of this program, so it stays empty:
    ''' what needs "UNLIMITED" or "DEMO" is refused.
    ''' </summary>
    Public ReadOnly Property Licenca As String = String.Empty

    ''' <summary>Invoices are fiscalized when the start made kFiskalizacija (its settings are set).</summary>
    Public ReadOnly Property Fiskalizacija As Boolean
        Get
            Return kFiskalizacija IsNot Nothing
        End Get
    End Property

    ''' <summary>The account view open now; ZiracUplate registers itself here.</summary>
    Public Property kZiroUplateIsplate As ZiracUplate

    ''' <summary>Kuna amounts of documents before 2023 are converted when copied into a later document, once the company has switched to the euro.</summary>
    Public ReadOnly Property UcitajEuroIzKune As Boolean
        Get
            Return bOpcijeTvrtka.EuroRujanOpcije.EuroSwitched
        End Get
    End Property

    ''' <summary>The fixed kuna-to-euro rate.</summary>
    Public ReadOnly Property PretvaracValuta As Decimal
        Get
            Return bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj
        End Get
    End Property

    ''' <summary>The keys (number, year and system) that documents being written in this run hold, so two get no same number.</summary>
    Public Property IntegeriFakture As New List(Of String)
    ''' <summary>
    ''' Each list does for its kind of document what IntegeriFakture does for invoices; they start
    ''' empty with each Glavna and are shared by every user of kGlavna.
    ''' </summary>
    Public Property IntegeriPonude As New List(Of String)
    Public Property IntegeriDostavnice As New List(Of String)
    Public Property IntegeriDostavniceDobavljaca As New List(Of String)
    Public Property IntegeriNarudzbe As New List(Of String)
    Public Property IntegeriAvansniRacuni As New List(Of String)
#End Region

#Region "Tablice"
    ''' <summary>
    ''' The properties return the tables themselves, not copies, so a row added, edited or removed
    ''' through them changes the master data every other user of kGlavna reads.
    ''' </summary>
    Public ReadOnly Property TablaArtikli As DataTable
        Get
            Return _TablaArtikli
        End Get
    End Property
    Public ReadOnly Property TablaUsluge As DataTable
        Get
            Return _TablaUsluge
        End Get
    End Property
    Public ReadOnly Property TablaPartneri As DataTable
        Get
            Return _TablaPartneri
        End Get
    End Property
    Public ReadOnly Property TablaPorezi As DataTable
        Get
            Return _TablaPorezi
        End Get
    End Property
    Public ReadOnly Property TablaGrupe As DataTable
        Get
            Return _TablaGrupe
        End Get
    End Property
    Public ReadOnly Property TablaMjere As DataTable
        Get
            Return _TablaMjere
        End Get
    End Property
    Public ReadOnly Property TablaZiro As DataTable
        Get
            Return _tablaZiro
        End Get
    End Property
    Public ReadOnly Property TablaToDo As DataTable
        Get
            Return _TablaToDo
        End Get
    End Property
    Public ReadOnly Property TablicaValute As DataTable
        Get
            Return _TablicaValute
        End Get
    End Property
    Public ReadOnly Property TablicaNacinPlacanja As DataTable
        Get
            Return _TablicaNacinPlacanja
        End Get
    End Property
    ''' <summary>The grouped articles (table Normativ).</summary>
    Public ReadOnly Property TablicaNormativi As DataTable
        Get
            Return _TablicaNormativiGrupe
        End Get
    End Property
    ''' <summary>The products made of articles (table NormativPravi).</summary>
    Public ReadOnly Property TablicaNormativiPravi As DataTable
        Get
            Return _TablicaNormativiPravi
        End Get
    End Property
    Public ReadOnly Property TablicaFondovi As DataTable
        Get
            Return _TablicaFondovi
        End Get
    End Property
    Public ReadOnly Property TablicaDostavljaci As DataTable
        Get
            Return _TablicaDostavljaci
        End Get
    End Property
    Public ReadOnly Property TablicaGotoviProizvodi As DataTable
        Get
            Return _TablicaGotoviProizvodi
        End Get
    End Property
    Public ReadOnly Property TablicaGrupePartnera As DataTable
        Get
            Return _TablicaGrupePartnera
        End Get
    End Property
    Public ReadOnly Property TablicaSkladista As DataTable
        Get
            Return _TablicaSkladista
        End Get
    End Property
    Public ReadOnly Property TablicaVozila As DataTable
        Get
            Return _TablicaVozila
        End Get
    End Property
#End Region

#Region "Punjenje tablica"
    ''' <summary>
    ''' Reads a SELECT into a table the way the Mreza* loads do: a full load (no ID, no filter) adds
    ''' every row; one ID or an ID filter updates the matching rows in place and adds the others.
    ''' Reader columns are copied by name, so each SELECT names its columns as the table does.
    ''' </summary>
    Private Sub PopuniTablicu(tablica As DataTable, sql As String, _id As Integer, StrPopuniFilter As String, Optional stupacID As String = "ID")
        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Raised before the connection opens so that it is already set when the first row
                ' arrives; Finally lowers it again whether the load succeeds or fails.
                _Popunjavam = True
                db.Open()
                ' BeginLoadData pauses notifications and index upkeep while rows come in;
                ' EndLoadData in Finally turns them back on even after an error.
                tablica.BeginLoadData()
                ' A full load trusts the caller to have cleared the table, so it skips the per-row
                ' look-up and only adds rows.
                Dim puno As Boolean = _id = -1 AndAlso StrPopuniFilter.Length = 0
                ' Example: _id 12 gives " WHERE ID = 12"; with stupacID "na.IDNormativ" and filter
                ' "(3,4)" it gives " WHERE na.IDNormativ IN (3,4)". The filter goes in as text, so
                ' it must already be a parenthesised list or subquery.
                If _id > -1 Then
                    sql &= " WHERE " & stupacID & " = " & _id.ToString
                ElseIf StrPopuniFilter.Length > 0 Then
                    sql &= " WHERE " & stupacID & " IN " & StrPopuniFilter
                End If
                Using dbKomanda As New SQLiteCommand(sql, db)
                    Using citac As SQLiteDataReader = dbKomanda.ExecuteReader()
                        Do While citac.Read
                            Dim Red As DataRow = Nothing
                            If Not puno Then
                                ' The match is on the table's ID column whatever stupacID filtered
                                ' on; exactly one match is edited in place, and any other count
                                ' leads to a new row.
                                Dim postoji As DataRow() = tablica.Select("ID = " & citac.Item("ID").ToString)
                                If postoji.Length = 1 Then Red = postoji(0)
                            End If
                            Dim novi As Boolean = Red Is Nothing
                            If novi Then Red = tablica.NewRow Else Red.BeginEdit()
                            For i = 0 To citac.FieldCount - 1
                                ' Columns are set by the reader's names, so every alias in a
                                ' SELECT must be a column of the table; a name the table lacks
                                ' throws, which is logged below while the rows read until then
                                ' stay.
                                Red.Item(citac.GetName(i)) = citac.Item(i)
                            Next
                            If novi Then tablica.Rows.Add(Red) Else Red.EndEdit()
                        Loop
                    End Using
                End Using
            Catch ex As Exception
                ' Errors are logged, not rethrown: the caller gets no sign of a failed load, and
                ' the table keeps whatever was cleared or read before the failure.
                If bLogger IsNot Nothing Then bLogger.Error(ex, "Punjenje tablice {Tablica}", tablica.TableName)
            Finally
                tablica.EndLoadData()
                db.Close()
                _Popunjavam = False
            End Try
        End Using
    End Sub

    Public Function MrezaPopuniPartnere(Optional _id_partner As Integer = -1, Optional StrPopuniFilter As String = "") As Byte
        Dim citac As SQLiteDataReader = Nothing
        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                db.Open()
                _TablaPartneri.BeginLoadData()
                ' Only the full load empties the partners; with one ID or a filter the other rows
                ' stay, and the reading itself is done by PopuniPartnere on a command bound to
                ' this connection.
                If _id_partner = -1 AndAlso StrPopuniFilter.Length = 0 Then _TablaPartneri.Rows.Clear()
                Dim dbKomanda As New SQLiteCommand
                dbKomanda.Connection = db
                PopuniPartnere(dbKomanda, citac, _id_partner, StrPopuniFilter)
            Catch ex As Exception
                If bLogger IsNot Nothing Then bLogger.Error(ex, "Punjenje partnera")
            Finally
                db.Close()
                _TablaPartneri.EndLoadData()
                _Popunjavam = False
            End Try
        End Using
    End Function

    ''' <summary>Reloads a partner, so its balance follows the documents saved for it.</summary>
    Public Function PopuniPartnerDuguje(_id_partner As Integer) As Byte
        ' The single-ID form of MrezaPopuniPartnere updates just this partner's row and leaves the
        ' rest of the table as loaded.
        MrezaPopuniPartnere(_id_partner)
    End Function

    ''' <summary>
    ''' Articles with their stock, and their average purchase price (from suppliers' delivery notes)
    ''' and average sale price (from invoices).
    ''' </summary>
    Public Function MrezaPopuniArtikle(Optional _id_artikal As Integer = -1, Optional StrPopuniFilter As String = "") As Byte
        ' Only the full load clears; with an ID or filter PopuniTablicu updates the matching rows,
        ' so articles outside the filter keep their values.
        If _id_artikal = -1 AndAlso StrPopuniFilter.Length = 0 Then _TablaArtikli.Rows.Clear()
        ' The averages are weighted by quantity: deliveries of 2 at 10 and 3 at 20 give (2*10 +
        ' 3*20) / 5 = 16. With no delivery or invoice line the SUMs are NULL and the column holds
        ' DBNull, not 0; a missing unit, group or tax becomes -1.
        PopuniTablicu(_TablaArtikli, "SELECT ID, Sifra, Naziv, Dodatno, IFNULL(Mjera, -1) AS IDMjera, IFNULL(Grupa, -1) AS IDGrupa, IFNULL(TBP, -1) AS IDPorez, IFNULL(NabCijena, 0) AS NabCijena, " &
                      "IFNULL(Kolicina, 0) AS Kolicina, IFNULL(Cijena, 0) AS Cijena, " &
                      "(SELECT SUM(Kolicina * NabCijena) / SUM(Kolicina) FROM DostavniceDobavljacaArtikli WHERE IDArtikal = Artikli.ID) AS NabCijenaAVG, " &
                      "(SELECT SUM(Kolicina * Cijena) / SUM(Kolicina) FROM FakturaArtikli WHERE artikal = 1 AND IDArtikal = Artikli.ID) AS ProdCijenaAVG, " &
                      "IDSkladiste, Aktivan, PocetnoStanje, PocetnaNabavna, IDFond, Kataloski, MaloprodajnaCijena, IDDobavljac, KPD2025 FROM Artikli",
                      _id_artikal, StrPopuniFilter)
    End Function

    ''' <summary>Reloads the articles of a saved invoice, so their stock and average prices follow it.</summary>
    Public Function PopuniProsjecnu(_Sustav As Integer, _IDFakture As Integer) As Byte
        ' Retail invoices (Enumi.iSustav.Maloprodaja) keep their lines in FakturaArtikliMalo; any
        ' other system reads FakturaArtikli.
        Dim tablica As String = If(_Sustav = Enumi.iSustav.Maloprodaja, "FakturaArtikliMalo", "FakturaArtikli")
        ' The subquery becomes PopuniTablicu's IN filter, e.g. " WHERE ID IN (SELECT IDArtikal
        ' FROM FakturaArtikli WHERE artikal = 1 AND IDFaktura = 42)" for invoice 42, so only that
        ' invoice's article lines, not its services, are reloaded.
        MrezaPopuniArtikle(-1, "(SELECT IDArtikal FROM " & tablica & " WHERE artikal = 1 AND IDFaktura = " & _IDFakture.ToString & ")")
    End Function

    Public Function MrezaPopuniPoreze(Optional _id_porez As Integer = -1) As Byte
        ' The small lists here share one rule: -1 clears the table and reloads all rows, an ID
        ' updates or adds that one row.
        If _id_porez = -1 Then _TablaPorezi.Rows.Clear()
        PopuniTablicu(_TablaPorezi, "SELECT ID, Naziv, IFNULL(Stopa, 0) AS Stopa, Stopa1, Osnovni, Vrsta, XMLOznaka, XMLReason FROM Porezi", _id_porez, "")
    End Function

    Public Function MrezaPopuniGrupe(Optional _id_grupa As Integer = -1) As Byte
        If _id_grupa = -1 Then _TablaGrupe.Rows.Clear()
        PopuniTablicu(_TablaGrupe, "SELECT ID, Naziv FROM Grupe", _id_grupa, "")
    End Function

    Public Function MrezaPopuniNacinePlacanja(Optional _id_nacin As Integer = -1) As Byte
        If _id_nacin = -1 Then _TablicaNacinPlacanja.Rows.Clear()
        PopuniTablicu(_TablicaNacinPlacanja, "SELECT ID, Naziv, Oznaka, Osnovni FROM NacinPlacanja", _id_nacin, "")
    End Function

    Public Function MrezaPopuniValute(Optional _id_valuta As Integer = -1) As Byte
        If _id_valuta = -1 Then _TablicaValute.Rows.Clear()
        PopuniTablicu(_TablicaValute, "SELECT ID, Sifra, Naziv, Oznaka, Osnovna, Stara, NazivIspis, PodNazivIspis, NazivIspisMnozina, PodNazivIspisMnozina, JeManjaOdOsnovne FROM Valute", _id_valuta, "")
    End Function

    ''' <summary>The grouped articles (Normativ) and their lines with the articles' or services' current prices.</summary>
    Public Function MrezaPopuniGrupiraneArtikle(Optional _id_normativ As Integer = -1) As Byte
        If _id_normativ = -1 Then
            _TablicaNormativiGrupe.Rows.Clear()
            _TablicaNormativiGrupeArtikli.Rows.Clear()
        Else
            ' Before a single reload the normativ's lines are removed, since PopuniTablicu only
            ' adds or updates and a line deleted in the database would otherwise stay.
            For Each r In _TablicaNormativiGrupeArtikli.Select("IDArtikal = " & _id_normativ.ToString)
                _TablicaNormativiGrupeArtikli.Rows.Remove(r)
            Next
        End If
        ' Header first, then lines; the lines are filtered by na.IDNormativ, so every line of this
        ' normativ comes back, each matched on its own line ID.
        PopuniTablicu(_TablicaNormativiGrupe, "SELECT ID, Sifra, Naziv FROM Normativ", _id_normativ, "")
        ' Artikal 1 joins the line to Artikli, any other value to Usluge; the two LEFT JOINs
        ' exclude each other, so Sifra, Naziv and Cijena come from whichever matched, and a line
        ' whose item is gone gets '' and 0.
        PopuniTablicu(_TablicaNormativiGrupeArtikli, "SELECT na.ID AS ID, na.IDNormativ AS IDArtikal, na.IDArtikal AS Artikal, IFNULL(IFNULL(a.Sifra, u.Sifra), '') AS Sifra, IFNULL(IFNULL(a.Naziv, u.Naziv), '') AS Naziv, na.Kolicina AS Kolicina, " &
                      "IFNULL(CASE na.Artikal WHEN 1 THEN a.Cijena ELSE u.Cijena END, 0) AS Cijena, na.Rabat AS Rabat, na.rbr AS rbr FROM NormativArtikli na " &
                      "LEFT JOIN Artikli a ON na.Artikal = 1 AND a.ID = na.IDArtikal LEFT JOIN Usluge u ON na.Artikal <> 1 AND u.ID = na.IDArtikal",
                      _id_normativ, "", "na.IDNormativ")
    End Function

    ''' <summary>The products (NormativPravi) and their lines with the articles' purchase and sale prices.</summary>
    Public Function MrezaPopuniNormative(Optional _id_normativ As Integer = -1, Optional StrPopuniFilter As String = "") As Byte
        If _id_normativ = -1 AndAlso StrPopuniFilter.Length = 0 Then
            _TablicaNormativiPravi.Rows.Clear()
            _TablicaNormativiPraviArtikli.Rows.Clear()
        Else
            ' With a filter the removal uses the same IN text as the load, e.g. "IDArtikal IN
            ' (5,6)", so here the filter has to be a plain list that both SQLite and
            ' DataTable.Select accept.
            For Each r In _TablicaNormativiPraviArtikli.Select(If(_id_normativ > -1, "IDArtikal = " & _id_normativ.ToString, "IDArtikal IN " & StrPopuniFilter))
                _TablicaNormativiPraviArtikli.Rows.Remove(r)
            Next
        End If
        PopuniTablicu(_TablicaNormativiPravi, "SELECT ID, Sifra, Naziv, IDMjera, IDPorez, Cijena, IDFond, MaloprodajnaCijena, KPD2025 FROM NormativPravi", _id_normativ, StrPopuniFilter)
        ' Besides the sale price each line carries the article's purchase price; service lines get
        ' 0 as purchase price.
        PopuniTablicu(_TablicaNormativiPraviArtikli, "SELECT na.ID AS ID, na.IDNormativ AS IDArtikal, na.IDArtikal AS Artikal, IFNULL(IFNULL(a.Sifra, u.Sifra), '') AS Sifra, IFNULL(IFNULL(a.Naziv, u.Naziv), '') AS Naziv, na.Kolicina AS Kolicina, na.rbr AS rbr, " &
                      "IFNULL(CASE na.Artikal WHEN 1 THEN a.Cijena ELSE u.Cijena END, 0) AS Cijena, IFNULL(CASE na.Artikal WHEN 1 THEN a.NabCijena ELSE 0 END, 0) AS NabCijena FROM NormativPraviArtikli na " &
                      "LEFT JOIN Artikli a ON na.Artikal = 1 AND a.ID = na.IDArtikal LEFT JOIN Usluge u ON na.Artikal <> 1 AND u.ID = na.IDArtikal",
                      _id_normativ, StrPopuniFilter, "na.IDNormativ")
    End Function

    ''' <summary>The funds with their paid-in and paid-out sums from FondoviPrometi.</summary>
    Public Function MrezaPopuniFondove(Optional _id_fond As Integer = -1) As Byte
        If _id_fond = -1 Then _TablicaFondovi.Rows.Clear()
        ' Isplata negates the sum of negative movements and Uplata sums the positive ones:
        ' movements +100, -30 and -20 give Uplata 100 and Isplata 50; a fund without movements
        ' gets 0 for both.
        PopuniTablicu(_TablicaFondovi, "SELECT ID, Naziv, IDPorez, Posto, IDFondParent, RbrFondParent, Sustav, Aktivan, Uvjetan, " &
                      "IFNULL((SELECT -SUM(Iznos) FROM FondoviPrometi WHERE IDFond = Fondovi.ID AND Iznos < 0), 0) AS Isplata, " &
                      "IFNULL((SELECT SUM(Iznos) FROM FondoviPrometi WHERE IDFond = Fondovi.ID AND Iznos > 0), 0) AS Uplata FROM Fondovi", _id_fond, "")
    End Function

    ''' <summary>
    ''' Reloads a fund's sums after its movements changed, and its sub-funds' (a split deposit
    ''' books into them); with its parent too when asked.
    ''' </summary>
    Public Function RefreshFond(_id_fond As Integer, Optional iParent As Boolean = False) As Byte
        ' The fund itself is reloaded first, then each child found in the table, each of which in
        ' turn reloads its own children.
        MrezaPopuniFondove(_id_fond)
        For Each podFond In _TablicaFondovi.Select("IDFondParent = " & _id_fond.ToString)
            RefreshFond(CInt(podFond("ID")))
        Next
        ' Only the direct parent is reloaded, through MrezaPopuniFondove, so the parent's own
        ' parent and siblings are not touched.
        If iParent Then
            Dim r As DataRow() = _TablicaFondovi.Select("ID = " & _id_fond.ToString)
            If r.Length = 1 AndAlso Not IsDBNull(r(0)("IDFondParent")) Then MrezaPopuniFondove(CInt(r(0)("IDFondParent")))
        End If
    End Function

    ''' <summary>
    ''' Reads the finished-products store on the caller's command into _TablicaGotoviProizvodi; -1
    ''' as _id_proizvod reads every row. Values are copied by position, so the SELECT's column order
    ''' must match the table's, and the reader is closed here.
    ''' </summary>
    Private Function PopuniSkladisteGotoviProizvodi(dbKomanda As SQLiteCommand, citac As SQLiteDataReader, _id_proizvod As Integer, _id_nalog As Integer) As Object
        Dim [String] As String = "SELECT ID, Sifra, Naziv, Kolicina, Aktivan, IDMjera, IDPorez, Dodatno, Dodatni1, Dodatni2, Dodatni3, Dodatni4, Dodatni5, Dodatni6 FROM GotoviProizvodiSkladiste "
        If _id_proizvod > -1 Then
            [String] += " WHERE ID = " + _id_proizvod.ToString
        End If
        dbKomanda.CommandText = [String]
        citac = dbKomanda.ExecuteReader()
        With citac
            Do While .Read
                Dim Red As DataRow = Nothing
                ' A row is looked up only when one ID was asked for, and its values are then
                ' overwritten in place; a full read always appends, so it expects an empty table.
                If _id_proizvod > -1 AndAlso _TablicaGotoviProizvodi.Select("Id = " + _id_proizvod.ToString).Length = 1 Then
                    Red = _TablicaGotoviProizvodi.Select("Id = " + _id_proizvod.ToString)(0)
                End If
                Dim novi As Boolean = Red Is Nothing
                If novi Then Red = _TablicaGotoviProizvodi.NewRow
                For i = 0 To .FieldCount - 1
                    Red.Item(i) = .Item(i)
                Next
                If novi Then _TablicaGotoviProizvodi.Rows.Add(Red)
            Loop
            .Close()
        End With
    End Function

    ''' <summary>Drops a row that another workstation deleted, without writing to the database.</summary>
    Public Function MrezaObrisiRedak(_id As Integer, tablica As DataTable) As Boolean
        ' Matches on the table's ID column; False tells the caller that nothing was there to drop.
        Dim redovi As DataRow() = tablica.Select("ID = " & _id.ToString)
        If redovi.Length = 0 Then Return False
        ' Raised around the removals as the loads do, and lowered in Finally even if a removal
        ' throws.
        _Popunjavam = True
        Try
            For Each r In redovi
                tablica.Rows.Remove(r)
            Next
        Finally
            _Popunjavam = False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads a template that another workstation changed, from the languages database, into the
    ''' program's template: 0 order, 1 offer, 2 delivery note, 3 invoice.
    ''' </summary>
    Public Function UcitajPredlozak(_vrsta As Integer, _id As Integer) As Boolean
        ' False on each way out without a loaded template: no template store, a failed read
        ' (logged), an empty text, a kind other than 0 to 3, or no template object for that kind;
        ' otherwise UcitajOpcije's result is returned.
        If bPredlosci Is Nothing Then Return False
        Dim xml As String
        Try
            xml = bPredlosci.DajPredlozak(_id)
        Catch ex As Exception
            If bLogger IsNot Nothing Then bLogger.Error(ex, "Učitavanje predloška {ID}", _id)
            Return False
        End Try
        If String.IsNullOrEmpty(xml) Then Return False
        Select Case _vrsta
            Case 0 : Return bPredlozakNarudzbenica IsNot Nothing AndAlso bPredlozakNarudzbenica.UcitajOpcije(xml, False)
            Case 1 : Return bPredlozakPonuda IsNot Nothing AndAlso bPredlozakPonuda.UcitajOpcije(xml, False)
            Case 2 : Return bPredlozakOtpremnica IsNot Nothing AndAlso bPredlozakOtpremnica.UcitajOpcije(xml, False)
            Case 3 : Return bPredlozakFaktura IsNot Nothing AndAlso bPredlozakFaktura.UcitajOpcije(xml, False)
        End Select
        Return False
    End Function
#End Region

#Region "Dohvat"
    Private Function Skalar(sql As String, ParamArray parametri() As Object) As Object
        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            db.Open()
            Using cmd As New SQLiteCommand(sql, db)
                For i = 0 To parametri.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i.ToString, parametri(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Function DajPartnerNaziv(_id_partner As Integer) As String
        ' The look-ups on loaded tables answer from memory, not from the database, and give an
        ' empty or zero value unless exactly one row has the ID.
        Dim r As DataRow() = _TablaPartneri.Select("ID = " & _id_partner.ToString)
        If r.Length = 1 Then Return r(0)("Naziv").ToString
        Return String.Empty
    End Function

    Public Function DajPorezStopa(_id_porez As Integer) As Decimal
        Dim r As DataRow() = _TablaPorezi.Select("ID = " & _id_porez.ToString)
        If r.Length = 1 Then Return CDec(r(0)("StopaUkupno"))
        Return 0D
    End Function

    Public Function DajPorezNaziv(_id_porez As Integer) As String
        Dim r As DataRow() = _TablaPorezi.Select("ID = " & _id_porez.ToString)
        If r.Length = 1 Then Return r(0)("Naziv").ToString
        Return String.Empty
    End Function

    ''' <summary>The tax marked Osnovni; the first tax where none is marked, -1 where there is none.</summary>
    Public Function DajOsnovniIDPorez() As Integer
        ' Example: taxes 1, 2 and 3 with only 2 marked Osnovni give 2; with none marked the first
        ' row in table order is taken.
        Dim r As DataRow() = _TablaPorezi.Select("Osnovni = 1")
        If r.Length > 0 Then Return CInt(r(0)("ID"))
        If _TablaPorezi.Rows.Count > 0 Then Return CInt(_TablaPorezi.Rows(0)("ID"))
        Return -1
    End Function

    ''' <summary>The first warehouse (the lowest ID); 0 when there is none.</summary>
    Public Function DajIDOsnovnoSkladiste() As Integer
        ' Sorting by ID makes the choice independent of row order; warehouses with negative IDs
        ' are never chosen.
        Dim r As DataRow() = _TablicaSkladista.Select("ID > -1", "ID")
        If r.Length > 0 Then Return CInt(r(0)("ID"))
        Return 0
    End Function

    Public Function Operater_DajOIB(_id_operater As Integer) As String
        Dim r As DataRow() = _TablicaDostavljaci.Select("ID = " & _id_operater.ToString)
        If r.Length = 1 Then Return r(0)("OIB").ToString
        Return String.Empty
    End Function

    ''' <summary>An operator may be deleted when no document and no delivery names it.</summary>
    Public Function MozeBrisanjeDostavljaca(_id_operater As Integer) As Boolean
        Try
            ' One scalar adds five counts, e.g. 0 invoices + 2 retail invoices + 0 + 0 + 0 = 2,
            ' and any total above 0 refuses the deletion.
            Dim broj As Object = Skalar("SELECT (SELECT COUNT(*) FROM Fakture WHERE IDOperater = @p0) + (SELECT COUNT(*) FROM FaktureMalo WHERE IDOperater = @p0) + " &
                                        "(SELECT COUNT(*) FROM UFakture WHERE IDOperater = @p0) + (SELECT COUNT(*) FROM Dostavnice WHERE IDDostavljac = @p0) + " &
                                        "(SELECT COUNT(*) FROM DostavniceMalo WHERE IDDostavljac = @p0)", _id_operater)
            Return CInt(broj) = 0
        Catch ex As Exception
            ' A failed check answers False, so an error never allows the operator to be deleted.
            If bLogger IsNot Nothing Then bLogger.Error(ex, "Provjera brisanja operatera")
            Return False
        End Try
    End Function

    ''' <summary>The article's (artikal 1) or service's classification code; a grouped product has none.</summary>
    Public Function DajKPD2025(_artikal As Integer, _id As Integer) As String
        ' Artikal 1 reads articles, 0 services, 2 products; any other value, or an ID not in the
        ' loaded table, gives an empty code.
        Dim tablica As DataTable = Nothing
        Select Case _artikal
            Case 1 : tablica = _TablaArtikli
            Case 0 : tablica = _TablaUsluge
            Case 2 : tablica = _TablicaNormativiPravi
        End Select
        If tablica Is Nothing Then Return String.Empty
        Dim r As DataRow() = tablica.Select("ID = " & _id.ToString)
        If r.Length = 1 Then Return r(0)("KPD2025").ToString
        Return String.Empty
    End Function

    ''' <summary>A product's purchase value: its articles' purchase prices times their quantities.</summary>
    Public Function DajNabavnuVrijednostPraviNormativ(_id_normativ As Integer) As Decimal
        ' Compute sums over the lines whose IDArtikal holds the product's ID; with no lines the
        ' sum is DBNull, which becomes 0.
        Dim vrijednost As Object = _TablicaNormativiPraviArtikli.Compute("SUM(Nabava)", "IDArtikal = " & _id_normativ.ToString)
        If IsDBNull(vrijednost) Then Return 0D
        Return CDec(vrijednost)
    End Function

    ''' <summary>The article's last purchase (supplier's delivery note up to the date): price, discounts, purchase price and tax.</summary>
    Public Function DajArtikalNabavaParametri(_id_artikal As Integer, _Datum As Date, ByRef KupovnaCijena As Decimal, ByRef PopustPosto As Decimal, ByRef Popust As Decimal,
                                              ByRef Skonto As Decimal, ByRef NabavnaCijena As Decimal, ByRef TBPNabava As Integer) As Boolean
        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                db.Open()
                ' The latest delivery up to and including the date wins; the line ID breaks ties
                ' between lines of the same date, so the later-entered line counts.
                Using cmd As New SQLiteCommand("SELECT a.Kupovna, a.RabatPosto, a.Rabat, a.Skonto, a.NabCijena, a.TBPNabava FROM DostavniceDobavljacaArtikli a " &
                                               "JOIN DostavniceDobavljaca d ON d.ID = a.IDDostavnica WHERE a.IDArtikal = @ID AND d.Datum <= @Datum ORDER BY d.Datum DESC, a.ID DESC LIMIT 1", db)
                    cmd.Parameters.AddWithValue("@ID", _id_artikal)
                    cmd.Parameters.AddWithValue("@Datum", _Datum)
                    Using citac = cmd.ExecuteReader()
                        ' False when the article was never delivered up to that date; the ByRef
                        ' values are then left as the caller passed them.
                        If Not citac.Read Then Return False
                        KupovnaCijena = If(citac.IsDBNull(0), 0D, CDec(citac(0)))
                        PopustPosto = If(citac.IsDBNull(1), 0D, CDec(citac(1)))
                        Popust = If(citac.IsDBNull(2), 0D, CDec(citac(2)))
                        Skonto = If(citac.IsDBNull(3), 0D, CDec(citac(3)))
                        NabavnaCijena = If(citac.IsDBNull(4), 0D, CDec(citac(4)))
                        ' NULL price fields become 0 and a missing tax -1, the same defaults the
                        ' article load uses.
                        TBPNabava = If(citac.IsDBNull(5), -1, CInt(citac(5)))
                        Return True
                    End Using
                End Using
            Catch ex As Exception
                If bLogger IsNot Nothing Then bLogger.Error(ex, "Nabavni parametri artikla")
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Whether the partner has its own prices for any of these articles, services or products.</summary>
    Public Function ImaPopustiPartner(_id_partner As Integer, Artikli As Integer(), Usluge As Integer(), Normativi As Integer()) As Boolean
        ' Starting from SELECT 0 keeps the SQL valid when every list is empty or Nothing; the
        ' answer is then False without any price table being read.
        Dim sql As String = "SELECT 0"
        If Artikli IsNot Nothing AndAlso Artikli.Length > 0 Then sql &= " + (SELECT COUNT(*) FROM ArtikliCjenici WHERE IDPartner = @p0 AND IDArtikal IN " & DajIndexiSqlIn(Artikli) & ")"
        If Usluge IsNot Nothing AndAlso Usluge.Length > 0 Then sql &= " + (SELECT COUNT(*) FROM UslugeCjenici WHERE IDPartner = @p0 AND IDUsluga IN " & DajIndexiSqlIn(Usluge) & ")"
        If Normativi IsNot Nothing AndAlso Normativi.Length > 0 Then sql &= " + (SELECT COUNT(*) FROM NormativiPraviCjenici WHERE IDPartner = @p0 AND IDNormativ IN " & DajIndexiSqlIn(Normativi) & ")"
        Return CInt(Skalar(sql, _id_partner)) > 0
    End Function

    ''' <summary>Writes the lines' extra fields (Dodatno1..Dodatno10) into the given table, keyed by the line's ID, on the caller's transaction.</summary>
    Public Function SpremiArtikalDodatno(cmd As SQLiteCommand, NazivTablice As String, Tablica As DataTable, NazivIDKolone As String) As Boolean
        Dim stupci As New List(Of String)
        For i As Integer = 1 To 10
            If Tablica.Columns.Contains("Dodatno" & i.ToString) Then stupci.Add("Dodatno" & i.ToString)
        Next
        ' Only the Dodatno columns the table really has are written; with none the command is left
        ' untouched and the call counts as done.
        If stupci.Count = 0 Then Return True
        ' One statement serves all rows, e.g. "REPLACE INTO T (ID, Dodatno1, Dodatno3) VALUES
        ' (@ID, @Dodatno1, @Dodatno3)" when just those two columns exist; the table name goes in
        ' as text.
        cmd.CommandText = "REPLACE INTO " & NazivTablice & " (ID, " & String.Join(", ", stupci) & ") VALUES (@ID, @" & String.Join(", @", stupci) & ")"
        For Each red As DataRow In Tablica.Rows
            ' A deleted row's current values can no longer be read, so it is skipped rather than
            ' written.
            If red.RowState = DataRowState.Deleted Then Continue For
            ' Cleared before each row so the names bind afresh, and once more at the end so the
            ' caller's command carries no leftover parameters into its next statement.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", red(NazivIDKolone))
            For Each s In stupci
                cmd.Parameters.AddWithValue("@" & s, IsStringDbNullOrEmptyString(red(s)))
            Next
            cmd.ExecuteNonQuery()
        Next
        cmd.Parameters.Clear()
        Return True
    End Function

    ''' <summary>
    ''' What a product line of a document (its line ID) is made of, as "Naziv xKolicina" joined by
    ''' commas: vrsta 3 wholesale and 4 retail invoices, 5 and 6 the delivery notes. It runs on the
    ''' caller's connection and leaves the caller's command as it is.
    ''' </summary>
    Public Function PrintanjeNormativSastavnica(_vrsta As Integer, _id As Integer, cmd As SQLiteCommand) As String
        Dim tablica, stupac As String
        Select Case _vrsta
            Case 3 : tablica = "FakturaNormativ" : stupac = "IDFakturaArtikli"
            Case 4 : tablica = "FakturaMaloNormativ" : stupac = "IDFakturaArtikli"
            Case 6 : tablica = "DostavnicaMaloNormativ" : stupac = "IDDostavnicaArtikli"
            ' 5 and any other value fall to the wholesale delivery notes.
            Case Else : tablica = "DostavnicaNormativ" : stupac = "IDDostavnicaArtikli"
        End Select
        Dim sb As New Text.StringBuilder
        Using upit As New SQLiteCommand("SELECT IFNULL(a.Naziv, u.Naziv) AS Naziv, n.Kolicina FROM " & tablica & " n LEFT JOIN Artikli a ON n.Artikal = 1 AND a.ID = n.IDArtikal " &
                                        "LEFT JOIN Usluge u ON n.Artikal <> 1 AND u.ID = n.IDArtikal WHERE n." & stupac & " = @ID ORDER BY n.rbr", cmd.Connection, cmd.Transaction)
            upit.Parameters.AddWithValue("@ID", _id)
            Using citac = upit.ExecuteReader()
                Do While citac.Read
                    If sb.Length > 0 Then sb.Append(", ")
                    ' Lines come in rbr order, e.g. "Vijak x2.00, Matica x4.00"; FormatNumber
                    ' follows the current regional settings, so the decimal separator may be a
                    ' comma.
                    sb.Append(citac("Naziv").ToString & " x" & FormatNumber(citac("Kolicina"), 2))
                Loop
            End Using
        End Using
        Return sb.ToString
    End Function

    Public Function FondDajImeZaKombo(_id_fond As Integer) As String
        Dim r As DataRow() = _TablicaFondovi.Select("ID = " & _id_fond.ToString)
        If r.Length = 1 Then Return r(0)("Naziv").ToString
        Return String.Empty
    End Function

    ''' <summary>The fund's name led by its parents' names: "Parent / Fund".</summary>
    Public Function DajImeParentFond(_id_fond As Integer, _naziv As String) As String
        Dim r As DataRow() = _TablicaFondovi.Select("ID = " & _id_fond.ToString)
        If r.Length <> 1 Then Return _naziv
        _naziv = If(_naziv.Length > 0, r(0)("Naziv").ToString & " / " & _naziv, r(0)("Naziv").ToString)
        ' Climbs one level per call, putting each parent's name in front: fund C under B under A
        ' gives "A / B / C". It stops at a fund without parent, at one that names itself, or at an
        ' ID not in the table, and returns the name built so far.
        If IsDBNull(r(0)("IDFondParent")) OrElse CInt(r(0)("IDFondParent")) = _id_fond Then Return _naziv
        Return DajImeParentFond(CInt(r(0)("IDFondParent")), _naziv)
    End Function

    ''' <summary>A document's number as printed (DajBrojRacuna of Module1): an invoice (_Sustav 0, retail 1) or a delivery note (2, retail 3).</summary>
    Public Function DajBrojRacuna(_id_racun As Integer, _Sustav As Integer) As String
        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            db.Open()
            ' _Sustav picks the table: below 2 Fakture, else Dostavnice, and odd values add
            ' "Malo", so 0 Fakture, 1 FaktureMalo, 2 Dostavnice, 3 DostavniceMalo.
            Using cmd As New SQLiteCommand("SELECT Broj, Datum, BrojDodatno FROM " & If(_Sustav < 2, "Fakture", "Dostavnice") & If(_Sustav Mod 2 = 1, "Malo", "") & " WHERE ID = @ID", db)
                cmd.Parameters.AddWithValue("@ID", _id_racun)
                Using citac = cmd.ExecuteReader()
                    If Not citac.Read Then Return String.Empty
                    ' The number is always formatted as TipFakture.R, whichever table it came
                    ' from; no row with the ID gives an empty string.
                    Return Module1.DajBrojRacuna(TipFakture.R, CInt(citac("Broj")), CDate(citac("Datum")), citac("BrojDodatno").ToString)
                End Using
            End Using
        End Using
    End Function
#End Region

#Region "Valute"
    ''' <summary>A column of the currency whose column naziv holds vrijednost (e.g. "Id", "2", "Oznaka"); empty when none does.</summary>
    Public Function DajParametarValute(naziv As String, vrijednost As String, parametar As String) As String
        For Each r As DataRow In _TablicaValute.Rows
            ' With Option Compare Text this comparison ignores case, so "EUR" also matches "eur";
            ' the first matching row in table order wins.
            If r(naziv).ToString = vrijednost Then Return r(parametar).ToString
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' A column of the base currency on that date: the old currency (Stara) before 2023 where the
    ''' list holds one, else the currency marked Osnovna.
    ''' </summary>
    Public Function DajParametarOsnovneValute(parametar As String, Optional datum As Date = Nothing) As String
        ' A date left out is Nothing (Date.MinValue) and skips this branch, so without a date the
        ' Osnovna currency is given; 10 May 2022 with a Stara row gives the old currency.
        If datum <> Nothing AndAlso datum.Year < 2023 Then
            Dim stara As DataRow() = _TablicaValute.Select("Stara = 1")
            If stara.Length > 0 Then Return stara(0)(parametar).ToString
        End If
        Dim r As DataRow() = _TablicaValute.Select("Osnovna = 1")
        If r.Length > 0 Then Return r(0)(parametar).ToString
        Return String.Empty
    End Function

    Public Function IDOsnovneValute() As Integer
        ' Passes today's date, so the old currency is chosen only while the clock reads a year
        ' before 2023; no base currency at all gives -1.
        Dim id As String = DajParametarOsnovneValute("ID", Now)
        If id.Length = 0 Then Return -1
        Return CInt(id)
    End Function

    Public Function ValutaJeManjaOdOSnovne(_id_valuta As Integer) As Boolean
        ' True only when the column reads exactly "1"; an unknown currency gives an empty string
        ' and so False.
        Return DajParametarValute("ID", _id_valuta.ToString, "JeManjaOdOsnovne") = "1"
    End Function

    ''' <summary>"Ukupno" with the base currency's mark of the document's date, e.g. "Ukupno (€)".</summary>
    Public Function ValutaUkupnoString(datum As Date) As String
        Return "Ukupno (" & DajParametarOsnovneValute("Oznaka", datum) & ")"
    End Function

    ''' <summary>The currency's word for the whole amount: the 2-4 form (NazivIspisMnozina) or the other (NazivIspis).</summary>
    Public Function DajNazivIspisValuta(_id_valuta As Integer, mnozina As Boolean) As String
        Return DajParametarValute("ID", _id_valuta.ToString, If(mnozina, "NazivIspisMnozina", "NazivIspis"))
    End Function

    Public Function DajPodNazivIspisValuta(_id_valuta As Integer, mnozina As Boolean) As String
        Return DajParametarValute("ID", _id_valuta.ToString, If(mnozina, "PodNazivIspisMnozina", "PodNazivIspis"))
    End Function

    ''' <summary>The currency's rate on the date: the latest entry of the list up to it; 1 for 1 when there is none.</summary>
    Public Function TraziTecaj(_id_valuta As Integer, _datum As Date, ByRef Tecaj As Decimal, ByRef Jedinica As Decimal) As Boolean
        ' Set before the query so that, when no rate exists, the caller still gets 1 for 1 while
        ' the result says False.
        Tecaj = 1D
        Jedinica = 1D
        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            db.Open()
            ' Takes the latest rate on or before the date; a rate dated later never applies.
            Using cmd As New SQLiteCommand("SELECT Iznos, Jedinica FROM Tecaj WHERE IDValuta = @IDValuta AND Datum <= @Datum ORDER BY Datum DESC LIMIT 1", db)
                cmd.Parameters.AddWithValue("@IDValuta", _id_valuta)
                cmd.Parameters.AddWithValue("@Datum", _datum.Date)
                Using citac = cmd.ExecuteReader()
                    If Not citac.Read Then Return False
                    Tecaj = CDec(citac(0))
                    Jedinica = CDec(citac(1))
                    Return True
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Stores the rate a foreign document was written with when the list has none for that currency and day.</summary>
    Public Function provjeriTecaj(_datum As Date, _id_valuta As Integer, _Jedinica As Decimal, _Tecaj As Decimal) As Boolean
        ' Nothing is stored for a negative currency ID or for today's base currency.
        If _id_valuta < 0 OrElse _id_valuta = IDOsnovneValute() Then Return False
        Using db As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            db.Open()
            ' date() on both sides compares days only, which keeps one rate per currency and day:
            ' a second call for the same day returns False and stores nothing.
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM Tecaj WHERE IDValuta = @IDValuta AND date(Datum) = date(@Datum)", db)
                cmd.Parameters.AddWithValue("@IDValuta", _id_valuta)
                cmd.Parameters.AddWithValue("@Datum", _datum.Date)
                If CInt(cmd.ExecuteScalar()) > 0 Then Return False
                ' The new ID is the highest so far plus one, 0 for an empty table, computed inside
                ' the INSERT itself.
                cmd.CommandText = "INSERT INTO Tecaj (ID, IDValuta, Datum, Jedinica, Iznos) VALUES ((SELECT IFNULL(MAX(ID), -1) + 1 FROM Tecaj), @IDValuta, @Datum, @Jedinica, @Iznos)"
                ' @IDValuta and @Datum stay bound from the count, so only the two new values are
                ' added.
                cmd.Parameters.AddWithValue("@Jedinica", _Jedinica)
                cmd.Parameters.AddWithValue("@Iznos", _Tecaj)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The open rate view is refilled only when it shows this currency.
        If bTecaj IsNot Nothing AndAlso bTecaj.OdabranaValuta = _id_valuta Then bTecaj.Popuni()
        Return True
    End Function
#End Region

#Region "INotifyPropertyChanged, IDisposable"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Only the tables are disposed; the loop skips any never made, and kGlavna is
                ' cleared only while it still points at this instance, so a newer Glavna stays
                ' registered.
                For Each t As DataTable In {_TablaArtikli, _TablaUsluge, _TablaPartneri, _TablaPorezi, _TablaGrupe, _TablaMjere, _tablaZiro, _TablaToDo,
                                            _TablicaValute, _TablicaNacinPlacanja, _TablicaNormativiGrupe, _TablicaNormativiGrupeArtikli, _TablicaNormativiPravi,
                                            _TablicaNormativiPraviArtikli, _TablicaFondovi, _TablicaDostavljaci, _TablicaGotoviProizvodi, _TablicaGrupePartnera,
                                            _TablicaSkladista, _TablicaVozila, _TablicaSifraNamjenePlacanje, _TablaBankeVBDI, _TablicaVrstaPartnera}
                    If t IsNot Nothing Then t.Dispose()
                Next
                If kGlavna Is Me Then kGlavna = Nothing
            End If
        End If
        ' Set even when called without disposing, so every later call does nothing.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' An explicit Dispose leaves nothing for a finalizer to do.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
