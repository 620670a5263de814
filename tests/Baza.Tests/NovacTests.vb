''' <summary>
''' Money besides invoices: a fund's deposits and withdrawals (a deposit split into a sub-fund),
''' the cash book's totals, and the documents offered for a bank statement line.
''' </summary>
Public Class NovacTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own TestBaza, and the
    ''' constructor prepares partnerID in it.
    ''' </summary>
    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The globals kFondoviPrometi and kBankeIzvodi are cleared before the database is
        ' disposed, so an instance set up against this database does not carry into the next test.
        kFondoviPrometi = Nothing
        kBankeIzvodi = Nothing
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub Fond_UplataIIsplata()
        ' Fund 6 takes 40 percent and has fund 1 as parent. MrezaPopuniFondove(6) loads it into
        ' kGlavna.TablicaFondovi, where the last assertion looks for it: a 100 deposit split at 40
        ' percent gives 40.
        baza.Izvrsi("INSERT INTO Fondovi (ID, Naziv, Posto, IDFondParent, RbrFondParent) VALUES (6, 'Pričuva', 40, 1, 0)")
        kGlavna.MrezaPopuniFondove(6)
        Dim fond As New FondoviPrometi
        fond.SelektiraniFond = 1
        ' This deposit passes True as its last argument, unlike the deposit in the next test, and
        ' the sub-fund's share is checked at the end.
        Assert.True(fond.DodajUplatuIsplatu(Now, 100D, "Polog", True, True))
        Assert.True(fond.DodajUplatuIsplatu(Now, 30D, "Trošak", False, False))

        ' The withdrawal is stored as a negative amount, so the fund's sum is 100 + (-30) = 70,
        ' and TablicaPrometi lists the two rows in the order they were added.
        Assert.Equal(70D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM FondoviPrometi WHERE IDFond = 1")))
        Assert.Equal({100D, -30D}, fond.TablicaPrometi.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Iznos"))).ToArray())
        ' The split deposit's share shows in the sub-fund's sums at once.
        Assert.Equal(40D, CDec(kGlavna.TablicaFondovi.Select("ID = 6").Single()("Uplata")))
    End Sub

    <Fact>
    Public Sub Fond_PrikazIsplataIPrazanOdabirVrsta()
        Dim fond As New FondoviPrometi
        fond.SelektiraniFond = 1
        Assert.True(fond.DodajUplatuIsplatu(Now, 100D, "Polog", True, False))
        Assert.True(fond.DodajUplatuIsplatu(Now, 30D, "Trošak", False, False))
        ' The payouts view lists the payouts only.
        fond.VrstaDokument = 1
        Assert.Equal({-30D}, fond.TablicaPrometi.Select(fond.FilterString()).Select(Function(r) CDec(r("Iznos"))).ToArray())
        ' With no kind chosen the view is empty.
        fond.FilterVrstaDokumentIzlazni = False : fond.FilterVrstaDokumentUlazni = False : fond.FilterVrstaDokumentSlobodniUnos = False
        Assert.Empty(fond.TablicaPrometi.Select(fond.FilterString()))
    End Sub

    <Fact>
    Public Sub Blagajna_ZbrajaUplateIIsplateIStanje()
        ' The register opens on 1 January of the current year with 50, so both transactions dated
        ' now fall after it.
        baza.Izvrsi("INSERT INTO Blagajna (ID, Naziv, DatumOtvoren, PocetnoStanje, IDValuta) VALUES (1, 'Glavna', @p0, 50, 0)", New Date(Now.Year, 1, 1))
        ' Vrsta 0 is counted in UplateSUM and Vrsta 1 in IsplateSUM.
        baza.Izvrsi("INSERT INTO BlagajnaPrometi (IDBlagajna, Broj, Datum, Iznos, Subjekt, Vrsta) VALUES (1, 1, @p0, 200, 'Kupac', 0), (1, 1, @p0, 80, 'Dobavljač', 1)", Now)

        Using b As New BlagajnickoPoslovanje
            b.IDOdabranaBlagajna = 1
            Assert.Equal(200D, b.UplateSUM)
            Assert.Equal(80D, b.IsplateSUM)
            ' RekapitulacijaBlagajne writes the balance to the database: 50 + 200 - 80 = 170,
            ' which is read back after the object is disposed.
            Assert.True(b.RekapitulacijaBlagajne(1))
        End Using
        Assert.Equal(170D, CDec(baza.Izvrsi("SELECT Stanje FROM Blagajna WHERE ID = 1")))
    End Sub

    <Fact>
    Public Sub Blagajna_IzvozSvakiListSvojePromete()
        ' Each of the two registers has one transaction, so a sheet that also took the other
        ' register's row would show it at row 8 or 9.
        baza.Izvrsi("INSERT INTO Blagajna (ID, Naziv, DatumOtvoren, PocetnoStanje, IDValuta) VALUES (1, 'Glavna', @p0, 0, 0), (2, 'Pomoćna', @p0, 0, 0)", New Date(Now.Year, 1, 1))
        baza.Izvrsi("INSERT INTO BlagajnaPrometi (IDBlagajna, Broj, Datum, Iznos, Subjekt, Vrsta) VALUES (1, 1, @p0, 200, 'Kupac', 0), (2, 2, @p0, 80, 'Dobavljač', 1)", Now)
        Dim datoteka As String = IO.Path.Combine(baza.Folder, "blagajne.xls")

        Using b As New BlagajnickoPoslovanje
            b.IDOdabranaBlagajna = 1
            ' ExportExcel writes one sheet per register, named after Naziv, even though only
            ' register 1 is selected.
            Assert.True(b.ExportExcel(datoteka, "", "Datum"))
            ' The selected register stays loaded.
            Assert.Equal(200D, b.UplateSUM)
        End Using
        Using f As New IO.FileStream(datoteka, IO.FileMode.Open, IO.FileAccess.Read)
            Dim knjiga As New NPOI.HSSF.UserModel.HSSFWorkbook(f)
            ' Each sheet lists its own register's transaction only (data start at row 8).
            Assert.Equal("Kupac", knjiga.GetSheet("Glavna").GetRow(8).GetCell(3).StringCellValue)
            Assert.Equal("Dobavljač", knjiga.GetSheet("Pomoćna").GetRow(8).GetCell(3).StringCellValue)
            ' Register 2 has a single transaction, so no row follows row 8 on its sheet.
            Assert.Null(knjiga.GetSheet("Pomoćna").GetRow(9))
        End Using
    End Sub

    <Fact>
    Public Sub Blagajna_IzvjestajPrometUPonoćPrvogDanaBrojiSamoURazdoblju()
        baza.Izvrsi("INSERT INTO Blagajna (ID, Naziv, DatumOtvoren, PocetnoStanje, IDValuta) VALUES (1, 'Glavna', @p0, 0, 0)", New Date(2024, 1, 1))
        ' The deposit is dated exactly at midnight on 1 March, the first day of the period set
        ' below.
        baza.Izvrsi("INSERT INTO BlagajnaPrometi (IDBlagajna, Broj, Datum, Iznos, Subjekt, Vrsta) VALUES (1, 1, @p0, 200, 'Kupac', 0)", New Date(2024, 3, 1))
        Dim datoteka As String = IO.Path.Combine(baza.Folder, "blagajna.xls")

        Using b As New BlagajnickoPoslovanje
            b.IDOdabranaBlagajna = 1
            b.DatumOd = New Date(2024, 3, 1) : b.DatumDo = New Date(2024, 3, 31)
            Assert.True(b.ExportExcel(datoteka, "", "Datum"))
        End Using
        Using f As New IO.FileStream(datoteka, IO.FileMode.Open, IO.FileAccess.Read)
            Dim list = New NPOI.HSSF.UserModel.HSSFWorkbook(f).GetSheet("Glavna")
            ' The deposit at midnight of the first day is in the period, not in the previous balance.
            Assert.Equal({0R, 200R, 0R, 200R}, {2, 3, 4, 5}.Select(Function(r) list.GetRow(r).GetCell(3).NumericCellValue).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub IzvodBanke_NudiNeplaceneRacuneOsimVecVezanih()
        Dim ids As New List(Of Integer)
        For i = 1 To 2
            ' Two invoices are saved for the same partner, each with one service from DodajUslugu,
            ' and their IDs are kept in order.
            Using f As New NovaFaktura(0, 1, 0)
                f.Partner = partnerID
                DodajUslugu(f.Tablica, i)
                Assert.True(f.SpremiFakturu(New Integer(10) {}))
                ids.Add(f.IDFakture)
            End Using
        Next
        kBankeIzvodi = New BankaIzvodi
        ' Putting the first invoice in IgnorirajIDFakture leaves only the second to be offered.
        kBankeIzvodi.IgnorirajIDFakture.Add(ids(0))

        Using odabir As New BankaIzvodiOdabirRacuna
            ' The filter keeps only invoices with a real ID, so the single match must be the
            ' second invoice.
            Dim racuni As DataRow() = odabir.TablicaRacuni.Select("Vrsta = 0 AND ID > 0")
            Assert.Equal(ids(1), CInt(racuni.Single()("ID")))
            Assert.Equal(250D, CDec(racuni.Single()("Sveukupno")))
        End Using
    End Sub

    <Fact>
    Public Sub IzvodBanke_StavkeNarudzbenice()
        ' The order is worth 60: two pieces at a purchase price of 30.
        baza.Izvrsi("INSERT INTO Narudzbenica (ID, IDPartner, Datum, Broj, Vrijednost) VALUES (1, @p0, @p1, 2, 60)", partnerID, Now)
        baza.Izvrsi("INSERT INTO NarudzbenicaArtikli (IDNarudzbenica, IDArtikal, Sifra, Naziv, Kolicina, NabCijena, rbr) VALUES (1, 9, 'A-9', 'Vijak', 2, 30, 1)")
        kBankeIzvodi = New BankaIzvodi
        Using odabir As New BankaIzvodiOdabirRacuna
            odabir.VrstaDokumenta = 7
            ' VrstaDokumenta is set before SelektiraniID. Order 1's single item is then expected
            ' in TablicaArtikli, with its NabCijena reported as Cijena.
            odabir.SelektiraniID = 1
            Dim stavka As DataRow = odabir.TablicaArtikli.Rows.Cast(Of DataRow).Single()
            ' Two at 30: price 30, amount and total 60.
            Assert.Equal({30D, 60D, 60D}, {CDec(stavka("Cijena")), CDec(stavka("Iznos")), CDec(stavka("Ukupno"))})
        End Using
    End Sub

End Class
