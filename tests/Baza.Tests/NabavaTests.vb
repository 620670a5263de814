''' <summary>
''' Stock in and out besides sales: a supplier's delivery note, a customer's return, a return to a
''' supplier, and an order.
''' </summary>
Public Class NabavaTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing kPovratKupci and kNarudzbenice after each test keeps a form left by one test
        ' from reaching the next.
        kPovratKupci = Nothing
        kNarudzbenice = Nothing
        baza.Dispose()
    End Sub

    ''' <summary>
    ''' Article 9 starts at 100 in stock, and the tests below measure each movement against that.
    ''' </summary>
    Private Function Zaliha() As Decimal
        Return CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 9"))
    End Function

    ''' <summary>A return line of article 9 (purchase price 10, price 20).</summary>
    Private Shared Sub DodajPovrat(tablica As DataTable, kolicina As Decimal)
        Dim red As DataRow = tablica.NewRow
        red("IDArtikal") = 9 : red("Sifra") = "A9" : red("Naziv") = "Vijak" : red("Mjera") = 0
        red("Kolicina") = kolicina : red("NabCijena") = 10D : red("Cijena") = 20D
        tablica.Rows.Add(red)
    End Sub

    <Fact>
    Public Sub PrimkaDobavljaca_DodajeZalihuISeStornira()
        Dim id As Integer
        ' Every save here gets a fresh 11-element Integer array of zeros, since New Integer(10)
        ' declares an upper bound of 10. The Using block disposes the form before stock is read.
        Using d As New NovaDostavnicaDobavljaca()
            d.PartnerID = partnerID
            Dim red As DataRow = d.TablaArtikli.NewRow
            red("ID_Artikla") = 9 : red("Sifra") = "A9" : red("Naziv") = "Vijak" : red("Mjera") = 0 : red("Grupa") = 0
            red("TBP") = 0 : red("IDSkladiste") = 0 : red("Kolicina") = 10D : red("Kupovna") = 8D
            red("RabatPosto") = 0D : red("Rabat") = 0D : red("nabCijena") = 8D : red("Cijena") = 20D : red("UkupnoNabava") = 80D
            d.TablaArtikli.Rows.Add(red)
            Assert.True(d.SpremiFakturu(New Integer(10) {}))
            id = d.IDDostavniceDobavljaca
        End Using
        ' The delivery adds 10, so 100 + 10 = 110. The storno below brings it back to 100, and
        ' Kvacica sets the flag in the database to 1.
        Assert.Equal(110D, Zaliha())
        Assert.Equal(partnerID, CInt(baza.Izvrsi("SELECT Partner FROM DostavniceDobavljaca WHERE ID = @p0", id)))

        Dim lista As New DostavniceDobavljaca
        Assert.True(lista.Storno(id, 0, New Integer(10) {}))
        Assert.Equal(100D, Zaliha())
        Assert.True(lista.Kvacica(lista.Tablica.Select("ID = " & id.ToString).Single()))
        Assert.Equal(1, CInt(baza.Izvrsi("SELECT Kvacica FROM DostavniceDobavljaca WHERE ID = @p0", id)))
    End Sub

    <Fact>
    Public Sub PovratKupca_PoRacunu_VracaRobuNaZalihu()
        Dim idRacuna, id As Integer
        ' The invoice of 5 pieces lowers stock from 100 to 95.
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajArtikal(f.Tablica, 5D)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            idRacuna = f.IDFakture
        End Using
        Assert.Equal(95D, Zaliha())

        ' Setting "c" to 1 selects the invoice line, and returning 3 raises stock to 95 + 3 = 98.
        Using p As New NovaPovratKupci(partnerID, idRacuna, 0)
            Dim red As DataRow = p.Tablica.Rows.Cast(Of DataRow).Single()
            red("c") = 1
            red("Kolicina") = 3D
            ' The credit is taxed at the invoice's rate (25 %), not at the form's earlier rate.
            p.OdobrenjePosto = 10D
            ' Tax at 25 % is a quarter of the credit, so it must equal OdobrenjeUkupno / 4 rounded
            ' to two decimals.
            Assert.Equal(Math.Round(p.OdobrenjeUkupno / 4D, 2), p.OdobrenjePorez)
            Assert.True(p.SpremiPovrat(New Integer(10) {}))
            id = p.IDPovratnice
        End Using
        Assert.Equal(98D, Zaliha())

        ' The edit fails once on an attachment locked by another program, then is saved again once it is free.
        Dim datoteka As String = IO.Path.Combine(baza.Folder, "povrat.txt")
        IO.File.WriteAllBytes(datoteka, {1, 2, 3})
        ' The saved return is reopened by its ID. Changing its quantity from 3 to 1 takes 2 back
        ' off stock, so 98 − 2 = 96.
        Using p As New NovaPovratKupci(id)
            p.Tablica.Rows(0)("Kolicina") = 1D
            p.OdobrenjePosto = 20D
            Assert.Equal(Math.Round(p.OdobrenjeUkupno / 4D, 2), p.OdobrenjePorez)
            p.TablicaDatoteke.Rows.Add(Nothing, "povrat.txt", datoteka)
            ' FileShare.None holds the file exclusively, so the save reports one message. Once the
            ' stream is closed, the same form saves successfully.
            Using zakljucano As New IO.FileStream(datoteka, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                Assert.Single(TestBaza.Poruke(Sub() p.SpremiPovrat(New Integer(10) {})))
            End Using
            Assert.True(p.SpremiPovrat(New Integer(10) {}))
        End Using
        ' The edited return holds a total of 1, and no lines exist under any other return ID. The
        ' failed attempt therefore neither added lines nor created a second return.
        Assert.Equal(1D, CDec(baza.Izvrsi("SELECT SUM(Kolicina) FROM PovratKupciArtikli WHERE IDPovrat = @p0", id)))
        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM PovratKupciArtikli WHERE IDPovrat <> @p0", id)))
        Assert.Equal(96D, Zaliha())
    End Sub

    <Fact>
    Public Sub PovratKupca_NovaStopaPorezaOdobrenja_ZadrzavaIznos()
        Using p As New NovaPovratKupci()
            p.IznosRacun = 1000D
            p.PorezPosto = 25D
            p.OdobrenjePosto = 10D
            ' A credit of 10 % is 100; at 13 % instead of 25 % its tax is 13, not a share of the old total.
            p.PorezPosto = 13D
            Assert.Equal({10D, 100D, 13D, 113D}, {p.OdobrenjePosto, p.OdobrenjeUkupno, p.OdobrenjePorez, p.OdobrenjeSveukupno})
        End Using
    End Sub

    ''' <summary>Stock of articles 1 and 2.</summary>
    Private Function Zalihe() As Decimal()
        Return {CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 1")), CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 2"))}
    End Function

    ''' <summary>A customer's return of the delivery note's lines in these quantities, saved.</summary>
    Private Function SpremljenPovrat(idOtpremnice As Integer, ParamArray kolicine() As Decimal) As Integer
        ' Quantities go to table rows in order: article 1, article 2, then bundle 5, as in the
        ' delivery note. Setting "c" to 1 selects each of those rows.
        Using p As New NovaPovratKupci(partnerID, idOtpremnice, 2)
            For i = 0 To kolicine.Length - 1
                p.Tablica.Rows(i)("c") = 1 : p.Tablica.Rows(i)("Kolicina") = kolicine(i)
            Next
            Assert.True(p.SpremiPovrat(New Integer(10) {}))
            Return p.IDPovratnice
        End Using
    End Function

    <Fact>
    Public Sub PovratKupca_PoOtpremnici_SvakiArtikalVracaSvojuKolicinu()
        ' Articles 1 and 2 (10 and 20 in stock), and bundle 5 of one of article 1 and two of article 2.
        baza.Izvrsi("INSERT INTO Artikli (ID, Sifra, Naziv, Mjera, Grupa, TBP, NabCijena, Kolicina, Cijena, IDSkladiste) VALUES (1, 'A-1', 'Matica', 0, 0, 0, 5, 10, 10, 0), (2, 'A-2', 'Podloška', 0, 0, 0, 5, 20, 10, 0)")
        baza.Izvrsi("INSERT INTO NormativPravi (ID, Sifra, Naziv, IDPorez, IDMjera, Cijena) VALUES (5, 'N-1', 'Komplet', 0, 0, 10)")
        baza.Izvrsi("INSERT INTO NormativPraviArtikli (IDNormativ, IDArtikal, Artikal, Kolicina, rbr) VALUES (5, 1, 1, 1, 1), (5, 2, 1, 2, 2)")
        kGlavna.MrezaPopuniArtikle()
        Dim idOtpremnice As Integer
        Using o As New NovaDostavnica(0, 1, 0)
            o.Partner = partnerID
            DodajRed(o.Tablica, 1, "A-1", "Matica", 1, 4D, 10D)
            DodajRed(o.Tablica, 2, "A-2", "Podloška", 1, 4D, 10D)
            DodajRed(o.Tablica, 5, "N-1", "Komplet", 2, 2D, 10D)
            Assert.True(o.SpremiOtpremnicu(New Integer(10) {}))
            idOtpremnice = o.IDOtpremnica
        End Using
        ' Article 1 drops to 10 − 4 − 2 × 1 = 4, and article 2 drops to 20 − 4 − 2 × 2 = 12. The
        ' bundle lowers stock through its components.
        Assert.Equal({4D, 12D}, Zalihe())

        Dim id As Integer = SpremljenPovrat(idOtpremnice, 2D, 3D, 1D)
        ' The price with its tax (10 of tax on 4 pieces) and the number of the delivery note.
        Assert.Equal(12.5D, CDec(baza.Izvrsi("SELECT ProdCijena FROM PovratKupciArtikli WHERE IDPovrat = @p0 AND IDArtikal = 1", id)))
        Assert.Equal("001/" & Today.Year.ToString, baza.Izvrsi("SELECT BrojFaktura FROM PovratKupcima WHERE ID = @p0", id).ToString)
        ' Returning 2, 3 and one bundle gives article 1 4 + 2 + 1 = 7 and article 2 12 + 3 + 2 =
        ' 17.
        Assert.Equal({7D, 17D}, Zalihe())
        Using p As New NovaPovratKupci(id)
            ' Lowering the first line from 2 to 1 takes one piece of article 1 off again, to 6,
            ' while article 2 stays at 17.
            p.Tablica.Rows(0)("Kolicina") = 1D
            Assert.True(p.SpremiPovrat(New Integer(10) {}))
        End Using
        Assert.Equal({6D, 17D}, Zalihe())
        Dim lista As New PovratKupci
        ' Deleting the return undoes its remaining quantities: 6 − 1 − 1 = 4 and 17 − 3 − 2 = 12.
        ' A storno of a new, identical return also ends at 4 and 12.
        Assert.True(lista.BrisiFakturu(id, 0))
        Assert.Equal({4D, 12D}, Zalihe())
        Assert.True(lista.Storno(SpremljenPovrat(idOtpremnice, 2D, 3D, 1D), 0))
        Assert.Equal({4D, 12D}, Zalihe())
    End Sub

    <Fact>
    Public Sub PovratDobavljacu_SkidaRobuSaZalihe()
        Using p As New NovaPovratDobavljaci()
            p.Partner = partnerID
            ' Returning 5 to the supplier lowers stock from 100 to 95.
            DodajPovrat(p.Tablica, 5D)
            Assert.True(p.SpremiPovrat(New Integer(10) {}))
        End Using
        Assert.Equal(95D, Zaliha())
    End Sub

    <Fact>
    Public Sub Narudzbenica_SeSpremaBezPromjeneZalihe()
        Dim id As Integer
        Using n As New NovaNarudzba(0, 1)
            n.Partner = partnerID
            Dim red As DataRow = n.Tablica.NewRow
            red("IDArtikal") = 9 : red("Sifra") = "A9" : red("Naziv") = "Vijak" : red("Mjera") = 0
            red("Kolicina") = 50D : red("NabCijena") = 10D
            n.Tablica.Rows.Add(red)
            Assert.True(n.SpremiNarudzbenicu())
            id = n.IDNarudzbenice
        End Using
        Assert.Equal(50D, CDec(baza.Izvrsi("SELECT Kolicina FROM NarudzbenicaArtikli WHERE IDNarudzbenica = @p0", id)))
        ' An order leaves stock at 100, and Kvacica on the list's row writes 1 to the database.
        Assert.Equal(100D, Zaliha())
        Dim lista As New Narudzbenice
        Assert.True(lista.Kvacica(lista.Tablica.Select("ID = " & id.ToString).Single()))
        Assert.Equal(1, CInt(baza.Izvrsi("SELECT Kvacica FROM Narudzbenica WHERE ID = @p0", id)))
    End Sub

    <Fact>
    Public Sub Narudzbenica_PrivitakSeSpremaNepromijenjen()
        Dim datoteka As String = IO.Path.Combine(baza.Folder, "ponuda.txt")
        Dim sadrzaj() As Byte = {1, 2, 3, 4, 5}
        IO.File.WriteAllBytes(datoteka, sadrzaj)
        Dim id As Integer
        Using n As New NovaNarudzba(0, 1)
            n.Partner = partnerID
            Dim red As DataRow = n.Tablica.NewRow
            red("IDArtikal") = 9 : red("Sifra") = "A9" : red("Naziv") = "Vijak" : red("Mjera") = 0
            red("Kolicina") = 50D : red("NabCijena") = 10D
            n.Tablica.Rows.Add(red)
            Dim privitak As DataRow = n.TablicaDatoteke.NewRow
            privitak("FileName") = "ponuda.txt" : privitak("FilePath") = datoteka
            n.TablicaDatoteke.Rows.Add(privitak)
            Assert.True(n.SpremiNarudzbenicu())
            id = n.IDNarudzbenice
        End Using
        ' The attachment is stored as Base64 text, and decoding it must give back the original
        ' five bytes.
        Assert.Equal(sadrzaj, Convert.FromBase64String(baza.Izvrsi("SELECT File FROM NarudzbenicaPrivitci WHERE IDNaruzbenica = @p0", id).ToString))
    End Sub

    <Fact>
    Public Sub Narudzbenica_IzDvijuPonuda_ArtikalNijeNormativ()
        UpisiPonudu(baza, 1, 1, Today, partnerID, 9, 10D, 20D)
        UpisiPonudu(baza, 2, 2, Today, partnerID, 9, 5D, 20D)
        ' Normative 9 shares the article's ID and is made of two of it; no offer holds a normative.
        baza.Izvrsi("INSERT INTO NormativPraviArtikli (IDNormativ, IDArtikal, Artikal, Kolicina, rbr) VALUES (9, 9, 1, 2, 1)")
        Using n As New NovaNarudzba(0, 1)
            ' Both offers' lines of article 9 merge into one row of 10 + 5 = 15. The normative
            ' that shares ID 9 must not turn that row into a bundle.
            n.UcitajRobuIzPonuda({1, 2})
            Assert.Equal(1, n.Tablica.Rows.Count)
            Assert.Equal(15D, CDec(n.Tablica.Rows(0)("Kolicina")))
        End Using
    End Sub

End Class
