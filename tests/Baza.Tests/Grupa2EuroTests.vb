''' <summary>The euro conversion of prices (EuroConversion): kuna and euro at the fixed rate 7.5345, and the saved change.</summary>
Public Class Grupa2EuroTests
    Implements IDisposable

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
        Assert.Equal(2.65D, CDec(red("CijenaEUR")))

        euro.EditRobaId = 9
        euro.EditRobaFocus = Tipovi.Class1.EUREditFocus.EUR
        euro.EditRobaEurCijena = 10D
        Assert.Equal(75.35D, euro.EditRobaCijena.Value)
        Assert.Null(euro.EditRobaMalCijena)

        red("CijenaKN") = euro.EditRobaCijena.Value
        red("CijenaEUR") = euro.EditRobaEurCijena.Value
        red("Editiran") = 1
        Assert.True(euro.CanSaveChanges)
        Assert.True(euro.SpremiPromjeneBaze())

        Assert.Equal(75.35D, CDec(baza.Izvrsi("SELECT Cijena FROM Artikli WHERE ID = 9")))
        Assert.Equal(75.35D, CDec(kGlavna.TablaArtikli.Select("ID = 9").Single()("Cijena")))
    End Sub

End Class
