''' <summary>
''' A service intake through to its delivery note, a periodic service run by copying its latest
''' intake, and a work order with its products and material.
''' </summary>
Public Class ServisTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
        ' Intakes here use group 1, so this row must exist before any of them is saved.
        baza.Izvrsi("INSERT INTO ServisGrupe (ID, Naziv) VALUES (1, 'Računala')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        bRadniNalog = Nothing
        bServisPeriodicni = Nothing
        ' Globals that these tests may set are cleared so that they do not outlive the test
        ' database.
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub ServisnaPrimka_DoOtpremnice()
        Dim idPrimke As Integer
        Using p As New UnosServisPrimke()
            p.IDPartner = partnerID
            p.Naziv = "Laptop"
            p.OpisKvara = "Ne pali se"
            p.Kolicina = 1D
            p.IDGrupa = 1
            p.IDMjera = 0
            ' DodajArtikal builds the intake's item from the fields set above; the intake is saved
            ' afterwards, and UrediID then holds its ID.
            Assert.True(p.DodajArtikal())
            Assert.True(p.SpremiPrimku())
            idPrimke = p.UrediID
        End Using
        Assert.Equal("Laptop", baza.Izvrsi("SELECT Naziv FROM ServisPrimkeArtikli WHERE IDPrimka = @p0", idPrimke).ToString)

        ' The delivery note is made from the saved intake; it gets number 1, the intake's partner
        ' and one line.
        Dim o As New UnosServisOtpremnica(idPrimke)
        Assert.Equal(1, o.Broj)
        Assert.True(o.SpremiOtpremnicu())
        Assert.Equal(CLng(partnerID), CLng(baza.Izvrsi("SELECT IDPartner FROM ServisOtpremnice WHERE ID = @p0", o.IDOtpremnica)))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM ServisOtpremniceArtikli WHERE IDOtpremnica = @p0", o.IDOtpremnica)))
    End Sub

    ''' <summary>The next run of a periodic service: a copy of the given intake, saved.</summary>
    Private Shared Function SljedecaPrimka(izPrimke As Integer) As Integer
        ' Opening with (ID, False, True) makes a copy of the intake; the check that
        ' PeriodicniZavrsetak is 2 shows that the copy carries the period's end rule.
        Using p As New UnosServisPrimke(izPrimke, False, True)
            Assert.Equal(2, p.PeriodicniZavrsetak)
            Assert.True(p.SpremiPrimku())
            Return p.UrediID
        End Using
    End Function

    ''' <summary>The first intake of a daily periodic service of 3 runs, saved.</summary>
    Private Function PrvaPeriodicnaPrimka() As Integer
        Using p As New UnosServisPrimke()
            p.IDPartner = partnerID
            p.Periodicni = True
            p.PeriodicniPonavljanjeBroj = 1   ' every day
            p.PeriodicniZavrsetak = 2         ' ends after PonavljajPuta runs
            p.PeriodicniZavrsetakBroj = 3
            Assert.True(p.SpremiPrimku())
            Return p.UrediID
        End Using
    End Function

    <Fact>
    Public Sub PeriodicniServis_SeNastavljaKopijomZadnjePrimkeIZavrsavaNakonZadanihPuta()
        Dim druga As Integer = SljedecaPrimka(PrvaPeriodicnaPrimka())
        ' The list runs a year ahead and shows the one periodic service, whose latest intake is
        ' the copy just saved.
        Dim lista As New ServisPeriodicni With {.DatumDo = Now.AddYears(1)}
        Assert.Equal(druga, CInt(lista.TablicaServisi.Rows.Cast(Of DataRow).Single()("IDZadnjaPrimka")))

        SljedecaPrimka(druga)
        ' Three runs in all (the first intake and two copies) reach the limit of 3, so the period
        ' is marked as finished.
        Assert.Equal(3L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM ServisPrimkePeriodIzvrseno")))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT Zavrseno FROM ServisPrimkePeriod WHERE IzvrsenoPuta = 3")))
    End Sub

    <Fact>
    Public Sub PeriodicniServis_UredjivanjePrimkeNeDodajeIzvrsenje()
        Dim prva As Integer = PrvaPeriodicnaPrimka()
        For Each id In {SljedecaPrimka(prva), prva}
            ' Opening with (ID, True, False) edits the intake in place; saving an edit, whether of
            ' the copy or of the first intake, records no new run.
            Using p As New UnosServisPrimke(id, True, False)
                p.Komentar = "Izmijenjeno"
                Assert.True(p.SpremiPrimku())
            End Using
        Next
        ' Still the one period with its two runs.
        Assert.Equal(2L, CLng(baza.Izvrsi("SELECT SUM(IzvrsenoPuta) FROM ServisPrimkePeriod")))
    End Sub

    <Fact>
    Public Sub RadniNalog_SeSpremaSProizvodomIUtroskom()
        Dim idNaloga As Integer
        Using n As New UnosRadniNalog()
            n.IDPartner = partnerID
            Dim proizvod As DataRow = n.TablicaProizvodi.NewRow
            ' DajNoviProizvodId supplies the ID that the material row uses to point at this
            ' product.
            proizvod("ID") = n.DajNoviProizvodId() : proizvod("Sifra") = "P1" : proizvod("Naziv") = "Stol"
            proizvod("Kolicina") = 2D : proizvod("IDMjera") = 0 : proizvod("IDPorez") = 0
            n.TablicaProizvodi.Rows.Add(proizvod)
            Dim utrosak As DataRow = n.TablicaUtrosak.NewRow
            utrosak("IDProizvod") = proizvod("ID") : utrosak("IDArtikal") = 9 : utrosak("Sifra") = "A9" : utrosak("Naziv") = "Vijak"
            utrosak("Kolicina") = 8D : utrosak("Cijena") = 20D : utrosak("NabCijena") = 10D : utrosak("Artikal") = 1
            n.TablicaUtrosak.Rows.Add(utrosak)
            ' The order is saved with two of product P1 and 8 units of article 9 as material.
            Assert.True(n.SpremiNalog())
            idNaloga = n.IDNalog
        End Using
        Assert.Equal(CLng(partnerID), CLng(baza.Izvrsi("SELECT IDPartner FROM RadniNalog WHERE ID = @p0", idNaloga)))
        ' Finished (status 1, "Gotov"): the products go to stock and the material leaves it.
        Assert.True(New RadniNalog().PromjeniStatusNalog(idNaloga, 1, -1))
        ' Finishing the order puts its 2 products into stock.
        Assert.Equal(2D, CDec(baza.Izvrsi("SELECT Kolicina FROM GotoviProizvodiSkladiste WHERE Sifra = 'P1'")))
        Using n As New UnosRadniNalog(idNaloga, True)
            Assert.Equal("Stol", n.TablicaProizvodi.Rows(0)("Naziv").ToString)
            Assert.Equal(8D, CDec(n.TablicaUtrosak.Rows(0)("Kolicina")))
            ' Status 1 is shown as "Gotov".
            n.Status = 1
            Assert.Equal("Gotov", n.StatusString)
            ' The finished order edited: the stock follows the new quantity.
            n.TablicaProizvodi.Rows(0)("Kolicina") = 3D
            Assert.True(n.SpremiNalog())
        End Using
        Assert.Equal(3D, CDec(baza.Izvrsi("SELECT Kolicina FROM GotoviProizvodiSkladiste WHERE Sifra = 'P1'")))
        ' The product stock follows the edit to 3, while the material stays at 8, so article 9 is
        ' 100 - 8 = 92.
        Assert.Equal(92D, CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 9")))
    End Sub

    ''' <summary>A new order with one product P2 of the given quantity, saved.</summary>
    Private Function NoviNalog(kolicina As Decimal) As Integer
        Using n As New UnosRadniNalog()
            Dim proizvod As DataRow = n.TablicaProizvodi.NewRow
            proizvod("ID") = n.DajNoviProizvodId() : proizvod("Sifra") = "P2" : proizvod("Naziv") = "Stolac"
            proizvod("Kolicina") = kolicina : proizvod("IDMjera") = 0 : proizvod("IDPorez") = 0
            n.TablicaProizvodi.Rows.Add(proizvod)
            Assert.True(n.SpremiNalog())
            Return n.IDNalog
        End Using
    End Function

    <Fact>
    Public Sub RadniNalog_GotoviProizvodiSeMicuSamoKadIhJeNalogStavioNaSkladiste()
        Dim rn As New RadniNalog()
        ' An order left "U pripremi", deleted.
        Assert.True(rn.BrisiNalog(NoviNalog(1D)))
        ' An order left "U pripremi", cancelled.
        Dim idPripreme As Integer = NoviNalog(1D)
        Dim stornirano As Boolean
        ' Cancelling an order in preparation shows no message and sets Storno to 1.
        Assert.Empty(TestBaza.Poruke(Sub() stornirano = rn.StornoNalog(idPripreme)))
        Assert.True(stornirano)
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT Storno FROM RadniNalog WHERE ID = @p0", idPripreme)))
        ' A finished order cancelled (its products off stock), then edited.
        Dim id As Integer = NoviNalog(1D)
        Assert.True(rn.PromjeniStatusNalog(id, 1, -1))
        ' Cancelling a finished order takes its product off stock again.
        Assert.True(rn.StornoNalog(id))
        Using n As New UnosRadniNalog(id, True)
            n.TablicaProizvodi.Rows(0)("Kolicina") = 3D
            Assert.True(n.SpremiNalog())
        End Using
        ' After the cancelled order is edited to 3, the stock stays at 0: the order no longer puts
        ' products on stock.
        Assert.Equal(0D, CDec(baza.Izvrsi("SELECT Kolicina FROM GotoviProizvodiSkladiste WHERE Sifra = 'P2'")))
    End Sub

    <Fact>
    Public Sub ServisRadniNalog_UcitavaNalogSDatumomUPonocPrvogDana()
        Dim idPrimke As Integer
        Using p As New UnosServisPrimke()
            p.IDPartner = partnerID : p.Naziv = "Laptop" : p.Kolicina = 1D : p.IDGrupa = 1 : p.IDMjera = 0
            Assert.True(p.DodajArtikal())
            Assert.True(p.SpremiPrimku())
            idPrimke = p.UrediID
        End Using
        ' A date without time, on the first day of the list's default range.
        Dim idNaloga As Integer
        ' The finally clears bServis even when the save fails, so the global does not leak into
        ' the next test.
        Dim servis As New Servis()
        Try
            Using n As New UnosServisRadniNalog(idPrimke)
                ' The date is midnight of 1 January, the first day of the list's default range.
                n.Datum = New Date(Now.Year, 1, 1)
                Assert.True(n.SpremiNalog())
                idNaloga = n.IDNalog
            End Using
        Finally
            bServis = Nothing
        End Try
        Dim lista As New ServisRadniNalog()
        ' The global is cleared right after the list is built; the local list is used for the
        ' check.
        bServisRadniNalog = Nothing
        Assert.Equal(1, lista.TablicaNalog.Select("ID = " & idNaloga.ToString).Length)
    End Sub

    <Fact>
    Public Sub ServisSkladiste_TrazenjeSPostotkomUNazivuZbrajaKolicinu()
        Using p As New UnosServisPrimke()
            p.IDPartner = partnerID : p.Naziv = "Toner 50% crni" : p.Kolicina = 1D : p.IDGrupa = 1 : p.IDMjera = 0
            Assert.True(p.DodajArtikal())
            Assert.True(p.SpremiPrimku())
        End Using
        Dim servis As New Servis()
        Try
            ' The search text contains a % sign, as the stored name does; the total of 1 is the
            ' quantity of the one intake that matches.
            Dim skladiste As New ServisSkladiste With {.Naziv = "50% crni"}
            Assert.Equal(1D, skladiste.KolicinaUkupno)
        Finally
            bServis = Nothing
        End Try
    End Sub

End Class
