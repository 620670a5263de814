''' <summary>The euro conversion of prices (EuroConversion): kuna and euro at the fixed rate 7.5345, and the saved change.</summary>
Public Class EuroTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own database with the
    ''' partner, service 7 and article 9 from PripremiPodatke, released in Dispose.
    ''' </summary>
    Private ReadOnly baza As New TestBaza

    Public Sub New()
        PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub CijenaUEurima_PreracunavaKuneISprema()
        Dim euro As New EuroConversion
        Dim red As DataRow = euro.TablaSkladiste.Select("Id = 9").Single()
        ' Article 9 costs 20 kn, and 20 / 7.5345 = 2.6544… is shown rounded to 2.65.
        Assert.Equal(2.65D, CDec(red("CijenaEUR")))

        euro.EditRobaId = 9
        euro.EditRobaFocus = Tipovi.Class1.EUREditFocus.EUR
        euro.EditRobaEurCijena = 10D
        ' Editing in euros with the EUR focus derives the kuna price: 10 × 7.5345 = 75.345,
        ' rounded to 75.35.
        Assert.Equal(75.35D, euro.EditRobaCijena.Value)
        Assert.Null(euro.EditRobaMalCijena)

        ' The test writes the edited prices into the grid row and marks it edited before asserting
        ' CanSaveChanges and saving.
        red("CijenaKN") = euro.EditRobaCijena.Value
        red("CijenaEUR") = euro.EditRobaEurCijena.Value
        red("Editiran") = 1
        Assert.True(euro.CanSaveChanges)
        Assert.True(euro.SpremiPromjeneBaze())

        ' Saving updates both the Artikli table and the loaded kGlavna copy.
        Assert.Equal(75.35D, CDec(baza.Izvrsi("SELECT Cijena FROM Artikli WHERE ID = 9")))
        Assert.Equal(75.35D, CDec(kGlavna.TablaArtikli.Select("ID = 9").Single()("Cijena")))
    End Sub

    <Fact>
    Public Sub Snimka_UcitavaUredjeneCijene()
        Dim datoteka As String = IO.Path.Combine(baza.Folder, "snimka.xml")
        Dim prva As New EuroConversion
        Dim red As DataRow = prva.TablaSkladiste.Select("Id = 9").Single()
        red("CijenaEUR") = 10D
        red("Editiran") = 1
        ' The snapshot is loaded into a second, fresh EuroConversion, which must keep the row's
        ' edited flag and its 10 euro price.
        Assert.True(prva.SaveSnapshot(datoteka))

        Dim druga As New EuroConversion
        Assert.True(druga.LoadSnapshot(datoteka))
        Assert.Equal(10D, CDec(druga.TablaSkladiste.Select("Id = 9 AND Editiran = 1").Single()("CijenaEUR")))
        Assert.True(druga.CanSaveChanges)
    End Sub

    <Fact>
    Public Sub Normativ_StavkeNoseCijeneArtiklaIUsluge()
        baza.Izvrsi("INSERT INTO NormativPravi (ID, Sifra, Naziv, IDPorez, IDMjera, Cijena) VALUES (3, 'N3', 'Komplet', 0, 0, 200)")
        ' Normative 3 holds article 9 twice (Artikal = 1) and service 7 once (Artikal = 0),
        ' ordered by rbr.
        baza.Izvrsi("INSERT INTO NormativPraviArtikli (IDNormativ, IDArtikal, Artikal, Kolicina, rbr) VALUES (3, 9, 1, 2, 1), (3, 7, 0, 1, 2)")
        Dim euro As New EuroConversion
        euro.SelektiraniNormativId = 3
        Dim stavke As DataRow() = euro.TablaNormativiArtikli.Select("", "rbr")
        Assert.Equal(2, stavke.Length)
        ' Article line: sale 2 × 20 = 40 and purchase 2 × 10 = 20, from the article's price and
        ' NabCijena; the service line carries its 100.
        Assert.Equal(40D, CDec(stavke(0)("ProdIznos")))
        Assert.Equal(20D, CDec(stavke(0)("NabIznos")))
        Assert.Equal(100D, CDec(stavke(1)("CijenaKN")))
    End Sub

    <Fact>
    Public Sub PrebacivanjeKunskeTvrtke_OtvaraEuroRacun()
        ' A kuna company whose kuna account's last statement closes at 7534.50 kn.
        baza.Izvrsi("UPDATE Valute SET Osnovna = 0; INSERT INTO Valute (ID, Sifra, Naziv, Oznaka, Osnovna) VALUES (3, 'HRK', 'Kuna', 'kn', 1)")
        baza.Izvrsi("INSERT INTO Zirac (ID, Ziro, IBAN, IDValuta, Osnovni) VALUES (1, '1234567', 'HR1210010051863000160', 3, 1)")
        baza.Izvrsi("INSERT INTO BankaIzvodi (IDZirac, RedniBroj, DatumUnosa, DatumIzvadka, BrojRacun, PocetnoStanje, ZavrsnoStanje, UkupnoUplata, UkupnoIsplata) " &
                    "VALUES (1, 1, @p0, @p0, '1234567', 0, 7534.50, 7534.50, 0)", New Date(2022, 12, 31))
        Dim prebacivanje As New EuroPrebacivanje(New SortedList)
        prebacivanje.PopuniTablice(baza.Opcije.ConnectionString)
        Assert.True(prebacivanje.PrebaciNaEuro(baza.Opcije.ConnectionString))
        ' The 7534.50 kn closing balance converts to 7534.50 / 7.5345 = 1000, the opening balance
        ' of the account in currency 1, and the EUR currency exists exactly once.
        Assert.Equal(1000D, CDec(baza.Izvrsi("SELECT Pocetno FROM Zirac WHERE IDValuta = 1")))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Valute WHERE Sifra = 'EUR'")))
    End Sub

End Class
