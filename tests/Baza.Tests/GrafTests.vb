Imports System.IO
Imports System.Xml

''' <summary>
''' The sales chart's data (Graf): the days' sums over both invoice tables for a period, their
''' totals, paging and sorting, and its exports to the Excel XML spreadsheet and to PDF.
''' </summary>
Public Class GrafTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly graf As Graf

    Public Sub New()
        PocetniPodaci(baza)
        ' 10 March: 125 wholesale and 50 retail; 12 March: 62.50; a cancelled one and one in April stay out.
        UpisiRacun(baza, 2, 1, New Date(2026, 3, 10, 15, 30, 0), 1, 1, 1D, 40D, malo:=True)
        UpisiRacun(baza, 3, 8, New Date(2026, 3, 12), 1, 1, 1D, 50D)
        UpisiRacun(baza, 4, 9, New Date(2026, 3, 13), 1, 1, 1D, 80D)
        baza.Izvrsi("UPDATE Fakture SET storno = 1 WHERE ID = 4")
        UpisiRacun(baza, 5, 10, New Date(2026, 4, 1), 1, 1, 1D, 90D)
        graf = New Graf With {.DatumOd = New Date(2026, 3, 1), .DatumDo = New Date(2026, 3, 31)}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        graf.Dispose()
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub ProdajaPoDanima_ZbrajaObjeTabliceIRazdoblje()
        graf.ProdajaDaniIznos()
        Dim dani = graf.TablaProdaja.Select("", "datum")
        Assert.Equal(2, dani.Length)
        Assert.Equal(New Date(2026, 3, 10), CDate(dani(0)("datum")))
        Assert.Equal(175D, CDec(dani(0)("prodaja")))
        Assert.Equal(62.5D, CDec(dani(1)("prodaja")))

        graf.FilterStringInterno = String.Empty
        Assert.Equal(237.5D, graf.ProdajaSUM)
        Assert.Equal(175D, graf.ProdajaMAX)
        Assert.Equal(62.5D, graf.ProdajaMIN)
        Assert.Equal(118.75D, graf.ProdajaAVG)
    End Sub

    <Fact>
    Public Sub ProdajaPoDanima_UPdfSaSlikomGrafa()
        graf.ProdajaDaniIznos()
        Dim pdf As String = Path.Combine(baza.Folder, "graf.pdf")
        Using slika As New Drawing.Bitmap(300, 150)
            graf.ExportProdajaDaniPDF(pdf, 0, Pisac(), slika)
        End Using
        Dim tekst As String = PdfTekst(pdf)
        Assert.Contains("Pregled prodaje po danima", tekst)
        Assert.Contains("10.03.2026", tekst)
        Assert.Contains(Iznos(175D), tekst)
        Assert.Contains(Iznos(62.5D), tekst)
    End Sub

    <Fact>
    Public Sub ProdajaPoDanima_UExcelXml()
        graf.ProdajaDaniIznos()
        Dim datoteka As String = Path.Combine(baza.Folder, "graf.xml")
        Assert.True(graf.ExportProdajaDani(datoteka))
        Dim xml As New XmlDocument
        xml.Load(datoteka)
        Dim ns As New XmlNamespaceManager(xml.NameTable)
        ns.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
        Dim datumi = xml.SelectNodes("//ss:Worksheet[@ss:Name='Prodaja po danima']//ss:Data[@ss:Type='DateTime']", ns)
        Assert.Equal(2, datumi.Count)
        Assert.StartsWith("2026-03-10T00:00:00", datumi(0).InnerText)
        Assert.Equal(175D, Decimal.Parse(datumi(0).ParentNode.NextSibling.InnerText, Globalization.CultureInfo.InvariantCulture))
    End Sub

    <Fact>
    Public Sub PraznoRazdoblje_NemaDanaIZbrojeviSuNula()
        graf.DatumOd = New Date(2025, 1, 1)
        graf.DatumDo = New Date(2025, 1, 31)
        graf.ProdajaDaniIznos()
        Assert.Equal(0, graf.TablaProdaja.Rows.Count)
        graf.FilterStringInterno = String.Empty
        Assert.Equal(0D, graf.ProdajaSUM)
        Assert.Equal(0D, graf.ProdajaMAX)
        Dim pdf As String = Path.Combine(baza.Folder, "prazno.pdf")
        graf.ExportProdajaDaniPDF(pdf, 0, Pisac(), Nothing)
        Assert.Contains("Pregled prodaje po danima", PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub Stranicenje_DajeRedoveTrenutneStranice()
        graf.ProdajaDaniIznos()
        graf.Paging = True
        graf.RedovaPoStranici = 1
        graf.TrenutniLink = 2
        Dim red = graf.TablaProdaja.Select(graf.BindOdnosDaniFilter())
        Assert.Single(red)
        Assert.Equal(New Date(2026, 3, 12), CDate(red(0)("datum")))
        graf.Paging = False
        Assert.Equal(String.Empty, graf.BindOdnosDaniFilter())
    End Sub

    <Fact>
    Public Sub NabavaPoDanima_NajvecaINajmanja()
        UpisiUlazniRacun(baza, 1, New Date(2026, 3, 5), 1, 4D, 56D)
        UpisiUlazniRacun(baza, 2, New Date(2026, 3, 6), 1, 1D, 60D)
        graf.NabavaDaniIznos()
        graf.FilterStringInterno = String.Empty
        Assert.Equal(280D, graf.NabavaMAX)
        Assert.Equal(75D, graf.NabavaMIN)
    End Sub

    <Fact>
    Public Sub NabavaPoDobavljacima_UPdfStupacNabava()
        graf.NabavaDobavljaci()
        Dim pdf As String = Path.Combine(baza.Folder, "dobavljaci.pdf")
        graf.ExportNabavaDobavljaciPDF(pdf, 0, Pisac(), Nothing)
        Assert.Matches("Dobavljač\s+Nabava", PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub OdnosDobavljaci_SortiranjeSRazlikom()
        UpisiPartnera(baza, 2, "Kupac Dva d.o.o.")
        UpisiRacun(baza, 6, 11, New Date(2026, 3, 15), 2, 1, 1D, 400D)
        UpisiUlazniRacun(baza, 1, New Date(2026, 3, 5), 1, 1D, 40D)
        graf.OdnosDobavljaci()
        graf.Sortiraj("prodaja DESC")
        Dim redovi = graf.TablaProdaja.Select("", "rbr")
        Assert.Equal(2, redovi.Length)
        Assert.Equal("Kupac Dva d.o.o.", redovi(0)("naziv"))
        Assert.Equal(500D, CDec(redovi(0)("razlika")))
        Assert.Equal(187.5D, CDec(redovi(1)("razlika")))
    End Sub

    <Fact>
    Public Sub ProdajaPoDanima_JednakiIznosiObjeTabliceSeZbrajaju()
        ' 12 March: 62.50 retail beside the 62.50 wholesale.
        UpisiRacun(baza, 6, 11, New Date(2026, 3, 12), 1, 1, 1D, 50D, malo:=True)
        graf.ProdajaDaniIznos()
        Assert.Equal(125D, CDec(graf.TablaProdaja.Select("", "datum")(1)("prodaja")))
        graf.ProdajaOsnovno()
        Assert.Equal(125D, CDec(graf.TablaProdaja.Select("", "datum")(1)("prodaja")))
    End Sub

    <Fact>
    Public Sub NabavaPoArtiklima_DobavljacSRacunaArtikla()
        UpisiPartnera(baza, 2, "Dobavljač Dva d.o.o.")
        UpisiArtikal(baza, 2, "B-002", "Matica M8", 10D, 20D)
        UpisiUlazniRacun(baza, 1, New Date(2026, 3, 5), 1, 4D, 30D)
        UpisiUlazniRacun(baza, 2, New Date(2026, 3, 6), 2, 1D, 10D)
        baza.Izvrsi("UPDATE UFakture SET Partner = 2 WHERE ID = 2")
        graf.NabavaArtikliIznos()
        Assert.Equal(1, CInt(graf.TablaProdaja.Select("sifra = 'A-001'")(0)("IDDobavljaca")))
        Assert.Equal(2, CInt(graf.TablaProdaja.Select("sifra = 'B-002'")(0)("IDDobavljaca")))
        graf.ProdajaArtikliKolicina()
        Assert.Equal(1, CInt(graf.TablaProdaja.Select("sifra = 'A-001'")(0)("IDDobavljaca")))
    End Sub

    <Fact>
    Public Sub NabavaPoDanima_UExcelXmlRastuciPoIznosu()
        UpisiUlazniRacun(baza, 1, New Date(2026, 3, 5), 1, 4D, 56D)
        UpisiUlazniRacun(baza, 2, New Date(2026, 3, 6), 1, 1D, 60D)
        graf.NabavaDaniIznos()
        graf.Sortiranje = True
        graf.IndexSortiranja = 1
        graf.SortAsc = True
        Dim datoteka As String = Path.Combine(baza.Folder, "nabava.xml")
        Assert.True(graf.ExportNabavaDani(datoteka))
        Dim xml As New XmlDocument
        xml.Load(datoteka)
        Dim ns As New XmlNamespaceManager(xml.NameTable)
        ns.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
        Dim datumi = xml.SelectNodes("//ss:Data[@ss:Type='DateTime']", ns)
        Assert.StartsWith("2026-03-06", datumi(0).InnerText)
        Assert.StartsWith("2026-03-05", datumi(1).InnerText)
    End Sub

    <Fact>
    Public Sub ProdajaPoDanima_DanBezIznosaUPdfIExcel()
        baza.Izvrsi("UPDATE Fakture SET Sveukupno = NULL WHERE ID = 3")
        graf.ProdajaDaniIznos()
        Dim pdf As String = Path.Combine(baza.Folder, "bez-iznosa.pdf")
        graf.ExportProdajaDaniPDF(pdf, 0, Pisac(), Nothing)
        Assert.Contains("12.03.2026", PdfTekst(pdf))
        Assert.True(graf.ExportProdajaDani(Path.Combine(baza.Folder, "bez-iznosa.xml")))
    End Sub

End Class
