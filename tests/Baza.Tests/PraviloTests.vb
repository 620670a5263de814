''' <summary>The numbering and tax rules the documents rest on.</summary>
Public Class PraviloTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' This test assigns kFiskalizacija, and it is cleared so that the next test builds its
        ' own.
        kFiskalizacija = Nothing
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub DvaOtvorenaRacuna_DobivajuRazliciteBrojeve_ZatvoreniOslobadjaBroj()
        ' Each open invoice takes its own number as soon as it is created, here 1 and 2.
        Using prvi As New NovaFaktura(0, 1, 0), drugi As New NovaFaktura(0, 1, 0)
            Assert.Equal(1, prvi.Broj)
            Assert.Equal(2, drugi.Broj)
            prvi.Partner = partnerID
            DodajUslugu(prvi.Tablica, 1D)
            Assert.True(prvi.SpremiFakturu(New Integer(10) {}))
        End Using
        ' Once both invoices are closed, the list of held numbers is empty again.
        Assert.Empty(kGlavna.IntegeriFakture)
        Using treci As New NovaFaktura(0, 1, 0)
            ' Number 1 was saved and number 2 was released unused, so the next invoice reuses 2.
            Assert.Equal(2, treci.Broj)
        End Using
    End Sub

    <Fact>
    Public Sub FiskalnaNumeracija_KreceOdJedanOdDatumaPocetka()
        ' This inserts invoice 40 dated ten days back, which is before the numbering start five
        ' days back.
        baza.Izvrsi("INSERT INTO Fakture (Broj, Datum, Partner, storno) VALUES (40, @p0, @p1, 0)", Now.AddDays(-10), partnerID)
        With bOpcijeTvrtka
            .FakturaNazivPoslovneVeleprodaja = "PJ1"
            .FiskalizacijaNumeracijaVeleprodaja = True
            .FiskalizacijaPocetakNumeracijaDatum = Now.AddDays(-5)
        End With
        kFiskalizacija = New Fiskalizacija
        ' Without the restart option, numbering continues from the highest number: 40 + 1 = 41.
        Assert.Equal(41, kFiskalizacija.DajBrojRacuna(0, Now))

        bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan = True
        ' With the restart option, only invoices since the start date count, and there are none,
        ' so numbering begins at 1.
        Assert.Equal(1, kFiskalizacija.DajBrojRacuna(0, Now))
        Assert.True(kFiskalizacija.ProvijeraBrojRacuna(0, 40, Now))
        Using f As New NovaFaktura(0, 1, 0)
            ' A new invoice takes the same restarted number 1.
            Assert.Equal(1, f.Broj)
        End Using
    End Sub

    <Fact>
    Public Sub PorezRacuna_PoStopama()
        baza.Izvrsi("INSERT INTO Porezi (ID, Naziv, Stopa, Stopa1, Osnovni) VALUES (1, 'PDV 13%', 13, 0, 0)")
        ' The grid's tax list is reloaded so that the new 13 % rate (ID 1) is known before the
        ' line is added.
        kGlavna.MrezaPopuniPoreze()
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, 1D)
            Dim red As DataRow = f.Tablica.NewRow
            red.ItemArray = f.Tablica.Rows(0).ItemArray
            ' The copy keeps the first line but carries 13 % tax (13 on 100), a total of 113 and
            ' rbr 2.
            red("TBP") = 1 : red("PorezStopa") = 13D : red("PorezIznos") = 13D : red("Ukupno") = 113D : red("rbr") = 2
            f.Tablica.Rows.Add(red)
            ' One service unit gives 100 net with 25 tax. The tax is 25 + 13 = 38, and the total
            ' is 125 + 113 = 238.
            Assert.Equal(38D, f.Porez)
            Assert.Equal(238D, f.SveUkupno)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            Assert.Equal(13D, CDec(baza.Izvrsi("SELECT Iznos FROM FakturePorezi WHERE IDFaktura = @p0 AND IDPorez = 1", f.IDFakture)))
            ' The saved invoice writes one FakturePorezi row per rate: 13 under tax 1 and 25 under
            ' tax 0.
            Assert.Equal(25D, CDec(baza.Izvrsi("SELECT Iznos FROM FakturePorezi WHERE IDFaktura = @p0 AND IDPorez = 0", f.IDFakture)))
        End Using
    End Sub

End Class
