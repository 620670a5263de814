' Builds a stock reconciliation for every article. It copies the article list from
' kGlavna.TablaArtikli into a local table, reads each article's stock movements from the SQLite
' database and replays them into a computed quantity, which is then compared with the recorded
' stock. The constructor runs these steps in order and then drops the articles whose computed and
' recorded quantities already agree, together with their document rows. Both DataTables are shared
' state: the article table holds per-article totals and a Razlika expression column, and the
' document table holds every movement row tagged with IDArtikal. Setting OznaceniArtikal
' recomputes the bound totals for the chosen articles, PromijeniPocetnoStanje replays one article
' after its opening stock is edited, and PoravnajKolicine writes chosen computed quantities back
' to Artikli and removes those articles from the list.
Option Compare Text
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SQLite

''' <summary>
''' INotifyPropertyChanged lets bound controls refresh when one of the four decimal totals changes,
''' and IDisposable releases the two DataTables.
''' </summary>
Public Class RekapitulacijaSkladista
    Implements INotifyPropertyChanged, IDisposable
    'Property-i klase
    Property OznaceniArtikal() As Integer()
        Get
            Return _OznaceniArtikal
        End Get
        Set(ByVal value As Integer())
            _OznaceniArtikal = value
            ' Assigning recomputes the filter and the totals at once, so the article table must
            ' already be filled; Nothing or an empty array leaves the previous filter and totals
            ' unchanged.
            PromijeniOznaceniArtikal()
        End Set
    End Property
    ''' <summary>
    ''' Replacing the table rebuilds or recomputes nothing; every later method works on the new
    ''' table and needs the columns created in InicijalizirajTablice.
    ''' </summary>
    Property TablicaArtikli() As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(ByVal value As DataTable)
            _TablicaArtikli = value
        End Set
    End Property
    ''' <summary>
    ''' Each row is one stock movement for the article in IDArtikal; the one undated row per article
    ''' is its opening stock.
    ''' </summary>
    Property TablicaDokumenti() As DataTable
        Get
            Return _TablicaDokumenti
        End Get
        Set(ByVal value As DataTable)
            _TablicaDokumenti = value
        End Set
    End Property
    ''' <summary>
    ''' The four totals below raise PropertyChanged on every set, even when the value is unchanged;
    ''' within this class only PromijeniOznaceniArtikal writes them.
    ''' </summary>
    Property PocetnoStanje() As Decimal
        Get
            Return _PocetnoStanje
        End Get
        Set(ByVal value As Decimal)
            _PocetnoStanje = value
            NotifyPropertyChanged("PocetnoStanje")
        End Set
    End Property
    Property KolicinaIzracun() As Decimal
        Get
            Return _KolicinaIzracun
        End Get
        Set(ByVal value As Decimal)
            _KolicinaIzracun = value
            NotifyPropertyChanged("KolicinaIzracun")
        End Set
    End Property
    Property StanjeSkladiste() As Decimal
        Get
            Return _StanjeSkladiste
        End Get
        Set(ByVal value As Decimal)
            _StanjeSkladiste = value
            NotifyPropertyChanged("StanjeSkladiste")
        End Set
    End Property
    ''' <summary>
    ''' Computed quantity minus recorded stock, the same sign as the Razlika column: a positive
    ''' value means the documents account for more than the warehouse records.
    ''' </summary>
    Property Razlika() As Decimal
        Get
            Return _Razlika
        End Get
        Set(ByVal value As Decimal)
            _Razlika = value
            NotifyPropertyChanged("Razlika")
        End Set
    End Property
    Private _OznaceniArtikal() As Integer
    ''' <summary>
    ''' Returns the last filter built by PromijeniOznaceniArtikal. It names the IDArtikal column, so
    ''' it fits TablicaDokumenti; the article table needs it rewritten to ID, as the multi-article
    ''' sums do.
    ''' </summary>
    Property FilterString As String
        Get
            Return strFilter
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    'Varijable klase
    Private _TablicaArtikli As DataTable
    Private _TablicaDokumenti As DataTable
    Private _PocetnoStanje As Decimal
    Private _KolicinaIzracun As Decimal
    Private _StanjeSkladiste As Decimal
    Private _Razlika As Decimal
    ''' <summary>
    ''' Starts empty, so FilterString returns an empty string until articles are selected for the
    ''' first time.
    ''' </summary>
    Private strFilter As String = String.Empty

    ''' <summary>
    ''' Called from the OznaceniArtikal setter. Builds an OR filter over the selected IDs, then
    ''' fills the totals by reading one row directly for a single article or by summing the columns
    ''' for several.
    ''' </summary>
    Private Function PromijeniOznaceniArtikal() As Byte
        If Not _OznaceniArtikal Is Nothing AndAlso _OznaceniArtikal.Length > 0 Then
            Dim pojedinacniArtikal As Boolean
            ' For IDs {3, 7} the loop yields "IDArtikal = 3 OR IDArtikal = 7"; the flag only marks
            ' that the first term has been written.
            For i As Integer = 0 To _OznaceniArtikal.Length - 1
                If Not pojedinacniArtikal Then
                    strFilter = "IDArtikal = " & _OznaceniArtikal(i).ToString
                    pojedinacniArtikal = True
                Else
                    strFilter &= " OR IDArtikal = " & _OznaceniArtikal(i).ToString
                End If
            Next
            ' With one ID the article row is looked up by ID; if no row has that ID, indexing the
            ' empty result throws, so the selection must hold only IDs still present after
            ' provjeriRazlike and PoravnajKolicine shrink the table.
            If _OznaceniArtikal.Length = 1 Then
                PocetnoStanje = _TablicaArtikli.Select("ID = " & _OznaceniArtikal(0).ToString)(0)("KolicinaPocetna")
                StanjeSkladiste = _TablicaArtikli.Select("ID = " & _OznaceniArtikal(0).ToString)(0)("KolicinaSkladiste")
                KolicinaIzracun = _TablicaArtikli.Select("ID = " & _OznaceniArtikal(0).ToString)(0)("KolicinaIzracun")
                ' Uses the property values just set, matching the Razlika expression column.
                Razlika = KolicinaIzracun - StanjeSkladiste
            Else
                ' The filter is rewritten from IDArtikal to ID because the article table keys on
                ' ID, giving e.g. "KolicinaPocetna IS NOT NULL AND ID = 3 OR ID = 7", and Compute
                ' sums the matching rows.
                PocetnoStanje = _TablicaArtikli.Compute("SUM(KolicinaPocetna)", "KolicinaPocetna IS NOT NULL AND " & strFilter.Replace("IDArtikal", "ID"))
                StanjeSkladiste = _TablicaArtikli.Compute("SUM(KolicinaSkladiste)", "KolicinaSkladiste IS NOT NULL AND " & strFilter.Replace("IDArtikal", "ID"))
                KolicinaIzracun = _TablicaArtikli.Compute("SUM(KolicinaIzracun)", "KolicinaIzracun IS NOT NULL AND " & strFilter.Replace("IDArtikal", "ID"))
                Razlika = KolicinaIzracun - StanjeSkladiste
            End If
        End If
    End Function
    ''' <summary>
    ''' Creates both schemas and must run before any fill. PopuniDokumenteSviArtikli copies each
    ''' query row into the documents table by position, so the column order Datum, Broj, Kolicina,
    ''' IDArtikal must stay as it is.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("ID", GetType(Integer))
            .Add("IDSkladiste", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("KolicinaPocetna", GetType(Decimal))
            .Add("KolicinaSkladiste", GetType(Decimal))
            .Add("KolicinaIzracun", GetType(Decimal))
            ' Expression column: Naziv "Vijak" and Sifra "V10" give "Vijak (V10)".
            .Add("SifraNaziv", GetType(String), "Naziv + ' (' + Sifra + ')'")
            ' Expression column that is recomputed whenever either quantity changes. It is null
            ' while KolicinaIzracun is still null, and provjeriRazlike filters on it.
            .Add("Razlika", GetType(Decimal), "KolicinaIzracun - KolicinaSkladiste")
        End With
        _TablicaDokumenti = New DataTable("TablicaDokumenti")
        With _TablicaDokumenti.Columns
            .Add("Datum", GetType(DateTime))
            .Add("Broj", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("IDArtikal", GetType(Integer))
        End With
    End Function

    ''' <summary>
    ''' Copies every row of kGlavna.TablaArtikli, sorted by Naziv, into the article table;
    ''' KolicinaIzracun stays null until the documents are replayed. Any exception is swallowed, and
    ''' the rows added before it stay.
    ''' </summary>
    Function PopuniTabliceArtikli() As Byte
        Try
            Dim arrArtikli() As DataRow = kGlavna.TablaArtikli.Select(String.Empty, "Naziv")
            Dim novaLinija As DataRow = Nothing
            For i = 0 To arrArtikli.Length - 1
                novaLinija = _TablicaArtikli.NewRow
                novaLinija("ID") = arrArtikli(i)("ID")
                novaLinija("IDSkladiste") = arrArtikli(i)("IDSkladiste")
                novaLinija("Naziv") = arrArtikli(i)("Naziv")
                novaLinija("Sifra") = arrArtikli(i)("Sifra")
                ' A null opening stock is read as 0, as the article's journal reads it.
                novaLinija("KolicinaPocetna") = If(IsDBNull(arrArtikli(i)("PocetnoStanje")), 0D, arrArtikli(i)("PocetnoStanje"))
                ' The recorded warehouse stock that Razlika compares the computed quantity
                ' against.
                novaLinija("KolicinaSkladiste") = arrArtikli(i)("Kolicina")
                _TablicaArtikli.Rows.Add(novaLinija)
            Next
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Replays one article after its opening stock changes to mPocetnoStanje. It updates the
    ''' undated opening row when exactly one exists, runs the dated movements forward and stores the
    ''' result in KolicinaIzracun.
    ''' </summary>
    Function PromijeniPocetnoStanje(ByVal mIDArtikal As Integer, ByVal mPocetnoStanje As Decimal) As Byte
        Dim arrArtikli() As DataRow = _TablicaDokumenti.Select("IDArtikal = " & mIDArtikal.ToString & " AND Datum IS NULL")
        If arrArtikli.Length = 1 Then
            arrArtikli(0)("Kolicina") = mPocetnoStanje
        End If
        ' Dated rows are added in date order; a closed inventory sets the quantity instead.
        arrArtikli = _TablicaDokumenti.Select("IDArtikal = " & mIDArtikal.ToString & " AND Datum IS NOT NULL", "Datum")
        ' Example: an opening of 10, then +5, -3, an inventory of 8 and -2 gives 10+5-3 = 12,
        ' resets to 8, then ends at 6.
        For i As Integer = 0 To arrArtikli.Length - 1
            ' String.Contains is case-sensitive, so only descriptions with uppercase INVENTURA, as
            ' the inventory query produces them, count as inventories.
            If Not arrArtikli(i)("Broj").ToString.Contains("INVENTURA") Then
                mPocetnoStanje += CDec(arrArtikli(i)("Kolicina"))
            Else
                mPocetnoStanje = CDec(arrArtikli(i)("Kolicina"))
            End If
        Next
        ' Only the Razlika column updates here; the total properties are refreshed when
        ' OznaceniArtikal is set again.
        arrArtikli = _TablicaArtikli.Select("ID = " & mIDArtikal.ToString)
        If arrArtikli.Length = 1 Then
            arrArtikli(0)("KolicinaIzracun") = mPocetnoStanje
        End If
    End Function

    ''' <summary>
    ''' Runs the movement query once per article and builds that article's rows in a clone of the
    ''' documents table. It then replays them in date order into KolicinaIzracun and copies them
    ''' into the shared documents table.
    ''' </summary>
    Function PopuniDokumenteSviArtikli() As Byte
        Using cnMain As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            ' Any failure is shown in a message. The Finally still drops the articles without a
            ' difference, so the list shows whatever was computed up to that point.
            Try
                cnMain.Open()
                Dim cmdTemp As New SQLiteCommand("", cnMain)
                ' Each statement returns a date, a description of the form "TYPE br.<Broj> -
                ' <partner>" and a signed quantity. Supplier deliveries, incoming invoices without
                ' a linked supplier delivery and customer returns are positive; outgoing delivery
                ' notes, invoices and supplier returns are negative. Rows with storno other than 0
                ' and documents with a Rate row above 1 are left out, and invoices with a linked
                ' delivery note are skipped. Normative rows multiply the component quantity by the
                ' parent line quantity, and the last statement gives the counted quantity of
                ' closed inventories.
                Dim strSql As String = "SELECT Datum, 'DOST.DOBAV. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, Kolicina FROM DostavniceDobavljacaArtikli " &
                    "LEFT OUTER JOIN DostavniceDobavljaca ON IDDostavnica = DOstavniceDobavljaca.ID " &
                    "WHERE DostavniceDobavljacaArtikli.IDArtikal = @IDArtikal AND storno = 0 " & vbCrLf & "; " & vbCrLf &
                    "SELECT Datum, 'UL.RN. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, Kolicina FROM UFaktureArtikli " &
                    "LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID " &
                    "WHERE UFaktureArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND IDDostavnicaDobavljaca IS NULL" & vbCrLf & ";  " & vbCrLf &
                    "SELECT Datum, 'OTPREMNICA br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV "" ' || (SELECT  " &
                    " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM DostavnicaArtikli WHERE ID = DostavnicaNormativ.IDDostavnicaArtikli)) || '""' AS NAZIV, 0 - (Kolicina * (SELECT Kolicina FROM DostavnicaArtikli WHERE ID = " &
                    "DostavnicaNormativ.IDDostavnicaArtikli)) FROM DostavnicaNormativ " &
                    "LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID " &
                    "WHERE DostavnicaNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Dostavnice.ID) = 0 " & vbCrLf & ";  " & vbCrLf &
                    "SELECT Datum, 'OTPREMNICA (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV ""' || (SELECT  " &
                    " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM DostavnicaMaloArtikli WHERE ID = DostavnicaMaloNormativ.IDDostavnicaArtikli))|| '""' AS NAZIV, 0 - (Kolicina * (SELECT Kolicina FROM DostavnicaMaloArtikli WHERE ID = " &
                    "DostavnicaMaloNormativ.IDDostavnicaArtikli)) FROM DostavnicaMaloNormativ " &
                    "LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID " &
                    "WHERE DostavnicaMaloNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=DostavniceMalo.ID) = 0 " & vbCrLf & ";  " & vbCrLf &
                    "SELECT Datum, 'OTPREMNICA br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, 0 - Kolicina FROM DostavnicaArtikli " &
                    "LEFT OUTER JOIN Dostavnice ON IDDostavnica= Dostavnice.ID " &
                    "WHERE DostavnicaArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Dostavnice.ID) = 0 " &
                    "UNION " &
                    "SELECT Datum,'OTPREMNICA (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, 0- Kolicina FROM DostavnicaMaloArtikli " &
                    "LEFT OUTER JOIN DostavniceMalo ON IDDostavnica= DostavniceMalo.ID " &
                    "WHERE DostavnicaMaloArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=DostavniceMalo.ID) = 0 " & vbCrLf & ";  " & vbCrLf &
                    "SELECT Datum, 'RACUN br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV "" ' || (SELECT  " &
                    " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)) || '""' AS NAZIV, 0 - ( " &
                    "FakturaNormativ.Kolicina * (SELECT Kolicina FROM FakturaArtikli WHERE ID = FakturaNormativ.IDFakturaArtikli)) FROM FakturaNormativ " &
                    "LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " &
                    "WHERE FakturaNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Fakture.ID) = 0 AND (SELECT COUNT(*)  " &
                    "FROM Dostavnice WHERE IDFaktura = Fakture.ID) = 0 " & vbCrLf & ";  " & vbCrLf &
                    "SELECT Datum, 'RACUN (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) || ' - NORMATIV ""' || (SELECT  " &
                    " Naziv FROM NormativPravi WHERE ID = (SELECT IDArtikal FROM FakturaArtikliMalo WHERE ID = FakturaMaloNormativ.IDFakturaArtikli))|| '""' AS NAZIV, 0 - (Kolicina * (SELECT Kolicina FROM FakturaArtikliMalo WHERE ID = " &
                    "FakturaMaloNormativ.IDFakturaArtikli)) FROM FakturaMaloNormativ " &
                    "LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " &
                    "WHERE FakturaMaloNormativ.IDArtikal = @IDArtikal AND Artikal= 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=FaktureMalo.ID) = 0 AND (SELECT COUNT(*)  " &
                    "FROM DostavniceMalo WHERE IDFaktura = FaktureMalo.ID) = 0 " & vbCrLf & ";  " & vbCrLf &
                    "SELECT Datum, 'RACUN br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, 0 - Kolicina FROM FakturaArtikli " &
                    "LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " &
                    "WHERE FakturaArtikli.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 1 AND IDDokument=Fakture.ID) = 0 AND (SELECT COUNT(*) FROM Dostavnice  " &
                    "WHERE IDFaktura = Fakture.ID) = 0 " & vbCrLf & "; " & vbCrLf &
                    "SELECT Datum,'RACUN (maloprodaja) br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, 0 - Kolicina FROM FakturaArtikliMalo " &
                    "LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " &
                    "WHERE FakturaArtikliMalo.IDArtikal = @IDArtikal AND artikal = 1 AND storno = 0 AND (SELECT COUNT(*) FROM Rate WHERE Rata > 1 AND VrstaDokumenta = 2 AND IDDokument=FaktureMalo.ID) = 0 AND (SELECT COUNT(*)  " &
                    "FROM DostavniceMalo WHERE IDFaktura = FaktureMalo.ID) = 0 " & vbCrLf & "; " & vbCrLf &
                    "SELECT Datum, 'POVR. KUPCA br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, Kolicina FROM PovratKupciArtikli " &
                    "LEFT OUTER JOIN PovratKupcima ON IDPovrat = PovratKupcima.ID " &
                    "WHERE PovratKupciArtikli.IDArtikal = @IDArtikal AND storno = 0 " & vbCrLf & "; " & vbCrLf &
                    "SELECT Datum,'POVR. DOBAV. br.' || Broj || ' - ' || (SELECT Naziv FROM Partneri WHERE ID = Partner) AS NAZIV, 0 - Kolicina FROM PovratDobavljaciArtikli " &
                    "LEFT OUTER JOIN PovratDobavljacima ON IDPovrat = PovratDobavljacima.ID " &
                    "WHERE PovratDobavljaciArtikli.IDArtikal = @IDArtikal AND storno = 0 " & vbCrLf & "; " & vbCrLf &
                    "SELECT Datum,'INVENTURA br.' || Broj , KolicinaNova FROM InventureArtikli LEFT OUTER JOIN Inventure ON IDInventure = Inventure.ID WHERE InventureArtikli.IDArtikal = @IDArtikal AND Zakljucena=1 ORDER BY Datum"
                cmdTemp.CommandText = strSql
                ' One parameter, reused for every article by changing only its value.
                cmdTemp.Parameters.Add("@IDArtikal", DbType.Int32)
                Dim lin As DataRow = Nothing
                Dim linKopijaDokumentEvent As DataRow = Nothing
                For i = 0 To _TablicaArtikli.Rows.Count - 1
                    'Postavljam parametar IDArtikal
                    cmdTemp.Parameters(0).Value = CInt(_TablicaArtikli.Rows(i)("ID"))
                    'Dohvaćam početnu stanje
                    Dim decPovratak As Decimal = CDec(_TablicaArtikli.Rows(i)("KolicinaPocetna"))
                    'Kloniram tablicu dokumenti za ovaj artikal
                    Dim tempTablicaDokumenti As DataTable = _TablicaDokumenti.Clone
                    'Stvaram dokument početno stanje, najlakše ga napraviti da prva tablica ažuriranje dokumenti ima početno stanje
                    linKopijaDokumentEvent = _TablicaDokumenti.NewRow
                    ' The opening row has no Datum, which is how PromijeniPocetnoStanje finds it
                    ' later. It goes straight into the shared table and not into the clone, so the
                    ' replay loop below does not add its quantity a second time.
                    linKopijaDokumentEvent("Broj") = "Početno stanje"
                    linKopijaDokumentEvent("Kolicina") = decPovratak
                    linKopijaDokumentEvent("IDArtikal") = CInt(_TablicaArtikli.Rows(i)("ID"))
                    _TablicaDokumenti.Rows.Add(linKopijaDokumentEvent)
                    'Dodajem dokumente u table klon
                    Dim readerTemp As SQLiteDataReader = cmdTemp.ExecuteReader
                    ' Do...Loop While NextResult reads the first result set before advancing, so
                    ' every statement's rows are read.
                    Do
                        Do While readerTemp.Read()
                            lin = tempTablicaDokumenti.NewRow
                            For Z = 0 To readerTemp.FieldCount - 1
                                ' Copied by position: field 0 into Datum, the description into
                                ' Broj and the quantity into Kolicina.
                                lin(Z) = readerTemp(Z)
                            Next
                            'Dodajem next stupac - IDArtikal
                            lin("IDArtikal") = CInt(_TablicaArtikli.Rows(i)("ID"))
                            'Dodajem red u tablicu
                            tempTablicaDokumenti.Rows.Add(lin)
                        Loop
                    Loop While readerTemp.NextResult()
                    ' Closed before the next article's ExecuteReader reuses the same command.
                    readerTemp.Close()
                    readerTemp = Nothing
                    'Provjeravam jeli kolicina pocetnog stanja stvarno greska
                    Dim boolPoljeIspitivano As Boolean = False
                    ' The clone holds only this article's rows, so sorting by Datum orders just
                    ' its movements; in the SQL, only the inventory statement is sorted.
                    Dim arrLineDokument() As DataRow = tempTablicaDokumenti.Select(String.Empty, "Datum")
                    For x As Integer = 0 To arrLineDokument.Length - 1
                        lin = arrLineDokument(x)
                        'Po potrebi brišem prvi red
                        If boolPoljeIspitivano = False Then
                            'Iako mi se ovo čini kao idiotski potez dati korisniku mogućnost da pošalje račun bez razduživanja od kolicine pocetnog stanja, opet ga dajem mogućnost provjere točnosti razlikovanja
                            If linKopijaDokumentEvent("Kolicina").ToString = lin("Kolicina").ToString And (lin("Broj").ToString.Contains("UL.RN. br.") Or lin("Broj").ToString.Contains("DOST.DOBAV.")) Then
                                ' Only the earliest dated row is checked. If it is a supplier
                                ' delivery or an incoming invoice whose quantity text equals the
                                ' opening quantity, the opening row is dropped and the sum
                                ' restarts at 0; an opening of 50 and a first delivery of 50 then
                                ' give 50, not 100.
                                _TablicaDokumenti.Rows.Remove(linKopijaDokumentEvent)
                                decPovratak = 0
                            End If
                            boolPoljeIspitivano = True
                        End If
                        ' An inventory replaces both the article's opening stock and the running
                        ' total with the counted quantity: a running total of 12 and a count of 8
                        ' continue from 8.
                        If Not lin("Broj").ToString.Contains("INVENTURA") Then
                            decPovratak += CDec(lin("Kolicina"))
                        Else
                            _TablicaArtikli.Rows(i)("KolicinaPocetna") = CDec(lin("Kolicina"))
                            decPovratak = CDec(lin("Kolicina"))
                        End If
                        'Zatvaram datumske dokumente sa IDArtikal
                        lin("IDArtikal") = CInt(_TablicaArtikli.Rows(i)("ID"))
                        ' ImportRow copies the row into the shared table; the clone is discarded
                        ' after this article.
                        _TablicaDokumenti.ImportRow(lin)
                    Next
                    'Pohranjujem količinu u tablicu artikl
                    _TablicaArtikli.Rows(i)("KolicinaIzracun") = decPovratak
                Next
                cnMain.Close()
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                'Brišem sve one artikle za koje nema razlike
                provjeriRazlike()
            End Try
        End Using
    End Function

    'Funkcija poravnava unesene podatke sa stanjem zaliha
    Public Function PoravnajKolicine(ByVal mStrFilter As String, ByVal mStrSort As String) As Boolean
        ' Writes the computed quantity and the opening stock of the rows matching mStrFilter back
        ' to Artikli, one UPDATE per article and without a transaction. An empty selection returns
        ' False without opening a connection.
        Dim RowsToDeleteArtikli() As DataRow = _TablicaArtikli.Select(mStrFilter, mStrSort)
        If RowsToDeleteArtikli.Length > 0 Then
            Using cnMain As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    cnMain.Open()
                    ' kGlavna.Popunjavam stays True for the whole update and is reset in Finally.
                    kGlavna.Popunjavam = True
                    Dim cmdTemp As New SQLiteCommand("UPDATE Artikli SET Kolicina = @Kolicina, PocetnoStanje = @PocetnoStanje WHERE ID = @ID", cnMain)
                    cmdTemp.Parameters.Add(New SQLiteParameter("@Kolicina", DbType.Decimal))
                    cmdTemp.Parameters.Add(New SQLiteParameter("@PocetnoStanje", DbType.Decimal))
                    cmdTemp.Parameters.Add(New SQLiteParameter("@ID", DbType.Int32))
                    ' Walks the selected rows from last to first, removing each finished row from
                    ' the table as it goes.
                    For i = RowsToDeleteArtikli.Length - 1 To 0 Step -1
                        cmdTemp.Parameters("@Kolicina").Value = RowsToDeleteArtikli(i)("KolicinaIzracun")
                        cmdTemp.Parameters("@PocetnoStanje").Value = RowsToDeleteArtikli(i)("KolicinaPocetna")
                        cmdTemp.Parameters("@ID").Value = RowsToDeleteArtikli(i)("ID")
                        Dim mRezultat As Integer = cmdTemp.ExecuteNonQuery()
                        ' Only an article whose UPDATE hit a row has its document rows removed,
                        ' its kGlavna.TablaArtikli row updated and its row dropped from this list;
                        ' an article with no matching database row stays.
                        If mRezultat > 0 Then
                            'Obrisati sve artikle iz dokumenta koji čine mjenu sa IDArtikal = RowsToDelete(i)("ID")
                            Dim RowsToDeleteKupci() As DataRow = _TablicaDokumenti.Select("IDArtikal=" & RowsToDeleteArtikli(i)("ID").ToString)
                            For Z As Integer = RowsToDeleteKupci.Length - 1 To 0 Step -1
                                _TablicaDokumenti.Rows.Remove(RowsToDeleteKupci(Z))
                            Next
                            'ako postoji, azurirati tablicu artikli
                            RowsToDeleteKupci = kGlavna.TablaArtikli.Select("ID = " & RowsToDeleteArtikli(i)("ID").ToString)
                            If RowsToDeleteKupci.Length = 1 Then
                                RowsToDeleteKupci(0)("Kolicina") = RowsToDeleteArtikli(i)("KolicinaIzracun")
                                RowsToDeleteKupci(0)("PocetnoStanje") = RowsToDeleteArtikli(i)("KolicinaPocetna")
                            End If
                            'Na kraju obrisati red iz _TablicaArtikli
                            _TablicaArtikli.Rows.Remove(RowsToDeleteArtikli(i))
                        End If
                    Next
                    ' True only when the loop finishes. A SQLiteException shows a message and
                    ' falls through to False, while other exceptions leave the method after
                    ' Finally runs; articles written before a failure stay written and are already
                    ' gone from the list.
                    Return True
                Catch ex As SQLiteException
                    MsgBox("SQLiteException ::: " & ex.Message)
                Finally
                    ' Makes the removals final in both tables, whatever happened in the loop.
                    _TablicaArtikli.AcceptChanges()
                    _TablicaDokumenti.AcceptChanges()
                    kGlavna.Popunjavam = False
                End Try
            End Using
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes every article whose Razlika is 0, together with its document rows. Rows whose
    ''' Razlika is null, such as articles not reached after a query failure, do not match and stay.
    ''' Exceptions are swallowed, and AcceptChanges always runs.
    ''' </summary>
    Private Function provjeriRazlike() As Byte
        Try
            Dim rowRazlikeZero() As DataRow = _TablicaArtikli.Select("Razlika = 0")
            If rowRazlikeZero.Length > 0 Then
                For i = rowRazlikeZero.Length - 1 To 0 Step -1
                    Dim rowFilter() As DataRow = _TablicaDokumenti.Select("IDArtikal = " & rowRazlikeZero(i)("ID").ToString)
                    If rowFilter.Length > 0 Then
                        For z As Integer = rowFilter.Length - 1 To 0 Step -1
                            _TablicaDokumenti.Rows.Remove(rowFilter(z))
                        Next
                    End If
                    _TablicaArtikli.Rows.Remove(rowRazlikeZero(i))
                Next
            End If
        Catch ex As Exception
        Finally
            _TablicaArtikli.AcceptChanges
            _TablicaDokumenti.AcceptChanges
        End Try
    End Function

    ''' <summary>
    ''' Order matters: the schemas must exist before filling, and the articles must be loaded before
    ''' the per-article document query runs. Construction therefore reads the database and can show
    ''' a message box.
    ''' </summary>
    Public Sub New()
        'Inicijalizira naslove tablica
        InicijalizirajTablice()
        
        'Popunjavam artikle
        PopuniTabliceArtikli()

        'Popunjavam Dokumenti sa zatvorenih datuma za sve artikle prilikom inicijalizacije klase
        PopuniDokumenteSviArtikli()
    End Sub

    Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given property name; only the four total setters call it.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposes both tables once; later calls do nothing, and exceptions during disposal are
        ' swallowed.
        If Not disposedValue Then
            Try
                If Not _TablicaArtikli Is Nothing Then
                    _TablicaArtikli.Dispose()
                End If
                If Not _TablicaDokumenti Is Nothing Then
                    _TablicaDokumenti.Dispose()
                End If
            Catch ex As Exception

            End Try
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
