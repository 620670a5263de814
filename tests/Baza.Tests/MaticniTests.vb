''' <summary>
''' Master data around the documents: comment templates, an order line's extra fields, the
''' article's and the partner's journals, services' price changes and a partner's price list.
''' </summary>
Public Class MaticniTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own TestBaza, which Dispose releases, and partnerID holds the partner ID
    ''' that PripremiPodatke returns after seeding it.
    ''' </summary>
    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    ''' <summary>
    ''' xUnit creates a new instance for every test, so this seeding runs before each test and
    ''' Dispose runs after it.
    ''' </summary>
    Public Sub New()
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub KomentarSeBriseIPonovnoDodajePodIstimNaslovom()
        ' Deleting the only row and then adding one under the same title must both succeed and
        ' leave exactly one row. A deleted title therefore neither blocks reuse nor stays behind
        ' as a second row.
        Dim komentari As New KlasaPredlosci
        Assert.True(komentari.DodajRedak("Dostava", "Dostava u roku 3 dana."))
        Assert.True(komentari.BrisiRedak(komentari.Tablica.Rows(0)))
        Assert.True(komentari.DodajRedak("Dostava", "Dostava u roku 5 dana."))
        Assert.Equal(1, komentari.Tablica.Rows.Count)
    End Sub

    <Fact>
    Public Sub DodatnaPoljaStavkeNarudzbeniceSeSpremajuIUcitavaju()
        ' A second instance built with the same ID and parent kind reads back both the text field
        ' and the decimal field. This shows the constructor loads the saved extra fields for that
        ' pair.
        Dim dodatno As New ArtikalDodatnoExtended(3, Tipovi.Class1.ArtikalDodatnoParent.Narudzbenica) With {.Dodatno1 = "Boja: crna", .Dodatno9 = 2.5D}
        Assert.True(dodatno.SpremiArtikalDodatno())
        Dim ucitano As New ArtikalDodatnoExtended(3, Tipovi.Class1.ArtikalDodatnoParent.Narudzbenica)
        Assert.Equal("Boja: crna", ucitano.Dodatno1)
        Assert.Equal(2.5D, ucitano.Dodatno9)
    End Sub

    <Fact>
    Public Sub DnevnikArtiklaOdDatumaPocinjePocetnimStanjemIPrometom()
        ' Opening stock 5, a supplier's delivery of 10 on 1 February, a delivery note of 3 on 1 March.
        baza.Izvrsi("UPDATE Artikli SET PocetnoStanje = 5 WHERE ID = 9")
        baza.Izvrsi("INSERT INTO DostavniceDobavljaca (ID, Broj, Datum, Partner, storno) VALUES (1, 1, @p0, @p1, 0)", New Date(2026, 2, 1), partnerID)
        baza.Izvrsi("INSERT INTO DostavniceDobavljacaArtikli (IDDostavnica, IDArtikal, Kolicina) VALUES (1, 9, 10)")
        baza.Izvrsi("INSERT INTO Dostavnice (ID, Broj, Datum, Partner, storno) VALUES (1, 1, @p0, @p1, 0)", New Date(2026, 3, 1), partnerID)
        baza.Izvrsi("INSERT INTO DostavnicaArtikli (IDDostavnica, artikal, IDArtikal, Kolicina) VALUES (1, 1, 9, 3)")

        Dim dnevnik As New ArtikalDnevnik With {.DatumOd = New Date(2026, 2, 15), .DatumDo = New Date(2026, 3, 31)}
        dnevnik.IDArtikal = 9
        ' The journal starts on 15 February, so the first row holds the opening 5 plus the 10
        ' delivered on 1 February, which is 15. The delivery note of 3 on 1 March falls inside the
        ' range, so the next row shows 15 − 3 = 12.
        Assert.Equal(15D, CDec(dnevnik.Tablica.Select("Prvi = 1").Single()("Kolicina")))
        Assert.Equal(12D, CDec(dnevnik.Tablica.Select("Prvi = 2").Single()("Kolicina")))
    End Sub

    <Fact>
    Public Sub PrivitciPartneraOstajuJednomNakonPromjeneDatuma()
        ' Moving DatumOd back a year must still leave two attachment rows. Reloading the journal
        ' after a date change therefore must not append a second copy of them.
        baza.Izvrsi("INSERT INTO PartneriPrivitci (IDPartner, FileName, File) VALUES (@p0, 'a.txt', ''), (@p0, 'b.txt', '')", partnerID)
        Dim dnevnik As New PartnerDnevnik
        dnevnik.IDPartner = partnerID
        dnevnik.DatumOd = dnevnik.DatumOd.AddYears(-1)
        Assert.Equal(2, dnevnik.TablaPartnerPrivitci.Rows.Count)
    End Sub

    <Fact>
    Public Sub PromjenaCijenaUslugaFiltriraPoAktivnosti()
        ' With the seeded service and this inactive one, "all" counts 2 rows, while "active" and
        ' "inactive" each count 1.
        baza.Izvrsi("INSERT INTO Usluge (ID, Naziv, Sifra, Cijena, Mjera, tbp, Grupa, Aktivan) VALUES (8, 'Stari servis', 'U8', 50, 0, 0, 0, 0)")
        Dim promjena As New PromijenaCijena(Tipovi.Class1.VrstaArtikla.Usluga)
        For Each izbor In {("Sve usluge", 2), ("Aktivne usluge", 1), ("Neaktivne usluge", 1)}
            ' IsActive takes the ID of the activity row found by its name. GridFilter is then
            ' applied through DataTable.Select to count the rows it lets through.
            promjena.IsActive = CInt(promjena.TablicaAktivnost.Select("Naziv = '" & izbor.Item1 & "'").Single()("ID"))
            Assert.Equal(izbor.Item2, promjena.TablicaArtikli.Select(promjena.GridFilter).Length)
        Next
    End Sub

    <Fact>
    Public Sub CjenikPartneraNakonSpremanjaNemaNespremljenihPromjena()
        ' Setting RowState to 1 by hand marks the row as changed, which CanSave reports. After a
        ' successful save, CanSave turns false and the stored discount is 10.
        Dim cjenik As New CjeniciPoPartnerima With {.SelektiranaVrsta = 0, .IDPartner = partnerID}
        Dim red As DataRow = cjenik.TablicaArtikli.Select("ID = 9").Single()
        red("CijenaRabat") = 10D
        red("RowState") = 1
        Assert.True(cjenik.CanSave)
        Assert.True(cjenik.SpremiCjenike())
        Assert.False(cjenik.CanSave)
        Assert.Equal(10D, CDec(baza.Izvrsi("SELECT CijenaRabat FROM ArtikliCjenici WHERE IDArtikal = 9 AND IDPartner = @p0", partnerID)))
    End Sub

    <Fact>
    Public Sub CjenikPartneraNakonNeuspjelogSpremanjaSpremaSveRetkeDijela()
        ' Article 10 is added so that two rows change in one save.
        baza.Izvrsi("INSERT INTO Artikli (ID, Sifra, Naziv, Mjera, Grupa, TBP, NabCijena, Kolicina, Cijena, IDSkladiste) VALUES (10, 'A10', 'Matica', 0, 0, 0, 5, 100, 8, 0)")
        Dim cjenik As New CjeniciPoPartnerima With {.SelektiranaVrsta = 0, .IDPartner = partnerID}
        Dim vijak As DataRow = cjenik.TablicaArtikli.Select("ID = 9").Single()
        Dim matica As DataRow = cjenik.TablicaArtikli.Select("ID = 10").Single()
        vijak("CijenaRabat") = 10D : vijak("RowState") = 1
        ' A cleared discount fails the chunk's INSERT, and the chunk with the screw's price rolls back.
        matica("CijenaRabat") = DBNull.Value : matica("RowState") = 1
        Dim spremljeno As Boolean = True
        ' TestBaza.Poruke collects the messages raised during the call. The failed save must raise
        ' exactly one message and return False.
        Assert.Single(TestBaza.Poruke(Sub() spremljeno = cjenik.SpremiCjenike()))
        Assert.False(spremljeno)
        ' After the nut's discount is filled in, the second save must also write the screw's 10.
        ' The failed attempt therefore left the screw's row still marked for saving.
        matica("CijenaRabat") = 5D
        Assert.True(cjenik.SpremiCjenike())
        Assert.Equal(10D, CDec(baza.Izvrsi("SELECT CijenaRabat FROM ArtikliCjenici WHERE IDArtikal = 9 AND IDPartner = @p0", partnerID)))
    End Sub

    <Fact>
    Public Sub DnevnikArtiklaBrojiDvijeJednakeStavkeOtpremnice()
        ' A supplier's delivery of 10 on 1 February, a delivery note with two equal lines of 3 on 1 March.
        baza.Izvrsi("INSERT INTO DostavniceDobavljaca (ID, Broj, Datum, Partner, storno) VALUES (1, 1, @p0, @p1, 0)", New Date(2026, 2, 1), partnerID)
        baza.Izvrsi("INSERT INTO DostavniceDobavljacaArtikli (IDDostavnica, IDArtikal, Kolicina) VALUES (1, 9, 10)")
        baza.Izvrsi("INSERT INTO Dostavnice (ID, Broj, Datum, Partner, storno) VALUES (1, 1, @p0, @p1, 0)", New Date(2026, 3, 1), partnerID)
        baza.Izvrsi("INSERT INTO DostavnicaArtikli (IDDostavnica, artikal, IDArtikal, Kolicina) VALUES (1, 1, 9, 3), (1, 1, 9, 3)")

        Dim dnevnik As New ArtikalDnevnik With {.DatumOd = New Date(2026, 2, 15), .DatumDo = New Date(2026, 3, 31)}
        dnevnik.IDArtikal = 9
        ' Both equal lines are counted, so the balance is 10 − 3 − 3 = 4, not 7.
        Assert.Equal(4D, CDec(dnevnik.Tablica.Select("Prvi = 2").Single()("Kolicina")))
    End Sub

    <Fact>
    Public Sub PromjenaCijenaDrugoSpremanjePamtiSpremljenuCijenu()
        Dim promjena As New PromijenaCijena(Tipovi.Class1.VrstaArtikla.Usluga)
        Dim red As DataRow = promjena.TablicaArtikli.Select("ID = 7").Single()
        For Each nova In {120D, 150D}
            red("NovaCijena") = nova
            red("IsChanged") = 1
            Assert.True(promjena.SpremiPromjene())
        Next
        ' In the newest record the old price is 120, the price saved first. The second save
        ' therefore starts from the stored price, not from the price the table was loaded with.
        Assert.Equal(120D, CDec(baza.Izvrsi("SELECT StaraCijena FROM PromCijenaArtikli WHERE IDStavka = 7 ORDER BY IDPromCijena DESC LIMIT 1")))
    End Sub

End Class
