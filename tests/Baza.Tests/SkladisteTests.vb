''' <summary>The stock: an inventory count that sets the stock, and the reconciliation of the stored stock with the documents.</summary>
Public Class SkladisteTests
    Implements IDisposable

    ''' <summary>
    ''' As in SinkronizacijaTests, each test has its own fresh database and partner.
    ''' </summary>
    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kInventure is a process-wide global, so it is reset before the database goes away; the
        ' next test then starts without it.
        kInventure = Nothing
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub Inventura_ZakljucenaPostavljaZalihuIRazliku()
        ' The list is created before the count is saved, and the test expects its table to show
        ' the saved count afterwards without being reloaded here.
        Dim lista As New Inventure
        Using i As New NovaInventura()
            Dim red As DataRow = i.Tablica.Select("IDArtikal = 9").Single()
            Assert.Equal(100D, CDec(red("KolicinaStara")))
            red("KolicinaNova") = 90D
            ' Setting the new quantity to 90 against the old 100 is expected to give a purchase
            ' difference of -100 straight away, before anything is saved.
            Assert.Equal(-100D, i.RazlikaNabava)
            ' The stock of article 9 and the difference stored in Inventure are both checked after
            ' this save.
            Assert.True(i.SpremiInventuru(1, True))
        End Using
        Assert.Equal(90D, CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 9")))
        Assert.Equal(-100D, CDec(baza.Izvrsi("SELECT NabavnaRazlika FROM Inventure")))
        Assert.Equal(1, lista.Tablica.Rows.Count)
    End Sub

    <Fact>
    Public Sub Rekapitulacija_PoravnavaZalihuSDokumentima()
        ' The reconciliation starts from PocetnoStanje, so article 9 is given an opening stock of
        ' 100.
        baza.Izvrsi("UPDATE Artikli SET PocetnoStanje = 100 WHERE ID = 9")
        Using o As New NovaDostavnica(0, 1, 0)
            o.Partner = partnerID
            DodajArtikal(o.Tablica, 4D)
            ' The saved delivery note takes 4 of article 9 out, so the quantity computed from the
            ' documents is 100 - 4 = 96.
            Assert.True(o.SpremiOtpremnicu(New Integer(10) {}))
        End Using
        ' The stored quantity is forced to 50, so the reconciliation finds a difference of 96 - 50
        ' = 46.
        baza.Izvrsi("UPDATE Artikli SET Kolicina = 50 WHERE ID = 9")
        ' An article with no opening stock, listed before the screw, is read from 0.
        baza.Izvrsi("INSERT INTO Artikli (ID, Sifra, Naziv, Mjera, Grupa, TBP, NabCijena, Kolicina, Cijena, IDSkladiste, PocetnoStanje) VALUES (10, 'A10', 'Matica', 0, 0, 0, 1, 5, 2, 0, NULL)")
        ' kGlavna's article table is reloaded so the article just inserted with ID 10 is part of
        ' what the reconciliation reads.
        kGlavna.MrezaPopuniArtikle()

        Using r As New RekapitulacijaSkladista()
            ' Article 10 has a NULL opening stock and no documents, so its computed quantity is 0,
            ' not its stored 5.
            Assert.Equal(0D, CDec(r.TablicaArtikli.Select("ID = 10").Single()("KolicinaIzracun")))
            Dim red As DataRow = r.TablicaArtikli.Select("ID = 9").Single()
            Assert.Equal(96D, CDec(red("KolicinaIzracun")))
            Assert.Equal(46D, CDec(red("Razlika")))
            ' Only the row matching the filter "ID = 9" is aligned, which writes the computed 96
            ' back to Artikli.
            Assert.True(r.PoravnajKolicine("ID = 9", String.Empty))
        End Using
        Assert.Equal(96D, CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 9")))
    End Sub

    <Fact>
    Public Sub InventuraIspis_StaraINovaKolicinaNaSvojimStupcima()
        Dim lista As New Inventure
        Using i As New NovaInventura()
            i.Tablica.Select("IDArtikal = 9").Single()("KolicinaNova") = 90D
            Assert.True(i.SpremiInventuru(1, True))
        End Using
        Dim ispis As New Printanje
        ' InventuraIspis takes an array of inventory IDs; the single saved count is passed.
        Assert.True(ispis.InventuraIspis({CInt(baza.Izvrsi("SELECT ID FROM Inventure"))}))
        Dim red As DataRow = ispis.TablicaArtikli.Rows.Cast(Of DataRow).Single()
        Assert.Equal(100D, CDec(red("KolicinaStara")))
        Assert.Equal(90D, CDec(red("KolicinaNova")))
        ' The printed difference is the old quantity minus the new, 100 - 90 = 10, a positive
        ' number.
        Assert.Equal(10D, CDec(red("KolicinaRazlika")))
    End Sub

End Class
