''' <summary>
''' A payment entered against an invoice (UplataRacun) and the partner's balance before and after
''' it; a part payment leaves the invoice unpaid. Payments and payouts in the funds, their
''' deletion, and the e-plati look-up of an incoming invoice.
''' </summary>
Public Class UplateTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer
    ''' <summary>
    ''' The ID of the invoice of 250 that the constructor saves, used by most payment tests.
    ''' </summary>
    Private ReadOnly idRacuna As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
        ' kFakture is set to the invoice list before the invoice is made; the retail test later
        ' replaces it with Fakture(1).
        kFakture = New Fakture(0)
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, 2D)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            ' IDFakture is read after SpremiFakturu succeeds, so it is the saved invoice's ID.
            idRacuna = f.IDFakture
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' These globals can be set by this class's constructor or tests, so they are cleared
        ' before the database is disposed.
        kFakture = Nothing
        kUFakture = Nothing
        kFondoviPrometi = Nothing
        baza.Dispose()
    End Sub

    Private Function Dug() As Decimal
        ' Duguje is refreshed for this partner first; without this call the table would still hold
        ' the balance from before the last payment.
        kGlavna.PopuniPartnerDuguje(partnerID)
        Return CDec(kGlavna.TablaPartneri.Select("ID = " & partnerID.ToString).Single()("Duguje"))
    End Function

    Private Sub Uplati(iznos As Decimal)
        ' Pays the invoice made in the constructor; sustav 0 is the same value used for the other
        ' invoices in Fakture.
        Uplati(iznos, idRacuna, 0)
    End Sub

    Private Sub Uplati(iznos As Decimal, racun As Integer, sustav As Integer)
        ' The total passed is 250, matching the constructor's invoice and the invoices of 250 that
        ' the tests insert.
        Using u As New UplataRacun(racun, sustav, 250D, "1", True)
            ' IDZiro -1 books the payment to no account.
            u.IDZiro = -1
            u.IznosUplate = iznos
            u.DodajUplatu(0, 0)
        End Using
    End Sub

    ''' <summary>An unpaid incoming invoice no. 7 of 100 from the partner, reference 7-2026.</summary>
    Private Function UlazniRacun() As Integer
        ' The INSERT returns no rows, so ExecuteScalar gives the value of the SELECT, the new
        ' row's ID. Each call adds a separate invoice with the same number and reference.
        Return CInt(baza.Izvrsi("INSERT INTO UFakture (Broj, Datum, Partner, Sveukupno, storno, Placeno, Model, PozivBroj) VALUES (7, @p0, @p1, 100, 0, 0, 'HR00', '7-2026'); SELECT last_insert_rowid()", Now, partnerID))
    End Function

    ''' <summary>A payout of the incoming invoice, from account 1 or from none (-1).</summary>
    Private Function Isplata(idUlazni As Integer, iznos As Decimal, ziro As Integer) As UplataRacun
        ' The object is returned undisposed, so a test can still delete one of its rows; every
        ' caller disposes it.
        Dim u As New UplataRacun(idUlazni, 0, 100D, "7", False) With {.IDZiro = ziro, .IznosUplate = iznos}
        u.DodajIsplatu(0, 0)
        Return u
    End Function

    <Fact>
    Public Sub Uplata_ZatvaraRacunIDugPartnera()
        ' Before any payment, the partner owes the full 250 of the invoice.
        Assert.Equal(250D, Dug())

        Uplati(250D)

        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM FakturePlacanje WHERE IDFakture = @p0", idRacuna)))
        ' A payment of the full 250 sets Placeno to 1, and the partner's debt falls to 0.
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT Placeno FROM Fakture WHERE ID = @p0", idRacuna)))
        Assert.Equal(0D, Dug())
    End Sub

    <Fact>
    Public Sub Uplata_UDnevnikuNosiIDRacuna()
        Uplati(100D)
        Uplati(150D)
        ' The second payment row has ID 2; both entries name the invoice that the other workstation refreshes.
        Assert.Equal({idRacuna, idRacuna}, bLog.TablaPregled.Select("Radnja = 93").Select(Function(r) CInt(r("RefID"))))
    End Sub

    <Fact>
    Public Sub Isplata_UpisujeSeUDnevnikSIDUlaznogRacuna()
        Dim id As Integer = UlazniRacun()
        Isplata(id, 40D, -1).Dispose()
        ' The payout's log entry (Radnja 95) carries the incoming invoice's ID in RefID.
        Assert.Equal(id, CInt(bLog.TablaPregled.Select("Radnja = 95").Single()("RefID")))
    End Sub

    <Fact>
    Public Sub DjelomicnaUplata_OstavljaRacunNeplacenim()
        Uplati(100D)

        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT Placeno FROM Fakture WHERE ID = @p0", idRacuna)))
        ' 250 - 100 leaves the partner owing 150, and the invoice stays unpaid.
        Assert.Equal(150D, Dug())
    End Sub

    <Fact>
    Public Sub UplataOstatka_SamoDodavanje_ZatvaraRacun()
        Uplati(100D)
        ' The add-only form reads the earlier 100 from the database; the rest of 150 closes the invoice.
        Using u As New UplataRacun(idRacuna, 0, 150D, Today, -1, True, "1")
            u.DodajUplatu(0, 0)
        End Using
        ' 100 + 150 reaches the invoice total of 250, so the invoice is marked paid.
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT Placeno FROM Fakture WHERE ID = @p0", idRacuna)))
    End Sub

    <Fact>
    Public Sub Fond_ZbrajaUplateIIsplateRacunaISlobodneUnose()
        Uplati(20D)
        ' A part payout of 10 of the incoming invoice of 100.
        Isplata(UlazniRacun(), 10D, -1).Dispose()
        Dim fond As New FondoviPrometi
        fond.FilterString()
        ' Fund 5 is the part-payment fund, so the part payment of 20 and the part payout of 10 are
        ' both found in it.
        fond.SelektiraniFond = 5
        Assert.True(fond.DodajUplatuIsplatu(Now, 7D, "Polog", True, False))
        ' The flag after the text decides the side: the 7 with True is counted as a deposit, the 3
        ' with False as a payout.
        Assert.True(fond.DodajUplatuIsplatu(Now, 3D, "Trošak", False, False))

        ' Deposits 20 + 7 = 27; payouts 10 + 3 = 13.
        Assert.Equal({27D, 13D}, {fond.PrometiUplateSUM, fond.PrometiIsplateSUM})
        ' The incoming invoice's payout row (VrstaDokument 2) has a description ending in the
        ' partner's name.
        Assert.EndsWith(", Kupac d.o.o.", fond.TablicaPrometi.Select("VrstaDokument = 2").Single()("Opis").ToString)
        ' The deposits view (0) sums the deposits only, the payouts view (1) the payouts only.
        fond.VrstaDokument = 0 : fond.FilterString() : fond.Tabla_RowChanged(Nothing, Nothing)
        Assert.Equal({27D, 0D}, {fond.PrometiUplateSUM, fond.PrometiIsplateSUM})
        fond.VrstaDokument = 1 : fond.FilterString() : fond.Tabla_RowChanged(Nothing, Nothing)
        Assert.Equal({0D, 13D}, {fond.PrometiUplateSUM, fond.PrometiIsplateSUM})
    End Sub

    <Fact>
    Public Sub RekapitulacijaFonda_ZbrajaISpremaSlobodneUnose()
        ' Service 7 and article 9 are moved to fund 4, so the sale and the purchase go to that
        ' fund.
        baza.Izvrsi("UPDATE Usluge SET IDFond = 4 WHERE ID = 7; UPDATE Artikli SET IDFond = 4 WHERE ID = 9")
        Uplati(250D)
        ' A paid incoming invoice for two of article 9 at 10.
        baza.Izvrsi("UPDATE UFakture SET Placeno = 1 WHERE ID = @p0; INSERT INTO UFaktureArtikli (IDUFaktura, IDArtikal, Kolicina, NabCijena, PorezNabava, tbp) VALUES (@p0, 9, 2, 10, 5, 0)", UlazniRacun())
        Dim fond As New FondoviPrometi
        fond.SelektiraniFond = 4
        ' A deposit of 100 and a payout of 30 are added to fund 4 as free entries.
        fond.DodajUplatuIsplatu(Now, 100D, "Polog", True, False)
        fond.DodajUplatuIsplatu(Now, 30D, "Trošak", False, False)

        Using r As New RekapitulacijaFond
            r.SelektiraniFond = 4
            r.IzracunaNabavaRobaNabava = False
            r.FilterString()
            r.PopuniPromete()
            ' The deposits are 100 plus 200 from the paid invoice of 250; the payouts are 30 plus
            ' two of article 9 at 10 each.
            Assert.Equal({300D, 50D}, {r.PrometiUplateSUM, r.PrometiIsplateSUM})
            r.VrstaDokument = 0 : r.FilterString() : r.Tabla_RowChanged(Nothing, Nothing)
            Assert.Equal({300D, 0D}, {r.PrometiUplateSUM, r.PrometiIsplateSUM})
            r.VrstaDokument = 1 : r.FilterString() : r.Tabla_RowChanged(Nothing, Nothing)
            Assert.Equal({0D, 50D}, {r.PrometiUplateSUM, r.PrometiIsplateSUM})
            ' The saved free entries are the rows with a negative VrstaDokument; their sum of 70 =
            ' 100 - 30 shows the payout stored as a negative amount.
            Assert.True(r.SpremiFondove())
        End Using
        Assert.Equal(70D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM FondoviPrometi WHERE VrstaDokument < 0")))
    End Sub

    <Fact>
    Public Sub RekapitulacijaFonda_DjelomicnaIsplataUlaznogRacunaUmanjujeFond()
        ' A payout of 60 of the incoming invoice of 100, a part payout, goes to fund 5.
        Isplata(UlazniRacun(), 60D, -1).Dispose()
        Using r As New RekapitulacijaFond With {.SelektiraniFond = 5}
            r.PopuniPromete()
            ' With nothing else in fund 5, its balance is 0 - 60 = -60.
            Assert.Equal(-60D, r.StanjeFonda)
        End Using
    End Sub

    <Fact>
    Public Sub RekapitulacijaFonda_ZadrzavaSpremljenuProdaju()
        baza.Izvrsi("UPDATE Usluge SET IDFond = 4 WHERE ID = 7")
        Uplati(250D)
        Using r As New RekapitulacijaFond With {.SelektiraniFond = 4, .IzracunProdaja = False}
            ' With IzracunProdaja False, the filling must show no message box, and the balance of
            ' 200 comes from the sale saved for the payment of 250.
            Assert.Empty(TestBaza.Poruke(Sub() r.PopuniPromete()))
            Assert.Equal(200D, r.StanjeFonda)
        End Using
    End Sub

    <Fact>
    Public Sub RekapitulacijaFonda_ZadrzanaProdajaNeUdvostrucujeDjelomicneUplate()
        Uplati(20D)
        Isplata(UlazniRacun(), 60D, -1).Dispose()
        ' Run twice: the second pass reads what the first one saved, and the sums must not grow.
        For K = 1 To 2
            Using r As New RekapitulacijaFond With {.SelektiraniFond = 5, .IzracunProdaja = False}
                r.FilterString()
                r.PopuniPromete()
                ' 20 in, 60 out, balance 20 - 60 = -40 on both passes.
                Assert.Equal({20D, 60D, -40D}, {r.PrometiUplateSUM, r.PrometiIsplateSUM, r.StanjeFonda})
                Assert.True(r.SpremiFondove())
            End Using
        Next
    End Sub

    ''' <summary>Pays 100 and 150 of an invoice of 250, deletes the 150 and gives the part-payment fund's (5) sum.</summary>
    Private Function UplatiIBrisiDrugu(racun As Integer, sustav As Integer) As Decimal
        Uplati(100D, racun, sustav)
        Uplati(150D, racun, sustav)
        ' A new UplataRacun reads the invoice's payments from the database, so the 150 row can be
        ' picked out and deleted.
        Using u As New UplataRacun(racun, sustav, 250D, "1", True)
            u.BrisiRedakUplata(u.TablicaUplate.Select("Iznos = 150").Single())
        End Using
        ' After 100 + 150 with the 150 deleted, fund 5 must hold only the 100.
        Return CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM FondoviPrometi WHERE IDFond = 5"))
    End Function

    <Fact>
    Public Sub BrisanjeUplate_OstatakOstajeUFonduNepotpunihPlacanja()
        Assert.Equal(100D, UplatiIBrisiDrugu(idRacuna, 0))
    End Sub

    <Fact>
    Public Sub BrisanjeUplateMaloprodajnogRacuna_OstatakIzMaloprodajnihUplata()
        ' Retail invoices need the retail list in kFakture, and their payments use sustav 1.
        kFakture = New Fakture(1)
        Dim id As Integer = CInt(baza.Izvrsi("INSERT INTO FaktureMalo (Broj, Datum, Partner, Sveukupno, storno, Placeno) VALUES (1, @p0, @p1, 250, 0, 0); SELECT last_insert_rowid()", Now, partnerID))
        Assert.Equal(100D, UplatiIBrisiDrugu(id, 1))
    End Sub

    <Fact>
    Public Sub BrisanjeUplate_NeBriseDjelomicnuUplatuDrugogRacuna()
        Dim drugi As Integer = CInt(baza.Izvrsi("INSERT INTO Fakture (Broj, Datum, Partner, Sveukupno, storno, Placeno) VALUES (2, @p0, @p1, 250, 0, 0); SELECT last_insert_rowid()", Now, partnerID))
        Uplati(10D, drugi, 0)
        ' The other invoice's 10 stays beside this one's 100.
        Assert.Equal(110D, UplatiIBrisiDrugu(idRacuna, 0))
        ' The same with incoming invoices: a payout of the first deleted, the second's part kept.
        kUFakture = New UFakture
        Dim prvi As Integer = UlazniRacun()
        Dim drugiUlazni As Integer = UlazniRacun()
        Isplata(drugiUlazni, 30D, -1).Dispose()
        Isplata(prvi, 40D, -1).Dispose()
        ' The first incoming invoice gets 40 and then 60; only the 60 is deleted.
        Using u As UplataRacun = Isplata(prvi, 60D, -1)
            u.BrisiRedakUplata(u.TablicaUplate.Select("Iznos = 60").Single())
        End Using
        ' Only the second incoming invoice's rows are summed; its payout of 30 is still there, as
        ' -30.
        Assert.Equal(-30D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM FondoviPrometi WHERE IDFond = 5 AND IDDokument = @p0 AND VrstaDokument = 2", drugiUlazni)))
    End Sub

    <Fact>
    Public Sub BrisanjeIsplate_BrisePrometRacuna()
        kUFakture = New UFakture
        ' With account 1, the payout also writes -40 to ZiracPromet for that account.
        Using u As UplataRacun = Isplata(UlazniRacun(), 40D, 1)
            Assert.Equal(-40D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM ZiracPromet WHERE IDZirac = 1")))
            u.BrisiRedakUplata(u.TablicaUplate.Rows(0))
        End Using
        ' Deleting the payout removes its account entry too, leaving the table empty.
        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM ZiracPromet")))
    End Sub

    <Fact>
    Public Sub EPlati_NalaziUlazniRacunBezIsplataIOtpustaBazu()
        Dim id As Integer = UlazniRacun()
        ' The structured reference joins the invoice's model "HR00" and its reference "7-2026"
        ' from UlazniRacun.
        Dim zahtjev As New EPlatiTraziFakturaRequest With {.remittanceInformationStructured = "HR007-2026"}
        Dim nadjen As EPlatiTraziFakturaResponse = kGlavna.EPlatiTraziDokumentUplata(zahtjev)
        Assert.Equal(id, nadjen.DocumentId)
        Assert.Equal(100D, nadjen.Sveukupno)
        ' No payout has been made, so the paid amount is 0 against the total of 100.
        Assert.Equal(0D, nadjen.PlacenoIznos)

        ' A record the look-up cannot read (no date) must not leave the database locked either.
        baza.Izvrsi("UPDATE UFakture SET Datum = NULL WHERE ID = @p0", id)
        kGlavna.EPlatiTraziDokumentUplata(zahtjev)
        ' This write is the check: it cannot complete if the look-up left the database locked.
        baza.Izvrsi("UPDATE UFakture SET Placeno = 1 WHERE ID = @p0", id)
    End Sub

End Class
