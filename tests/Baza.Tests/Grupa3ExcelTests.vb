Imports System.IO
Imports System.Xml
Imports NPOI.HSSF.UserModel

''' <summary>
''' The reports as Excel documents: ExportExcel builds them through ExcelExportLib and saves the
''' Excel XML spreadsheet, ExportExcelNPOI converts the same model to .xls (ExcelKonverter) and
''' writes the document tables as .xls or HTML.
''' </summary>
Public Class Grupa3ExcelTests
    Implements IDisposable

    Private Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
    Private ReadOnly baza As New TestBaza
    Private ReadOnly od As New Date(2026, 3, 1)
    Private ReadOnly [do] As New Date(2026, 3, 31)

    Public Sub New()
        PocetniPodaci(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        baza.Dispose()
    End Sub

    Private Function RobnoStanje() As Printanje
        Dim ispis As New Printanje
        ispis.IzvjestajiRobnoStanje(od, [do])
        Return ispis
    End Function

    <Fact>
    Public Sub RobnoStanje_UExcelXml()
        Dim datoteka As String = Path.Combine(baza.Folder, "robno.xml")
        Assert.True(New ExportExcel().RobnoStanjeExportExcel(datoteka, od, [do], False, RobnoStanje()))

        Dim xml As New XmlDocument
        xml.Load(datoteka)
        Dim ns As New XmlNamespaceManager(xml.NameTable)
        ns.AddNamespace("ss", ss)
        Dim list As XmlNode = xml.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Robno stanje']/ss:Table", ns)
        Assert.NotNull(list)
        Assert.Equal(9, list.SelectNodes("ss:Column", ns).Count)
        ' The article's row: code and name as text, then received, issued and stock as numbers.
        Dim red As XmlNode = list.SelectSingleNode("ss:Row[ss:Cell/ss:Data='A-001']", ns)
        Dim podaci As XmlNodeList = red.SelectNodes("ss:Cell/ss:Data", ns)
        Assert.Equal("Vijak M8", podaci(1).InnerText)
        Assert.Equal("Number", podaci(3).Attributes("Type", ss).Value)
        Assert.Equal(2D, Decimal.Parse(podaci(3).InnerText, Globalization.CultureInfo.InvariantCulture))
        ' Each cell names a style that the document's Styles define.
        For Each stil As XmlAttribute In xml.SelectNodes("//ss:Cell/@ss:StyleID", ns)
            Assert.NotNull(xml.SelectSingleNode("/ss:Workbook/ss:Styles/ss:Style[@ss:ID='" & stil.Value & "']", ns))
        Next
    End Sub

    <Fact>
    Public Sub RobnoStanje_UXls()
        Dim datoteka As String = Path.Combine(baza.Folder, "robno.xls")
        Assert.True(New ExportExcelNPOI().RobnoStanjeExportExcel(datoteka, od, [do], False, RobnoStanje()))

        Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
            Dim knjiga As New HSSFWorkbook(f)
            Dim list = knjiga.GetSheet("Robno stanje")
            Assert.NotNull(list)
            ' The title spans the nine columns and is bold.
            Assert.Equal("ROBNO STANJE", list.GetRow(0).GetCell(0).StringCellValue)
            Assert.Equal(8, list.GetMergedRegion(0).LastColumn)
            Assert.True(list.GetRow(0).GetCell(0).CellStyle.GetFont(knjiga).IsBold)
            Dim red = (From r As NPOI.SS.UserModel.IRow In list Where r.GetCell(0) IsNot Nothing AndAlso r.GetCell(0).ToString = "A-001").Single
            Assert.Equal("Vijak M8", red.GetCell(1).StringCellValue)
            Assert.Equal(2.0, red.GetCell(3).NumericCellValue)
            Assert.Equal("#,##0.00", red.GetCell(3).CellStyle.GetDataFormatString())
        End Using
    End Sub

    <Fact>
    Public Sub RacunTablica_UHtml()
        ' The invoice list (kFakture) is where the program exports from; its system names the fiscal number's parts.
        Dim lista As New Fakture(Enumi.iSustav.Veleprodaja)
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja, True)
        Dim datoteka As String = Path.Combine(baza.Folder, "racun.html")
        Assert.True(New ExportExcelNPOI().ExcelIzvozRacun(datoteka, ispis.Tablica, ispis.TablicaArtikli, ispis.TablicaArtikli1, True, True, False, True))
        Dim html As String = File.ReadAllText(datoteka)
        Assert.Contains("<table", html)
        Assert.Contains("Vijak M8", html)
        Assert.Contains("Kupac Jedan d.o.o.", html)
    End Sub

    <Fact>
    Public Sub Narudzbenica_UXls()
        baza.Izvrsi("INSERT INTO Narudzbenica (ID, IDPartner, Datum, Broj, Vrijednost) VALUES (1, 1, @p0, 2, 60)", New Date(2026, 3, 5))
        baza.Izvrsi("INSERT INTO NarudzbenicaArtikli (IDNarudzbenica, IDArtikal, Sifra, Naziv, Kolicina, NabCijena, rbr, Mjera) VALUES (1, 1, 'A-001', 'Vijak M8', 2, 30, 1, 'KOM')")
        Dim ispis As New Printanje
        ispis.Narudzbenice({1})
        Assert.Equal("KAT-A-001", ispis.TablicaArtikli.Rows(0)("Kataloski"))
        Dim datoteka As String = Path.Combine(baza.Folder, "narudzba.xls")
        Assert.True(New ExportExcelNPOI().ExcelIzvozNarudzbenica(datoteka, ispis.Tablica, ispis.TablicaArtikli))
        Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
            Dim list = New HSSFWorkbook(f).GetSheetAt(0)
            Dim red = (From r As NPOI.SS.UserModel.IRow In list Where r.Cells.Any(Function(c) c.CellType = NPOI.SS.UserModel.CellType.String AndAlso c.StringCellValue = "Vijak M8")).Single
            Assert.Contains(red.Cells, Function(c) c.CellType = NPOI.SS.UserModel.CellType.Numeric AndAlso c.NumericCellValue = 2.0)
        End Using
    End Sub

End Class
