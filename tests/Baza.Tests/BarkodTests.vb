Imports System.Drawing
Imports ZXing

''' <summary>The HUB-3 payment slip's PDF417 barcode (Module1.DajPDF417, PDFGenerator).</summary>
Public Class BarkodTests

    ''' <summary>
    ''' Reads the image as PDF417 only, with TryHarder; the NotNull assertion makes an unreadable
    ''' code fail the test before Text is used.
    ''' </summary>
    Friend Shared Function Procitaj(slika As Bitmap) As String
        Dim citac As New BarcodeReader With {.Options = New Common.DecodingOptions With {.PossibleFormats = {BarcodeFormat.PDF_417}, .TryHarder = True}}
        Dim rezultat As Result = citac.Decode(slika)
        Assert.NotNull(rezultat)
        Return rezultat.Text
    End Function

    <Fact>
    Public Sub HUB3_PDF417_SeCitaNatragUPodatkePlacanja()
        Dim slika As Bitmap = DajPDF417("Ilica 1", "Vukovarska 2", "HR12 1234 5678 9012 3456 7", 1234.5D, "01", "Kupac d.o.o.", "Prodavač d.o.o.", "Račun 15-2024", "10000 Zagreb", "21000 Split", "15-2024", "EUR", True)

        Dim redovi As String() = Procitaj(slika).Split(ChrW(10))

        Assert.Equal("HRVHUB30", redovi(0))
        Assert.Equal("EUR", redovi(1))
        ' The amount is written in cents, padded to 15 digits: 1234.5 becomes 123450, then
        ' 000000000123450.
        Assert.Equal("000000000123450", redovi(2))
        Assert.Equal("Kupac d.o.o.", redovi(3))
        ' The read-back text has the č of Prodavač and Račun as a plain c, and the IBAN below
        ' loses its spaces.
        Assert.Equal("Prodavac d.o.o.", redovi(6))
        Assert.Equal("HR1212345678901234567", redovi(9))
        ' The model 01 comes back as HR01, while HR99 in the next test stays as given.
        Assert.Equal("HR01", redovi(10))
        Assert.Equal("15-2024", redovi(11))
        Assert.Equal("Racun 15-2024", redovi(13))
    End Sub

    <Fact>
    Public Sub HUB3_PredugaPoljaSeSkracuju()
        Dim slika As Bitmap = DajPDF417("A", "B", "HR1212345678901234567", 1D, "HR99", New String("x"c, 40), "P", "o", "1", "2", New String("9"c, 30), "EUR", True)

        Dim redovi As String() = Procitaj(slika).Split(ChrW(10))

        ' A 40-character name comes back cut to 30 characters, and a 30-digit reference to 22.
        Assert.Equal(New String("x"c, 30), redovi(3))
        Assert.Equal("HR99", redovi(10))
        Assert.Equal(New String("9"c, 22), redovi(11))
    End Sub

End Class
