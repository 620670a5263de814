Imports System.IO
Imports System.Xml
Imports NPOI.HSSF.UserModel

''' <summary>
''' The reports as Excel documents: ExportExcel builds them through ExcelExportLib and saves the
''' Excel XML spreadsheet, ExportExcelNPOI converts the same model to .xls (ExcelKonverter) and
''' writes the document tables as .xls or HTML.
''' </summary>
Public Class ExcelTests
    Implements IDisposable

    Private Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
    ''' <summary>
    ''' The spreadsheet namespace that every XPath here binds to the prefix "ss"; attributes such as
    ''' Type, Name, Index and StyleID sit in it too, so attribute lookups must pass it, as with
    ''' Attributes("Type", ss).
    ''' </summary>
    Private ReadOnly baza As New TestBaza
    ''' <summary>
    ''' The reporting period covers all of March 2026; the tests date their documents inside it or
    ''' just before it to land in the period or in the carried-over values.
    ''' </summary>
    Private ReadOnly od As New Date(2026, 3, 1)
    Private ReadOnly [do] As New Date(2026, 3, 31)

    Public Sub New()
        ' Each test gets a new instance, so this seeds a fresh TestBaza that Dispose closes again.
        ' Article A-001 and partner 1, which the tests look up without inserting them, come from
        ' this starting data.
        PocetniPodaci(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        baza.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the stock report for the period into a new Printanje, so the XML and the .xls exports
    ''' are checked against the same figures.
    ''' </summary>
    Private Function RobnoStanje() As Printanje
        Dim ispis As New Printanje
        ispis.IzvjestajiRobnoStanje(od, [do])
        Return ispis
    End Function

    ''' <summary>The text of the first node an XPath (prefix ss) finds in an Excel XML spreadsheet.</summary>
    Private Shared Function Procitaj(ByVal datoteka As String, ByVal xpath As String) As String
        ' Loads the file anew on each call. If the XPath matches nothing, SelectSingleNode returns
        ' Nothing and InnerText throws, so a missing node fails the test instead of comparing as
        ' empty. For an attribute node the text is the attribute's value.
        Dim xml As New XmlDocument
        xml.Load(datoteka)
        Dim ns As New XmlNamespaceManager(xml.NameTable)
        ns.AddNamespace("ss", ss)
        Return xml.SelectSingleNode(xpath, ns).InnerText
    End Function

    <Fact>
    Public Sub RobnoStanje_UExcelXml()
        Dim datoteka As String = Path.Combine(baza.Folder, "robno.xml")
        ' The export reports success through its Boolean result, and the file is only read back
        ' after that.
        Assert.True(New ExportExcel().RobnoStanjeExportExcel(datoteka, od, [do], False, RobnoStanje()))

        Dim xml As New XmlDocument
        xml.Load(datoteka)
        Dim ns As New XmlNamespaceManager(xml.NameTable)
        ns.AddNamespace("ss", ss)
        Dim list As XmlNode = xml.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Robno stanje']/ss:Table", ns)
        Assert.NotNull(list)
        ' The table must declare exactly nine columns, matching the nine the .xls title spans
        ' below.
        Assert.Equal(9, list.SelectNodes("ss:Column", ns).Count)
        ' The article's row: code and name as text, then received, issued and stock as numbers.
        Dim red As XmlNode = list.SelectSingleNode("ss:Row[ss:Cell/ss:Data='A-001']", ns)
        ' These are the Data elements in document order, not column positions, so a cell without
        ' Data would shift the indexes: 1 is the name and 3 the received quantity.
        Dim podaci As XmlNodeList = red.SelectNodes("ss:Cell/ss:Data", ns)
        Assert.Equal("Vijak M8", podaci(1).InnerText)
        Assert.Equal("Number", podaci(3).Attributes("Type", ss).Value)
        ' Parsed with the invariant culture so the check doesn't depend on the machine's decimal
        ' separator; 2 is the received quantity.
        Assert.Equal(2D, Decimal.Parse(podaci(3).InnerText, Globalization.CultureInfo.InvariantCulture))
        ' Each cell names a style that the document's Styles define.
        For Each stil As XmlAttribute In xml.SelectNodes("//ss:Cell/@ss:StyleID", ns)
            ' The ID is concatenated into the XPath, and each StyleID a cell uses must resolve to
            ' a Style element with the same ss:ID, else NotNull fails.
            Assert.NotNull(xml.SelectSingleNode("/ss:Workbook/ss:Styles/ss:Style[@ss:ID='" & stil.Value & "']", ns))
        Next
    End Sub

    <Fact>
    Public Sub RobnoStanje_UXls()
        Dim datoteka As String = Path.Combine(baza.Folder, "robno.xls")
        Assert.True(New ExportExcelNPOI().RobnoStanjeExportExcel(datoteka, od, [do], False, RobnoStanje()))

        ' Opened read-only and read with HSSFWorkbook, so the file must be a binary .xls workbook,
        ' not XML.
        Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
            Dim knjiga As New HSSFWorkbook(f)
            Dim list = knjiga.GetSheet("Robno stanje")
            Assert.NotNull(list)
            ' The title spans the nine columns and is bold.
            Assert.Equal("ROBNO STANJE", list.GetRow(0).GetCell(0).StringCellValue)
            ' Column indexes are zero-based, so a last column of 8 means the first merge covers
            ' columns 0 to 8, all nine.
            Assert.Equal(8, list.GetMergedRegion(0).LastColumn)
            Assert.True(list.GetRow(0).GetCell(0).CellStyle.GetFont(knjiga).IsBold)
            ' Rows without a first cell are skipped. Single fails if the code appears in no row or
            ' in more than one.
            Dim red = (From r As NPOI.SS.UserModel.IRow In list Where r.GetCell(0) IsNot Nothing AndAlso r.GetCell(0).ToString = "A-001").Single
            Assert.Equal("Vijak M8", red.GetCell(1).StringCellValue)
            ' NPOI keeps every numeric cell as a Double, hence 2.0 rather than a Decimal.
            Assert.Equal(2.0, red.GetCell(3).NumericCellValue)
            Assert.Equal("#,##0.00", red.GetCell(3).CellStyle.GetDataFormatString())
        End Using
    End Sub

    <Fact>
    Public Sub RacunTablica_UHtml()
        ' The invoice list (kFakture) is where the program exports from; its system names the fiscal number's parts.
        Dim lista As New Fakture(Enumi.iSustav.Veleprodaja)
        Dim ispis As New Printanje
        ' Loads invoice 1 into the Tablica tables that the export takes as its arguments.
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja, True)
        Dim datoteka As String = Path.Combine(baza.Folder, "racun.html")
        Assert.True(New ExportExcelNPOI().ExcelIzvozRacun(datoteka, ispis.Tablica, ispis.TablicaArtikli, ispis.TablicaArtikli1, True, True, False, True))
        ' The file is read back as plain text, so the export must have written HTML markup here,
        ' not a binary workbook.
        Dim html As String = File.ReadAllText(datoteka)
        Assert.Contains("<table", html)
        Assert.Contains("Vijak M8", html)
        Assert.Contains("Kupac Jedan d.o.o.", html)
    End Sub

    <Fact>
    Public Sub Narudzbenica_UXls()
        ' Order 1 for partner 1 with value 60, its line being 2 units at 30. The date goes in as
        ' parameter @p0.
        baza.Izvrsi("INSERT INTO Narudzbenica (ID, IDPartner, Datum, Broj, Vrijednost) VALUES (1, 1, @p0, 2, 60)", New Date(2026, 3, 5))
        baza.Izvrsi("INSERT INTO NarudzbenicaArtikli (IDNarudzbenica, IDArtikal, Sifra, Naziv, Kolicina, NabCijena, rbr, Mjera) VALUES (1, 1, 'A-001', 'Vijak M8', 2, 30, 1, 'KOM')")
        Dim ispis As New Printanje
        ispis.Narudzbenice({1})
        ' Narudzbenice adds a Kataloski column to the item table, filled for article 1.
        Assert.Equal("KAT-A-001", ispis.TablicaArtikli.Rows(0)("Kataloski"))
        Dim datoteka As String = Path.Combine(baza.Folder, "narudzba.xls")
        Assert.True(New ExportExcelNPOI().ExcelIzvozNarudzbenica(datoteka, ispis.Tablica, ispis.TablicaArtikli))
        Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
            Dim list = New HSSFWorkbook(f).GetSheetAt(0)
            ' The row is found by the article's name in any string cell, so the check doesn't
            ' depend on column positions; Single requires exactly one such row.
            Dim red = (From r As NPOI.SS.UserModel.IRow In list Where r.Cells.Any(Function(c) c.CellType = NPOI.SS.UserModel.CellType.String AndAlso c.StringCellValue = "Vijak M8")).Single
            ' The ordered quantity of 2 has to be a numeric cell, not text.
            Assert.Contains(red.Cells, Function(c) c.CellType = NPOI.SS.UserModel.CellType.Numeric AndAlso c.NumericCellValue = 2.0)
        End Using
    End Sub

    <Fact>
    Public Sub Narudzbenica_UXls_UkupnoBezKoloneIznosa()
        ' No per-line amount column: the order's total shows, not hidden under its label's merge.
        baza.Izvrsi("INSERT INTO Narudzbenica (ID, IDPartner, Datum, Broj, Vrijednost) VALUES (1, 1, @p0, 2, 60)", New Date(2026, 3, 5))
        baza.Izvrsi("INSERT INTO NarudzbenicaArtikli (IDNarudzbenica, IDArtikal, Sifra, Naziv, Kolicina, NabCijena, rbr, Mjera) VALUES (1, 1, 'A-001', 'Vijak M8', 2, 30, 1, 'KOM')")
        Dim ispis As New Printanje
        ispis.Narudzbenice({1})
        ' The order's total is put on the header table directly, since the export reads it from
        ' Tablica.
        ispis.Tablica.Rows(0)("Ukupno") = 60D
        Dim datoteka As String = Path.Combine(baza.Folder, "narudzba.xls")
        Assert.True(New ExportExcelNPOI().ExcelIzvozNarudzbenica(datoteka, ispis.Tablica, ispis.TablicaArtikli))
        Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
            Dim list = New HSSFWorkbook(f).GetSheetAt(0)
            ' The line's 2 × 30 also makes 60, so Single fails unless exactly one numeric 60
            ' exists, which also proves there is no per-line amount column.
            Dim ukupno = list.Cast(Of NPOI.SS.UserModel.IRow).SelectMany(Function(r) r.Cells).Single(Function(c) c.CellType = NPOI.SS.UserModel.CellType.Numeric AndAlso c.NumericCellValue = 60.0)
            ' Excel shows only the top-left cell of a merged region, so the total must not lie
            ' inside a merge that begins in another column.
            Assert.DoesNotContain(list.MergedRegions, Function(m) m.IsInRange(ukupno.RowIndex, ukupno.ColumnIndex) AndAlso m.FirstColumn <> ukupno.ColumnIndex)
        End Using
    End Sub

    <Fact>
    Public Sub RacunIPonuda_UExcelXml_StavkaJeIspodZaglavlja()
        ' The templates show no Dodatno column, so the item rows leave no cell for it.
        UpisiPonudu(baza, 1, 1, New Date(2026, 3, 12), 1, 1, 2D, 50D)
        ' Loads the quote template's options from an empty Opcije element, giving the defaults for
        ' the quote export.
        Call New PredlozakPonuda().UcitajOpcije("<root><Opcije/></root>", False)
        ' The global invoice list is set before IzlazniRacuni reads from it.
        kFakture = New Fakture(Enumi.iSustav.Veleprodaja)
        Dim racun As New Printanje, ponuda As New Printanje
        racun.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja, True)
        ponuda.Ponude(False, True, {1}, 0, True)
        Dim datoteke() As String = {Path.Combine(baza.Folder, "racun.xml"), Path.Combine(baza.Folder, "ponuda.xml")}
        Assert.True(New ExportExcel().FakturaExportExcel(datoteke(0), racun))
        Assert.True(New ExportExcel().PonudaExportExcel(datoteke(1), ponuda))
        For Each datoteka As String In datoteke
            ' The header "Šifra" and the item's code must carry the same explicit ss:Index; if
            ' either cell has no Index attribute, Procitaj throws.
            Assert.Equal(Procitaj(datoteka, "//ss:Cell[ss:Data='Šifra']/@ss:Index"), Procitaj(datoteka, "//ss:Cell[ss:Data='A-001']/@ss:Index"))
        Next
    End Sub

    <Fact>
    Public Sub UlazniRacun_UExcelXml_UkupnoSPorezom()
        ' Supplier invoice 1: 4 units at 70, so 280 net, with 70 tax.
        UpisiUlazniRacun(baza, 1, New Date(2026, 3, 12), 1, 4D, 70D)
        Dim ispis As New Printanje
        ispis.UlazniRacuni({1})
        Dim datoteka As String = Path.Combine(baza.Folder, "ulazni.xml")
        Assert.True(New ExportExcel().UlazniRacuniExportExcel(datoteka, ispis))
        ' 280 net and 70 tax: the item's last column is the total.
        Assert.Equal(350D, Decimal.Parse(Procitaj(datoteka, "//ss:Row[ss:Cell/ss:Data='A-001']/ss:Cell[last()]/ss:Data"), Globalization.CultureInfo.InvariantCulture))
    End Sub

    <Fact>
    Public Sub DostavnicaDobavljaca_UExcelXml_UkupnoSPorezom()
        ' The delivery note's header already holds 280 net, 70 tax and 350 in total, matching its
        ' single line of 4 × 70.
        baza.Izvrsi("INSERT INTO DostavniceDobavljaca (ID, Broj, Datum, Partner, storno, Ukupno, Porez, Sveukupno) VALUES (1, 1, @p0, 1, 0, 280, 70, 350)", New Date(2026, 3, 12))
        baza.Izvrsi("INSERT INTO DostavniceDobavljacaArtikli (IDDostavnica, IDArtikal, Sifra, Naziv, Kolicina, Kupovna, Rabat, NabCijena, PorezNabava, rbr, Mjera) VALUES (1, 1, 'A-001', 'Vijak M8', 4, 70, 0, 70, 70, 1, 0)")
        Dim ispis As New Printanje
        ispis.DostavniceDobavljaca({1})
        Dim datoteka As String = Path.Combine(baza.Folder, "dostavnica.xml")
        Assert.True(New ExportExcel().DostavniceDobavljacaExportExcel(datoteka, ispis))
        ' Under "Ukupno" the item's 280 net with its 70 tax.
        Assert.Equal(350D, Decimal.Parse(Procitaj(datoteka, "//ss:Row[ss:Cell/ss:Data='A-001']/ss:Cell[@ss:Index = //ss:Cell[ss:Data='Ukupno']/@ss:Index]/ss:Data"), Globalization.CultureInfo.InvariantCulture))
    End Sub

    <Fact>
    Public Sub KnjigaKPI_UExcelXml_StavkeIspodSvojihKolona()
        ' A supplier's invoice on account (280 + 70) and one paid in cash (60 + 15); the first cell of a value is the item row's.
        UpisiUlazniRacun(baza, 1, New Date(2026, 3, 12), 1, 4D, 70D)
        UpisiUlazniRacun(baza, 2, New Date(2026, 3, 13), 1, 1D, 60D)
        ' Moves invoice 2 to payment method 1, which is the cash one in this test.
        baza.Izvrsi("UPDATE UFakture SET IDNacPlac = 1 WHERE ID = 2")
        Dim ispis As New Printanje
        ispis.KPI(od, [do], True)
        Dim datoteka As String = Path.Combine(baza.Folder, "kpi.xml")
        Assert.True(New ExportExcel().ObrazacKPI(datoteka, od, [do], ispis))
        ' Index values come back as strings. 125 is the seeded sales invoice's total with tax, the
        ' figure the .xls invoice test checks, in column 9.
        Assert.Equal("9", Procitaj(datoteka, "//ss:Cell[ss:Data=125]/@ss:Index"))
        ' The 350 on account and the 75 in cash both sit in column 15.
        Assert.Equal("15", Procitaj(datoteka, "//ss:Cell[ss:Data=350]/@ss:Index"))
        Assert.Equal("15", Procitaj(datoteka, "//ss:Cell[ss:Data=75]/@ss:Index"))
    End Sub

    <Fact>
    Public Sub RobnaKartica_UExcelXml_VrijednostiIspodUlazaIIzlaza()
        UpisiUlazniRacun(baza, 1, New Date(2026, 3, 5), 1, 4D, 70D)
        Dim ispis As New Printanje
        ' The card for the period holds the purchase of 4 × 70 = 280 and the seeded sale of 100.
        ispis.IzvjestajiRobnaKartica(od, [do])
        Dim datoteka As String = Path.Combine(baza.Folder, "kartica.xml")
        Assert.True(New ExportExcel().RobnaKarticaExportExcelSinglePage(datoteka, od, [do], True, False, False, ispis))
        ' The purchase of 280 under "Ulaza", the sale of 100 under "Izlaza".
        Assert.Equal(Procitaj(datoteka, "//ss:Cell[ss:Data='Ulaza']/@ss:Index"), Procitaj(datoteka, "//ss:Cell[ss:Data=280]/@ss:Index"))
        Assert.Equal(Procitaj(datoteka, "//ss:Cell[ss:Data='Izlaza']/@ss:Index"), Procitaj(datoteka, "//ss:Cell[ss:Data=100]/@ss:Index"))
    End Sub

    <Fact>
    Public Sub KarticeArtikala_UExcelXml_DonosSaldaPodSaldom()
        ' Bought before the period, so the card carries a value over, on one sheet and on the item's own.
        UpisiUlazniRacun(baza, 1, New Date(2026, 2, 5), 1, 4D, 70D)
        Dim ispis As New Printanje
        ispis.IzvjestajiKarticeArtikala({1}, od, [do], False, False)
        Dim datoteke() As String = {Path.Combine(baza.Folder, "kartice.xml"), Path.Combine(baza.Folder, "kartice_listovi.xml")}
        ' The single-sheet and the per-article export are both checked with the same XPath below.
        Assert.True(New ExportExcel().KarticeArtikalaExportExcelSinglePage(datoteke(0), od, [do], False, False, ispis))
        Assert.True(New ExportExcel().KarticeArtikalaExportExcelMultiPage(datoteke(1), od, [do], False, False, ispis))
        For Each datoteka As String In datoteke
            ' The carry-over row's last cell must sit in the "Saldo" column, shown by their
            ' matching ss:Index.
            Assert.Equal(Procitaj(datoteka, "//ss:Cell[ss:Data='Saldo']/@ss:Index"), Procitaj(datoteka, "//ss:Row[ss:Cell/ss:Data='Donos iz prethodnog razdoblja']/ss:Cell[last()]/@ss:Index"))
        Next
    End Sub

    <Fact>
    Public Sub BankovniIzvod_UExcelXml_UkupnoUplataIIsplata()
        ' A statement of 100 paid in and 40 paid out, on one sheet and on its own.
        baza.Izvrsi("INSERT INTO Zirac (ID, Ziro, IBAN, IDValuta, Osnovni) VALUES (1, '1234567', 'HR1210010051863000160', 1, 1)")
        ' Opening balance 0, 100 paid in and 40 paid out, so a closing balance of 60; @p0 supplies
        ' both dates.
        baza.Izvrsi("INSERT INTO BankaIzvodi (ID, IDZirac, RedniBroj, DatumUnosa, DatumIzvadka, BrojRacun, PocetnoStanje, ZavrsnoStanje, UkupnoUplata, UkupnoIsplata) " &
                    "VALUES (1, 1, 1, @p0, @p0, '1234567', 0, 60, 100, 40)", New Date(2026, 3, 12))
        Dim ispis As New Printanje
        ispis.IzvodiBanaka({1})
        Dim datoteke() As String = {Path.Combine(baza.Folder, "izvod.xml"), Path.Combine(baza.Folder, "izvod_listovi.xml")}
        Assert.True(New ExportExcel().BankaIzvodiExportExcelSinglePage(datoteke(0), ispis))
        Assert.True(New ExportExcel().BankaIzvodiExportExcelMultiPage(datoteke(1), ispis))
        For Each datoteka As String In datoteke
            ' The amount is the labelled row's second cell and is compared as text, so it must be
            ' written without decimals.
            Assert.Equal("100", Procitaj(datoteka, "//ss:Row[ss:Cell/ss:Data='UKUPNO UPLATA :']/ss:Cell[2]/ss:Data"))
            Assert.Equal("40", Procitaj(datoteka, "//ss:Row[ss:Cell/ss:Data='UKUPNO ISPLATA :']/ss:Cell[2]/ss:Data"))
        Next
    End Sub

    <Fact>
    Public Sub AvansniRacun_UXls()
        UpisiPonudu(baza, 1, 1, New Date(2026, 3, 12), 1, 1, 2D, 50D)
        Dim ispis As New Printanje
        ' The advance invoice is saved inside the Using block, so its IDAvansRacun is read before
        ' the object is disposed.
        Using a As New NovaAvansniRacun(1)
            a.NacinPlacanja = 0
            a.Uplata = 125D
            Assert.True(a.SpremiRacun())
            ispis.AvansniRacuni(False, True, {a.IDAvansRacun}, True)
        End Using
        ' Only the three basic item columns, with the tax summary and a text after the items.
        For Each k As Kolona In bPredlozakFaktura.RedosljedKolona
            If k.NazivKolone = "RedniBroj" OrElse k.NazivKolone = "Sifra" Then k.Vidljiva = False
        Next
        bPredlozakFaktura.FakturaPredujamTekstPoslijeArtikala = "Hvala na uplati"
        Try
            Dim datoteka As String = Path.Combine(baza.Folder, "predujam.xls")
            Assert.True(New ExportExcelNPOI().ExcelIzvozRacunPredujam(datoteka, ispis.Tablica, ispis.TablicaArtikli, ispis.TablicaArtikli1, True, True, False, bPredlozakFaktura))
            Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
                Dim list = New HSSFWorkbook(f).GetSheetAt(0)
                Dim celije = list.Cast(Of NPOI.SS.UserModel.IRow).SelectMany(Function(r) r.Cells).ToList
                Assert.Contains(celije, Function(c) c.CellType = NPOI.SS.UserModel.CellType.String AndAlso c.StringCellValue = "Kupac Jedan d.o.o.")
                Assert.Contains(celije, Function(c) c.CellType = NPOI.SS.UserModel.CellType.String AndAlso c.StringCellValue = "Hvala na uplati")
            End Using
        Finally
            ' Reloads the templates even when an assertion fails, undoing the column and text
            ' changes.
            Pokretanje.UcitajPredloske()
        End Try
    End Sub

    <Fact>
    Public Sub NabavaPoRacunima_BezRazvrstavanja_UXls()
        Dim ispis As New Printanje
        ispis.NabVrijednostProdaje(od, [do], 0, 0, 3, False, False)
        Dim datoteka As String = Path.Combine(baza.Folder, "nabava.xls")
        ' Even without grouping, the export must produce a sheet named "Artikli".
        Assert.True(New ExportExcelNPOI().ExcelIzvozNabavaPoRacunima(datoteka, ispis.Tablica, ispis.TablicaArtikli, 0, False, False, od, [do], 0))
        Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
            Assert.NotNull(New HSSFWorkbook(f).GetSheet("Artikli"))
        End Using
    End Sub

    <Fact>
    Public Sub KarticeIKnjigaDugovanja_UXls_ListPoPartneruIstogNaziva()
        ' Partner 2's name differs from partner 1's only by a colon, which a sheet name may not hold.
        UpisiPartnera(baza, 2, "Kupac: Jedan d.o.o.")
        UpisiRacun(baza, 2, 8, New Date(2026, 3, 11), 2, 1, 1D, 50D)
        Dim kartice As New Printanje, knjiga As New Printanje
        kartice.KarticePartnera({1, 2}, od, [do], True, 0, String.Empty)
        knjiga.KnjigaDugovanja(True, String.Empty, True, True, od, [do], False)
        Dim datoteke() As String = {Path.Combine(baza.Folder, "kartice.xls"), Path.Combine(baza.Folder, "knjiga.xls")}
        Assert.True(New ExportExcelNPOI().KarticePartneraExportExcelMultiPage(datoteke(0), od, [do], True, 0, kartice))
        Assert.True(New ExportExcelNPOI().KnjigeDugovanja(datoteke(1), knjiga))
        For Each datoteka As String In datoteke
            Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
                ' Both the partner cards and the debt book need one sheet per partner, two in all.
                Assert.Equal(2, New HSSFWorkbook(f).NumberOfSheets)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub KnjigaURA_UExcelXml_RacunDanPrijeRazdobljaSamoUDonosu()
        ' Entered at 10:00 on the day before the period: 350 carried over, and 75 in the period.
        UpisiUlazniRacun(baza, 1, New Date(2026, 2, 28, 10, 0, 0), 1, 4D, 70D)
        UpisiUlazniRacun(baza, 2, New Date(2026, 3, 12), 1, 1D, 60D)
        Dim ispis As New Printanje
        ispis.URA(od, [do])
        Dim datoteka As String = Path.Combine(baza.Folder, "ura.xml")
        Assert.True(New ExportExcel().ObrazacURA(datoteka, od, [do], ispis))
        ' The UKUPNO row's fifth cell is the gross total.
        Assert.Equal(425D, Decimal.Parse(Procitaj(datoteka, "//ss:Row[ss:Cell/ss:Data='UKUPNO']/ss:Cell[5]/ss:Data"), Globalization.CultureInfo.InvariantCulture))
    End Sub

    <Fact>
    Public Sub Ponuda_UExcelXml_VlastitaNumeracija()
        ' <D>, <M> and <G>: the day, the month and the year's last digits, unpadded.
        bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.CustomString
        bOpcijeTvrtka.NumeriranjeCustomString = "<B>-<D>.<M>.<G>"
        UpisiPonudu(baza, 1, 1, New Date(2026, 3, 12), 1, 1, 2D, 50D)
        Call New PredlozakPonuda().UcitajOpcije("<root><Opcije/></root>", False)
        Dim ponuda As New Printanje
        ponuda.Ponude(False, True, {1}, 0, True)
        Dim datoteka As String = Path.Combine(baza.Folder, "ponuda.xml")
        Assert.True(New ExportExcel().PonudaExportExcel(datoteka, ponuda))
        ' With number 1 on 12 March 2026, "<B>-<D>.<M>.<G>" yields "1-12.3.26". The sheet name
        ' wraps it as "PONUDA br." … " (id1)".
        Assert.Equal("PONUDA br.1-12.3.26 (id1)", Procitaj(datoteka, "/ss:Workbook/ss:Worksheet/@ss:Name"))
    End Sub

    <Fact>
    Public Sub Racun_UXls_BrojStupciIDodatniTekst()
        ' A custom number with the two-digit token, the total with tax shown, no ordinal and no code column, and an extra text under the tax summary.
        bOpcijeTvrtka.FakturaIspisFiskal = False
        bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.CustomString
        ' <BB> pads the number to two digits and <GGGG> gives the full year. The expected sheet
        ' name "07-2026" implies that the seeded invoice is number 7.
        bOpcijeTvrtka.NumeriranjeCustomString = "<BB>-<GGGG>"
        For Each k As Kolona In bPredlozakFaktura.RedosljedKolona
            If k.NazivKolone = "PorezPlusIznos" Then k.Vidljiva = True
            If k.NazivKolone = "RedniBroj" OrElse k.NazivKolone = "Sifra" Then k.Vidljiva = False
        Next
        bPredlozakFaktura.RacunTXTDodatni = "Hvala na povjerenju"
        Try
            kFakture = New Fakture(Enumi.iSustav.Veleprodaja)
            Dim ispis As New Printanje
            ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja, True)
            Dim datoteka As String = Path.Combine(baza.Folder, "racun.xls")
            Assert.True(New ExportExcelNPOI().ExcelIzvozRacun(datoteka, ispis.Tablica, ispis.TablicaArtikli, ispis.TablicaArtikli1, True, True, False))
            Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
                Dim list = New HSSFWorkbook(f).GetSheetAt(0)
                ' Sheet name: the custom number followed by the document's ID.
                Assert.Equal("07-2026 (id1)", list.SheetName)
                Dim celije = list.Cast(Of NPOI.SS.UserModel.IRow).SelectMany(Function(r) r.Cells).ToList
                Dim red = (From r As NPOI.SS.UserModel.IRow In list Where r.Cells.Any(Function(c) c.CellType = NPOI.SS.UserModel.CellType.String AndAlso c.StringCellValue = "Vijak M8")).Single
                ' 100 net and 25 tax: the total with tax is a number.
                Assert.Contains(red.Cells, Function(c) c.CellType = NPOI.SS.UserModel.CellType.Numeric AndAlso c.NumericCellValue = 125.0)
                Assert.Contains(celije, Function(c) c.CellType = NPOI.SS.UserModel.CellType.String AndAlso c.StringCellValue = "Hvala na povjerenju")
                ' With no discount rows, the net amount is the first totals row and draws the line above the totals.
                Dim neto = celije.Single(Function(c) c.CellType = NPOI.SS.UserModel.CellType.String AndAlso c.StringCellValue = bTrenutniJezik.IznosUkupno)
                Assert.Equal(NPOI.SS.UserModel.BorderStyle.Thin, neto.CellStyle.BorderTop)
            End Using
        Finally
            Pokretanje.UcitajPredloske()
        End Try
    End Sub

    <Fact>
    Public Sub DostavnicaDobavljaca_UXls_DatumBezAdresePartnera()
        ' A supplier known by name only: the date is the last cell of the partner block.
        baza.Izvrsi("INSERT INTO Partneri (ID, Naziv) VALUES (2, 'Dobavljac Dva')")
        baza.Izvrsi("INSERT INTO DostavniceDobavljaca (ID, Broj, Datum, Partner, storno, Ukupno, Porez, Sveukupno) VALUES (1, 1, @p0, 2, 0, 280, 70, 350)", New Date(2026, 3, 12))
        baza.Izvrsi("INSERT INTO DostavniceDobavljacaArtikli (IDDostavnica, IDArtikal, Sifra, Naziv, Kolicina, Kupovna, Rabat, NabCijena, PorezNabava, rbr, Mjera) VALUES (1, 1, 'A-001', 'Vijak M8', 4, 70, 0, 70, 70, 1, 0)")
        Dim ispis As New Printanje
        ispis.DostavniceDobavljaca({1})
        Dim datoteka As String = Path.Combine(baza.Folder, "dostavnica.xls")
        Assert.True(New ExportExcelNPOI().ExcelIzvozDostavniceDobavljaca(datoteka, ispis.Tablica, ispis.TablicaArtikli))
        Using f As New FileStream(datoteka, FileMode.Open, FileAccess.Read)
            ' Row 2 and cell 4 are zero-based, so this is the third row and fifth cell, where the
            ' date lands when there is no address.
            Dim datum = New HSSFWorkbook(f).GetSheetAt(0).GetRow(2).GetCell(4)
            ' Excel keeps dates as OLE Automation serial numbers, so the cell's Double must equal
            ' ToOADate of the note's date.
            Assert.Equal(New Date(2026, 3, 12).ToOADate(), datum.NumericCellValue)
            Assert.Equal("dd.mm.yyyy", datum.CellStyle.GetDataFormatString())
        End Using
    End Sub

End Class
