''' <summary>
''' A payment entered against an invoice (UplataRacun) and the partner's balance before and after
''' it; a part payment leaves the invoice unpaid.
''' </summary>
Public Class Grupa2UplateTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer
    Private ReadOnly idRacuna As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
        kFakture = New Fakture(0)
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, 2D)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            idRacuna = f.IDFakture
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        kFakture = Nothing
        baza.Dispose()
    End Sub

    Private Function Dug() As Decimal
        kGlavna.PopuniPartnerDuguje(partnerID)
        Return CDec(kGlavna.TablaPartneri.Select("ID = " & partnerID.ToString).Single()("Duguje"))
    End Function

    Private Sub Uplati(iznos As Decimal)
        Using u As New UplataRacun(idRacuna, 0, 250D, "1", True)
            u.IDZiro = -1
            u.IznosUplate = iznos
            u.DodajUplatu(0, 0)
        End Using
    End Sub

    <Fact>
    Public Sub Uplata_ZatvaraRacunIDugPartnera()
        Assert.Equal(250D, Dug())

        Uplati(250D)

        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM FakturePlacanje WHERE IDFakture = @p0", idRacuna)))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT Placeno FROM Fakture WHERE ID = @p0", idRacuna)))
        Assert.Equal(0D, Dug())
    End Sub

    <Fact>
    Public Sub DjelomicnaUplata_OstavljaRacunNeplacenim()
        Uplati(100D)

        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT Placeno FROM Fakture WHERE ID = @p0", idRacuna)))
        Assert.Equal(150D, Dug())
    End Sub

End Class
