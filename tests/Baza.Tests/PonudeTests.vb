''' <summary>
''' Offers (NovaPonuda, Ponude), an invoice made from an offer, and the licence that foreign
''' invoices and offers need.
''' </summary>
Public Class PonudeTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        ' Seeds the shared test data; the returned partner receives every offer and invoice in
        ' this class.
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The offer list global is cleared so that it does not outlive this test's database.
        kPonude = Nothing
        baza.Dispose()
    End Sub

    ''' <summary>An offer of ten of article 9 at 20 (200 + 25 % tax = 250), as an offer entry stores it.</summary>
    Private Function SpremljenaPonuda() As Integer
        ' The function returns a fixed 1, and every caller relies on the offer being stored under
        ' that ID.
        UpisiPonudu(baza, 1, 1, Today, partnerID, 9, 10D, 20D)
        Return 1
    End Function

    <Fact>
    Public Sub Ponuda_SeOtvaraIIzlistava()
        Dim id As Integer = SpremljenaPonuda()

        ' Ten units at 20 give 200 net, plus 25 % tax (50), for a total of 250.
        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Ponude WHERE ID = @p0", id)))
        Using p As New NovaPonuda(0, 1, id)
            Assert.Equal(1, p.Tablica.Rows.Count)
            ' Opening a stored offer fills its single line and recomputes the net amount (200) and
            ' the total (250) from it.
            Assert.Equal(200D, p.Iznos)
            Assert.Equal(250D, p.SveUkupno)
            Assert.Equal(partnerID, p.Partner)
        End Using
        ' The list's default date range covers today, so the new offer must appear in it.
        Dim lista As New Ponude
        Assert.Equal(250D, CDec(lista.Tablica.Select("ID = " & id.ToString).Single()("Sveukupno")))
        ' Kvacica flips the row's mark and writes it to the offer's Kvacica column.
        Assert.True(lista.Kvacica(lista.Tablica.Select("ID = " & id.ToString).Single()))
        Assert.Equal(1, CInt(baza.Izvrsi("SELECT Kvacica FROM Ponude WHERE ID = @p0", id)))
    End Sub

    <Fact>
    Public Sub Racun_IzPonude_PamtiPonuduIStavke()
        Dim idPonude As Integer = SpremljenaPonuda()

        ' The invoice is opened from the offer and takes over its one line.
        Using f As New NovaFaktura(0, 1, idPonude, 0, True)
            Assert.Equal(1, f.Tablica.Rows.Count)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            ' The saved invoice keeps the offer's ID in IDPonuda and its 250 total.
            Assert.Equal(CLng(idPonude), CLng(baza.Izvrsi("SELECT IDPonuda FROM Fakture WHERE ID = @p0", f.IDFakture)))
            Assert.Equal(250D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Fakture WHERE ID = @p0", f.IDFakture)))
        End Using
    End Sub

    <Fact>
    Public Sub InoRacunIInoPonuda_BezLicenceSeNeSpremaju()
        ' The test setup leaves the licence empty, and that alone decides the outcome below.
        Assert.Equal(String.Empty, kGlavna.Licenca)
        Using f As New NovaInoFaktura(0, 1, 0)
            f.Partner = partnerID
            ' Both saves return False, and the counts after them confirm that neither wrote a row.
            Assert.False(f.SpremiFakturu(New Integer(10) {}))
        End Using
        Using p As New NovaInoPonuda(0, 1)
            p.Partner = partnerID
            Assert.False(p.SpremiPonudu())
        End Using
        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Fakture")))
        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Ponude")))
    End Sub

    <Fact>
    Public Sub AvansniRacun_PoPonudi_RasporedjujePorez()
        Dim idPonude As Integer = SpremljenaPonuda()
        Dim idAvansa As Integer

        Using a As New NovaAvansniRacun(idPonude)
            ' PonudaSveukupno is the offer's gross total, which the payment is measured against.
            Assert.Equal(250D, a.PonudaSveukupno)
            a.NacinPlacanja = 0
            ' A gross payment of 125 is split at the offer's 25 % rate: 125 / 1.25 = 100 net and
            ' 25 tax.
            a.Uplata = 125D
            Assert.Equal(100D, a.UplataIznos)
            Assert.Equal(25D, a.UplataPorez)
            Dim datoteka As String = IO.Path.Combine(baza.Folder, "uplata.txt")
            ' A three-byte file is attached through a row of (no ID, display name, path).
            IO.File.WriteAllBytes(datoteka, {1, 2, 3})
            a.TablicaDatoteke.Rows.Add(Nothing, "uplata.txt", datoteka)
            Assert.True(a.SpremiRacun())
            idAvansa = a.IDAvansRacun
            Assert.Equal(125D, CDec(baza.Izvrsi("SELECT Sveukupno FROM AvansRacun WHERE ID = @p0", idAvansa)))
            ' The tax split is stored per rate in AvansRacunPorezi, and here those rows sum to 25.
            Assert.Equal(25D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM AvansRacunPorezi WHERE IDAvans = @p0", idAvansa)))
            ' The attachment is stored as the file's bytes, no more.
            Assert.Equal(New Byte() {1, 2, 3}, Convert.FromBase64String(baza.Izvrsi("SELECT File FROM AvansRacunPrivitci WHERE IDAvansRacun = @p0", idAvansa).ToString))
        End Using

        ' Reopened, it shows its stored payment, not what is left of the offer.
        Using a As New NovaAvansniRacun(idAvansa, idPonude)
            ' The reopened invoice reads Uplata and UplataPorez back from its own rows.
            Assert.Equal(125D, a.Uplata)
            Assert.Equal(25D, a.UplataPorez)
        End Using
    End Sub

    <Fact>
    Public Sub AvansniRacun_ZakljucanPrivitak_NistaNeSprema()
        Dim idPonude As Integer = SpremljenaPonuda()
        Dim datoteka As String = IO.Path.Combine(baza.Folder, "uplata.txt")
        IO.File.WriteAllBytes(datoteka, {1, 2, 3})
        ' FileShare.None keeps the attachment locked for the whole Using block, so the save cannot
        ' read it.
        Using a As New NovaAvansniRacun(idPonude), zakljucano As New IO.FileStream(datoteka, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            a.NacinPlacanja = 0
            a.Uplata = 125D
            a.TablicaDatoteke.Rows.Add(Nothing, "uplata.txt", datoteka)
            Dim spremljen As Boolean = True
            ' The save shows exactly one message and returns False.
            Assert.Single(TestBaza.Poruke(Sub() spremljen = a.SpremiRacun()))
            Assert.False(spremljen)
        End Using
        ' A failed attachment leaves no advance invoice row behind.
        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM AvansRacun")))
    End Sub

    <Fact>
    Public Sub AvansniRacuni_OznakaSlanjaIPrenumeriranje()
        Dim idPonude As Integer = SpremljenaPonuda()
        For id = 1 To 2
            ' This inserts two advance invoices for the offer with numbers 5 and 6, dated one and
            ' two hours into today; only the second gets a MailCheck timestamp.
            baza.Izvrsi("INSERT INTO AvansRacun (ID, IDPonuda, Datum, Broj, Ukupno, Porez, Sveukupno, IDNacPlac, MailCheck) VALUES (@p0, @p1, @p2, @p3, 100, 25, 125, 0, @p4)",
                        id, idPonude, Today.AddHours(id), id + 4, If(id = 2, CObj(Now), DBNull.Value))
        Next
        bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.CustomString
        ' In this format <BB> becomes the two-digit number and <GGGG> the year, so renumbering
        ' gives "01-" and "02-" followed by the current year.
        bOpcijeTvrtka.NumeriranjeCustomString = "<BB>-<GGGG>"
        Using avansi As New AvansRacunBaza
            ' Each mark is toggled: the first invoice is marked as mailed, the second cleared.
            Assert.True(avansi.MailCheck({1, 2}))
            ' The toggle reads back through MailCheckBOOL: 1 for the first invoice and 0 for the
            ' second, in ID order.
            Assert.Equal({1, 0}, avansi.Tablica.Select("", "ID").Select(Function(r) CInt(r("MailCheckBOOL"))).ToArray)
            Dim renumerirano As Boolean
            ' Renumbering must return True and show no message.
            Assert.Empty(TestBaza.Poruke(Sub() renumerirano = avansi.Renumeriraj()))
            Assert.True(renumerirano)
            ' Renumbering replaces the stored 5 and 6 with 1 and 2.
            Assert.Equal({"01-" & Today.Year, "02-" & Today.Year}, avansi.Tablica.Select("", "ID").Select(Function(r) r("Broj").ToString).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub NovaPonuda_BrojPoslijePonudeUPonoc()
        ' Offer no. 1 dated at midnight of 1 January counts in the year's numbering.
        UpisiPonudu(baza, 1, 1, New Date(Now.Year, 1, 1), partnerID, 9, 10D, 20D)
        Using p As New NovaPonuda(0, 1)
            ' The midnight offer counts as this year's number 1, so the new offer takes 2.
            Assert.Equal(2, p.Broj)
        End Using
    End Sub

    <Fact>
    Public Sub InoRacun_BezProdajeNaRate_SeStvara()
        Assert.Empty(TestBaza.Poruke(
            Sub()
                ' This constructor overload takes a Boolean first, and it must open with an empty
                ' line table and show no message.
                Using f As New NovaInoFaktura(False, 0, 0)
                    Assert.Equal(0, f.Tablica.Rows.Count)
                End Using
            End Sub))
    End Sub

    <Fact>
    Public Sub InoPonuda_IzPeriodicnogIObicnaNemajuIstiBroj()
        ' This builds a periodic template with one base document for the partner and one line of
        ' ten of article 9.
        baza.Izvrsi("INSERT INTO Periodicni (ID, Datum, BrojIzvrsiti, OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD) VALUES (1, @p0, 3, 0, 0, 0, 0, 0, 0)", Today)
        baza.Izvrsi("INSERT INTO PeriodOsnovni (ID, IDPeriod, IDPartner, Odgoda, DatumIzvrsen, VrstaDokumenta) VALUES (1, 1, @p0, 15, @p1, 0)", partnerID, Today)
        baza.Izvrsi("INSERT INTO PeriodOsnovniArtikli (ID, IDPeriodOsnovni, IDArtikal, artikal, Kolicina, RabatPosto, rbr) VALUES (1, 1, 9, 1, 10, 0, 1)")
        ' The quote from the template holds number 1 until it is saved, so the next new quote takes 2.
        Using periodicna As New NovaInoPonuda(0, 1, 1, 0, 0)
            Using obicna As New NovaInoPonuda(0, 1)
                ' The quote made from the template holds number 1 while it is open, and the
                ' ordinary one opened next gets 2.
                Assert.Equal(1, periodicna.Broj)
                Assert.Equal(2, obicna.Broj)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NovaPonuda_IzRacuna_UcitavaIStavkuBezKolicine()
        UpisiRacun(baza, 1, 1, Today, partnerID, 9, 10D, 20D)
        ' A text line with no quantity, ahead of the goods line.
        baza.Izvrsi("INSERT INTO FakturaArtikli (IDFaktura, artikal, IDArtikal, rbr, Mjera, Sifra, Naziv, Kolicina, NabCijena, Cijena, RabatPosto, Rabat, Skonto, SkontoPosto, PorezStopa, PorezIznos, Ukupno, TBP, CijenaNabava) " &
                    "VALUES (1, 0, 7, 0, 0, 'U7', 'Napomena', 0, 0, 0, 0, 0, 0, 0, 25, 0, 0, 0, 0)")
        Using p As New NovaPonuda(0, 1)
            ' Loading the invoice brings in both lines without any message; the zero line adds
            ' nothing, so the net amount stays 200.
            Assert.Empty(TestBaza.Poruke(Sub() p.UcitajFakturu(1, 0)))
            Assert.Equal(2, p.Tablica.Rows.Count)
            Assert.Equal(200D, p.Iznos)
        End Using
    End Sub

    <Fact>
    Public Sub NovaPonuda_PartnerovaCijenaNormativa()
        ' Partner-specific price row for normative 5.
        baza.Izvrsi("INSERT INTO NormativiPraviCjenici (IDNormativ, IDPartner, CijenaRabat) VALUES (5, @p0, 45)", partnerID)
        Using p As New NovaPonuda(0, 1)
            p.Partner = partnerID
            ' The line uses ID 5 with the value 2, the same artikal value the stored normative
            ' line gets in the ino-quote test below.
            DodajRed(p.Tablica, 5, "N5", "Komplet", 2, 1D, 50D)
            ' It returns True because the partner has a price row for the normative on that line.
            Assert.True(p.ImaPartnerRabateArtikli())
        End Using
    End Sub

    <Fact>
    Public Sub NovaPonuda_PopustJednakRabatu_PreracunavaStavke()
        Using p As New NovaPonuda(0, 1)
            DodajArtikal(p.Tablica, 10D)
            ' The manual flag is set before RabatPosto, so that the rabat is applied to the lines
            ' before the discount is computed.
            p.MjenjamRucnoRabatPosto = True
            p.RabatPosto = 10D
            p.PopustPosto = 10D
            ' 200 less 10 % rabat is 180, less 10 % discount 162.
            Assert.Equal(18D, CDec(p.Tablica.Rows(0)("Popust")))
            Assert.Equal(162D, CDec(p.Tablica.Rows(0)("IznosMinusPopust")))
        End Using
    End Sub

    <Fact>
    Public Sub InoPonuda_PartnerovaCijenaNormativa()
        baza.Izvrsi("INSERT INTO NormativiPraviCjenici (IDNormativ, IDPartner, CijenaRabat) VALUES (5, @p0, 45)", partnerID)
        ' A stored quote whose only line is normative 5.
        Dim id As Integer = SpremljenaPonuda()
        ' This turns the stored line into normative 5 (artikal 2, IDArtikal 5) before the quote is
        ' opened.
        baza.Izvrsi("UPDATE PonudaArtikli SET artikal = 2, IDArtikal = 5 WHERE IDPonuda = @p0", id)
        Using p As New NovaInoPonuda(0, 1, id)
            Assert.True(p.ImaPartnerRabateArtikli())
        End Using
    End Sub

    <Fact>
    Public Sub Ponude_UcitavaPonuduUPonocPrvogDana()
        ' The list starts on 1 January: an offer dated at midnight of that day is loaded.
        UpisiPonudu(baza, 1, 1, New Date(Now.Year, 1, 1), partnerID, 9, 10D, 20D)
        ' The offer must be in the list even though its time is exactly 00:00.
        Dim lista As New Ponude
        Assert.Single(lista.Tablica.Select("ID = 1"))
    End Sub

    <Fact>
    Public Sub Ponuda_RataSaStavkomBezArtikla_SeNeStvara()
        ' Instalment 2 of a sale of two lines of 125; the second line's article is no longer in Artikli.
        baza.Izvrsi("INSERT INTO ProdajaRate (ID, Datum, BrojRata, OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD) VALUES (1, @p0, 2, 0, 0, 0, 0, 0, 0)", Today)
        baza.Izvrsi("INSERT INTO Rate (IDProdajaRate, Rata, DatumZadan, Iznos, VrstaDokumenta) VALUES (1, 2, @p0, 125, 0)", Today)
        baza.Izvrsi("INSERT INTO RateOsnovni (ID, IDProdajaRate, IDPartner, Iznos, Rabat, Ukupno, Porez, Sveukupno, Odgoda) VALUES (1, 1, @p0, 200, 0, 200, 50, 250, 15)", partnerID)
        baza.Izvrsi("INSERT INTO RateOsnovniArtikli (IDRateOsnovni, IDArtikal, artikal, CijenaNabava, NabCijena, Kolicina, Rabat, RabatPosto, Cijena, TBP, PorezPosto, PorezIznos, Ukupno, rbr) " &
                    "VALUES (1, 9, 1, 10, 20, 5, 0, 0, 20, 0, 25, 25, 125, 1), (1, 8, 1, 10, 20, 5, 0, 0, 20, 0, 25, 25, 125, 2)")
        ' The failed load stops the quote instead of putting the whole instalment on the first line.
        Dim poruke As List(Of String) = TestBaza.Poruke(Sub() Assert.ThrowsAny(Of Exception)(Function() New NovaPonuda(True, 1, 2)))
        ' The constructor throws, and exactly one message is shown, starting with the load error
        ' for the instalment.
        Assert.StartsWith("Greška kod učitavanja rate", poruke.Single)
    End Sub

End Class
