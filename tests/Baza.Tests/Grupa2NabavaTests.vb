''' <summary>
''' Stock in and out besides sales: a supplier's delivery note, a customer's return, a return to a
''' supplier, and an order.
''' </summary>
Public Class Grupa2NabavaTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        baza.Dispose()
    End Sub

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
        Assert.Equal(110D, Zaliha())
        Assert.Equal(partnerID, CInt(baza.Izvrsi("SELECT Partner FROM DostavniceDobavljaca WHERE ID = @p0", id)))

        Dim lista As New DostavniceDobavljaca
        Assert.True(lista.Storno(id, 0, New Integer(10) {}))
        Assert.Equal(100D, Zaliha())
    End Sub

    <Fact>
    Public Sub PovratKupca_PoRacunu_VracaRobuNaZalihu()
        Dim idRacuna As Integer
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajArtikal(f.Tablica, 5D)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            idRacuna = f.IDFakture
        End Using
        Assert.Equal(95D, Zaliha())

        Using p As New NovaPovratKupci(partnerID, idRacuna, 0)
            Dim red As DataRow = p.Tablica.Rows.Cast(Of DataRow).Single()
            red("c") = 1
            red("Kolicina") = 3D
            Assert.True(p.SpremiPovrat(New Integer(10) {}))
        End Using
        Assert.Equal(98D, Zaliha())
    End Sub

    <Fact>
    Public Sub PovratDobavljacu_SkidaRobuSaZalihe()
        Using p As New NovaPovratDobavljaci()
            p.Partner = partnerID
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
        Assert.Equal(100D, Zaliha())
    End Sub

End Class
