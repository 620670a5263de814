' Builds an Excel 97 (.xls) workbook of incoming invoices, one sheet per invoice, and saves it
' either as an .xls file or as HTML converted from that workbook. Invoice headers come from one
' DataTable sorted by Broj. Item rows for each invoice are picked from a second DataTable by
' IDFakture. Cell styles are created once on the workbook and shared by every sheet. Merge ranges
' are collected per sheet and applied only after that sheet's cells are written. A separate helper
' counts the visible item columns of the offer template from its column-visibility settings.
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel
Imports System.IO
Imports System.Drawing
Imports NPOI.HPSF
Imports NPOI.SS.Util
Imports NPOI.SS.Converter
Imports Serilog

Partial Public Class ExportExcelNPOI
    ''' <summary>
    ''' Counts columns from the offer template. Four columns are always counted (the unconditional
    ''' increments), plus one for each of the ten optional keys that ArtikliKolonaVidljiva reports
    ''' as visible, so the result lies between 4 and 14. Example: if only Sifra and Mjera are
    ''' visible, the result is 4 + 2 = 6.
    ''' </summary>
    Private Function PonudaBrojKolona() As Integer
        Dim brojKolona As Integer = 0

        If bPredlozakPonuda.ArtikliKolonaVidljiva("RedniBroj") = True Then brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("Sifra") = True Then brojKolona = brojKolona + 1
        ' Counted whether or not any template setting is on; it sits between the Sifra and
        ' KataloskiBroj checks.
        brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("KataloskiBroj") = True Then brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("Mjera") = True Then brojKolona = brojKolona + 1
        ' Two more columns are counted unconditionally here.
        brojKolona = brojKolona + 1
        brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") = True Then brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") = True Then brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") = True Then brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") = True Then brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") = True Then brojKolona = brojKolona + 1
        If bPredlozakPonuda.ArtikliKolonaVidljiva("PoreznaStopa") = True Then brojKolona = brojKolona + 1
        ' The last unconditional column, counted after all optional ones.
        brojKolona = brojKolona + 1

        Return brojKolona
    End Function

    ''' <summary>
    ''' Writes every row of _Tablica as its own sheet and fills it with the matching rows of
    ''' _TablicaArtikli, then saves to strFileName as .xls, or as HTML when JeHtml is True. The
    ''' steps run in this order: workbook properties and styles, then one pass per invoice (party
    ''' block, title, item table, totals, merges), then the save.
    ''' </summary>
    Function ExcelIzvozUlazni(ByVal strFileName As String, ByVal _Tablica As DataTable, ByVal _TablicaArtikli As DataTable, Optional ByVal JeHtml As Boolean = False) As Boolean
        Dim hssfworkbook As HSSFWorkbook = New HSSFWorkbook()

        'ispunjavanje podataka o workbooku
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        ' The company name from bOpcijeTvrtka goes into the workbook's document summary
        ' properties; author and title are set on the summary information below.
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        hssfworkbook.DocumentSummaryInformation = dsi

        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Ulazni račun"
        hssfworkbook.SummaryInformation = si

        ' Number of columns in the item table: the headers run from column 0 to 14, so 15 in all.
        ' Column 14 is BrojKol - 1, the totals amounts are merged over columns 13 and 14 (BrojKol -
        ' 2 to BrojKol - 1), and their labels over columns 1 to 12 (BrojKol - 3). A column added to
        ' the header and item rows must also raise this value.
        Dim BrojKol As Integer = 15
        ' Called before any bTrenutniJezik label is read for the item headers and totals.
        bTrenutniJezik.UcitajOsnovni()

        ' Holds one sheet's merge ranges. It is cleared at the start of each invoice and applied
        ' at the end of that invoice, so no ranges carry over to the next sheet.
        Dim kolekcijaSpajanja As New List(Of CellRangeAddress)()
        ' An empty filter with sort "Broj" returns every header row in ascending Broj order, so
        ' sheets are added in invoice-number order.
        Dim sviRacuni As DataRow() = _Tablica.Select(String.Empty, "Broj")
        Dim broj As String
        Dim naslov As String
        Dim ImeSheet As String

        Dim sheet1 As ISheet
        Dim DataFormatNpois As IDataFormat
        Dim styleNormalniFontFim As ICellStyle
        Dim styleBrojkeFim As ICellStyle
        Dim dataFormatBrojke As String
        Dim styleKomade As ICellStyle
        Dim dataFormatBrojkeKomada As String
        Dim stylePoljeIznosaBoldFim As ICellStyle
        Dim styleUkupno As ICellStyle
        Dim styleUkupnoPoljeIznosaFim As ICellStyle
        Dim styleUkupnoPoljeIznosaFimBold As ICellStyle
        Dim styleUkupnoPoljeIznosaFimGornja As ICellStyle
        Dim styleSheetHeaderFim As ICellStyle
        Dim styleSheetHeaderDesnoFim As ICellStyle
        Dim styleDodatno As ICellStyle
        Dim styleNaslov As ICellStyle
        Dim styleDatumFim As ICellStyle
        Dim styleImePrezimeFim As ICellStyle
        Dim rowIndexFim As Integer
        Dim rowFim As IRow
        Dim eventOwner1Fim As ICell
        Dim sviPodaci() As DataRow
        ' Set to True when the Dodatno text is placed in the first of its two possible rows, so
        ' the second row skips it. It is declared outside the invoice loop, so its value carries
        ' from one invoice to the next.
        Dim DodatnoPresaoGornju As Boolean

            'dajemo formate i tipove stila

            DataFormatNpois = hssfworkbook.CreateDataFormat()
            ' All styles are created once, before the invoice loop, and reused on every sheet. An
            ' .xls workbook allows only a limited number of cell styles, so the style count stays
            ' fixed however many invoices are exported.
            styleNormalniFontFim = hssfworkbook.CreateCellStyle
            ' The font comes from the invoice template and the colour from the offer template.
            styleNormalniFontFim.SetFont(KreirajFont(hssfworkbook, bPredlozakFaktura.FakturaFontM, bPredlozakPonuda.PonudaBojaContent))
            ' A thin top border, in the template colour, separates item rows only when the
            ' template asks for it.
            If bPredlozakPonuda.PonudaGraniceArtikli = True Then
                styleNormalniFontFim.BorderTop = BorderStyle.Thin
                styleNormalniFontFim.TopBorderColor = KreirajBoju(hssfworkbook, bPredlozakPonuda.IspisPonudaBojaArtikli)
            End If
            styleNormalniFontFim.WrapText = True
            Dim styleDugiOpis As ICellStyle = hssfworkbook.CreateCellStyle
            ' CloneStyleFrom copies font, borders and wrapping, so each derived style starts from
            ' the base and overrides only what differs.
            styleDugiOpis.CloneStyleFrom(styleNormalniFontFim)
            styleDugiOpis.BorderTop = BorderStyle.None

            ' zaokruzivanje na dva decimalna mjesta
            styleBrojkeFim = hssfworkbook.CreateCellStyle
            styleBrojkeFim.CloneStyleFrom(styleNormalniFontFim)
            ' Amount cells are right-aligned and otherwise match the base item style.
            styleBrojkeFim.Alignment = HorizontalAlignment.Right
            Dim styleNormalniPrelom As ICellStyle = hssfworkbook.CreateCellStyle
            styleNormalniPrelom.CloneStyleFrom(styleNormalniFontFim)
            styleNormalniPrelom.WrapText = True
            ' Two decimals with thousands grouping. For example, 1234.5 displays as 1,234.50, with
            ' separators following the viewer's locale.
            dataFormatBrojke = "###,###,##0.00"
            styleBrojkeFim.DataFormat = DataFormatNpois.GetFormat(dataFormatBrojke)

            ' zaokruzivanje na tri decimalna mjesta
            styleKomade = hssfworkbook.CreateCellStyle
            styleKomade.CloneStyleFrom(styleNormalniFontFim)
            styleKomade.Alignment = HorizontalAlignment.Right
            ' Quantities get three decimals. For example, 2.5 displays as 2.500.
            dataFormatBrojkeKomada = "###,###,##0.000"
            styleKomade.DataFormat = DataFormatNpois.GetFormat(dataFormatBrojkeKomada)

            styleUkupnoPoljeIznosaFimBold = hssfworkbook.CreateCellStyle
            stylePoljeIznosaBoldFim = hssfworkbook.CreateCellStyle
            ' The template decides whether the total labels are bold; everything else about the
            ' font stays the same as the base font.
            If bPredlozakPonuda.PonudaUkupnoBold = True Then
                stylePoljeIznosaBoldFim.SetFont(KreirajFont(hssfworkbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakPonuda.PonudaBojaContent))
            Else
                stylePoljeIznosaBoldFim.SetFont(KreirajFont(hssfworkbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Regular), bPredlozakPonuda.PonudaBojaContent))
            End If
            stylePoljeIznosaBoldFim.Alignment = HorizontalAlignment.Right
            styleUkupno = hssfworkbook.CreateCellStyle
            styleUkupno.CloneStyleFrom(stylePoljeIznosaBoldFim)
            ' The first totals row uses a top border to separate the totals from the item table.
            styleUkupno.BorderTop = BorderStyle.Thin

            styleUkupnoPoljeIznosaFim = hssfworkbook.CreateCellStyle
            styleUkupnoPoljeIznosaFim.CloneStyleFrom(stylePoljeIznosaBoldFim)
            styleUkupnoPoljeIznosaFim.Alignment = HorizontalAlignment.Right
            ' Carries the label font but adds the two-decimal number format, for the total
            ' amounts.
            styleUkupnoPoljeIznosaFim.DataFormat = DataFormatNpois.GetFormat(dataFormatBrojke)

            ' Always bold, whatever PonudaUkupnoBold says; the column-header styles below are
            ' cloned from it.
            styleUkupnoPoljeIznosaFimBold.SetFont(KreirajFont(hssfworkbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakPonuda.PonudaBojaContent))

            styleUkupnoPoljeIznosaFimGornja = hssfworkbook.CreateCellStyle
            styleUkupnoPoljeIznosaFimGornja.CloneStyleFrom(styleUkupnoPoljeIznosaFim)
            ' The top border matches styleUkupno, so the first totals row has a continuous line
            ' across the labels and the amount.
            styleUkupnoPoljeIznosaFimGornja.BorderTop = BorderStyle.Thin
            'StyleNaslovi
            styleSheetHeaderFim = hssfworkbook.CreateCellStyle
            ' The header cells are bold with a top and a bottom border; the right-aligned variant
            ' is used above numeric columns.
            styleSheetHeaderFim.CloneStyleFrom(styleUkupnoPoljeIznosaFimBold)
            styleSheetHeaderFim.BorderBottom = BorderStyle.Thin
            styleSheetHeaderFim.BorderTop = BorderStyle.Thin
            styleSheetHeaderDesnoFim = hssfworkbook.CreateCellStyle
            styleSheetHeaderDesnoFim.CloneStyleFrom(styleSheetHeaderFim)
            styleSheetHeaderDesnoFim.Alignment = HorizontalAlignment.Right

            styleDodatno = hssfworkbook.CreateCellStyle
            ' This style is built for additional text, with its own font and colour, and an
            ' optional top line taken from the template.
            styleDodatno.SetFont(KreirajFont(hssfworkbook, bPredlozakFaktura.FakturaFontDodatno, bPredlozakFaktura.FakturaFontDodatnoBoja))
            styleDodatno.WrapText = True
            If bPredlozakPonuda.PonudaArtikliDodatnoCrta = True Then
                styleDodatno.BorderTop = BorderStyle.Thin
                styleDodatno.TopBorderColor = KreirajBoju(hssfworkbook, bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja)
            End If

            styleNaslov = hssfworkbook.CreateCellStyle
            ' The title font is centred. The date and party styles below are cloned from it and
            ' left-aligned.
            styleNaslov.SetFont(KreirajFont(hssfworkbook, bPredlozakFaktura.FakturaFontNaslov, bPredlozakFaktura.FakturaFontDodatnoBoja))
            styleNaslov.Alignment = HorizontalAlignment.Center

            styleDatumFim = hssfworkbook.CreateCellStyle
            styleDatumFim.CloneStyleFrom(styleNaslov)
            ' In an Excel number format, mm between dd and yyyy means month, so the date cell
            ' shows day.month.year.
            styleDatumFim.DataFormat = DataFormatNpois.GetFormat("dd.mm.yyyy")
            styleDatumFim.Alignment = HorizontalAlignment.Left

            styleImePrezimeFim = hssfworkbook.CreateCellStyle
            styleImePrezimeFim.CloneStyleFrom(styleNaslov)
            styleImePrezimeFim.Alignment = HorizontalAlignment.Left
        ' Each invoice header row produces one sheet.
        For f As Integer = 0 To sviRacuni.Length - 1
            Dim stavka As DataRow = sviRacuni(f)

            Dim KurentIDuRacunu As Integer = kGlavna.DajParametarOsnovneValute("Id", CDate(stavka("Datum")))
            kolekcijaSpajanja.Clear()

            ' The "00#" format pads the number to at least three digits and then adds "/" and the
            ' four-digit year of Datum. Broj 7 becomes 007/ followed by the year; Broj 1234 stays
            ' 1234.
            broj = Format(stavka("Broj"), "00#") & "/" & Format(stavka("Datum"), "yyyy")
            naslov = "ULAZNI RAČUN br." & broj
            ' Excel sheet names may not contain / or \, so both are replaced with _. The invoice
            ' ID is appended so that invoices with the same number and year still get different
            ' names.
            ImeSheet = broj.Replace("/", "_").Replace("\", "_") & " (id" & stavka("ID").ToString & ")"

            'do it only for 30 chars
            If ImeSheet.Length > 30 Then ImeSheet = ImeSheet.Substring(0, 30)

            sheet1 = hssfworkbook.CreateSheet(ImeSheet)

            ' The party block starts at row 2, which leaves rows 0 and 1 empty.
            rowIndexFim = 2

            'dodajemo partnera i datum
            rowFim = sheet1.CreateRow(rowIndexFim)
            ' The cell is created even when Partner is empty; only its value and style are
            ' skipped.
            eventOwner1Fim = rowFim.CreateCell(0)
            If stavka("Partner").ToString.Length > 0 Then
                eventOwner1Fim.SetCellType(CellType.String)
                eventOwner1Fim.SetCellValue(stavka("Partner").ToString)
                eventOwner1Fim.CellStyle = styleImePrezimeFim
            End If
            eventOwner1Fim = rowFim.CreateCell(2)
            eventOwner1Fim.SetCellType(CellType.String)
            eventOwner1Fim.SetCellValue("Datum :")
            eventOwner1Fim.CellStyle = styleImePrezimeFim
            ' "Datum :" is merged over columns 2 to 3, and the date value over columns 4 to
            ' BrojKol - 1.
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 2, 3))
            eventOwner1Fim = rowFim.CreateCell(4)
            ' CDate stores the date as a numeric Excel date, so styleDatumFim's format controls
            ' how it is shown.
            eventOwner1Fim.SetCellValue(CDate(stavka("Datum")))
            eventOwner1Fim.CellStyle = styleDatumFim
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 4, BrojKol - 1))
            rowIndexFim = rowIndexFim + 1

            'dodajemo adresu partnera
            rowFim = sheet1.CreateRow(rowIndexFim)

            ' The address row is always created, so the rows below keep fixed positions whether or
            ' not there is an address.
            If stavka("Adresa").ToString.Length > 0 Then
                eventOwner1Fim = rowFim.CreateCell(0)
                eventOwner1Fim.SetCellType(CellType.String)
                eventOwner1Fim.SetCellValue(stavka("Adresa").ToString)
                eventOwner1Fim.CellStyle = styleImePrezimeFim
            End If

            rowIndexFim = rowIndexFim + 1
            rowFim = sheet1.CreateRow(rowIndexFim)

            If stavka("Mjesto").ToString.Length > 0 Then
                eventOwner1Fim = rowFim.CreateCell(0)
                eventOwner1Fim.SetCellType(CellType.String)
                ' Drzava is checked for DBNull before its length is tested. "Drzava, Mjesto" is
                ' written only when both are present; otherwise only Mjesto is written.
                If Not IsDBNull(stavka("Drzava")) Then
                    If stavka("Drzava").ToString.Length > 0 Then
                        eventOwner1Fim.SetCellValue(stavka("Drzava").ToString & ", " & stavka("Mjesto").ToString)
                    Else
                        eventOwner1Fim.SetCellValue(stavka("Mjesto").ToString)
                    End If
                Else
                    eventOwner1Fim.SetCellValue(stavka("Mjesto").ToString)
                End If

                eventOwner1Fim.CellStyle = styleImePrezimeFim
            End If
            'MB , OIB
            rowIndexFim = rowIndexFim + 1
            rowFim = sheet1.CreateRow(rowIndexFim)
            ' PartnerIspisMBOIB = 0 prints the MB number; any other value prints the OIB, prefixed
            ' by the language label OIB_TEXT.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If stavka("Maticni").ToString.Length > 0 Then
                    eventOwner1Fim = rowFim.CreateCell(0)
                    eventOwner1Fim.SetCellType(CellType.String)
                    eventOwner1Fim.SetCellValue("MB : " & stavka("Maticni").ToString)
                    eventOwner1Fim.CellStyle = styleImePrezimeFim
                End If
            Else
                If stavka("OIB").ToString.Length > 0 Then
                    rowFim = sheet1.CreateRow(rowIndexFim)
                    eventOwner1Fim = rowFim.CreateCell(0)
                    eventOwner1Fim.SetCellType(CellType.String)
                    eventOwner1Fim.SetCellValue(bTrenutniJezik.OIB_TEXT & stavka("OIB").ToString)
                    eventOwner1Fim.CellStyle = styleImePrezimeFim
                End If
            End If

            rowIndexFim = rowIndexFim + 1
            rowFim = sheet1.CreateRow(rowIndexFim)

            ' With PartnerIspisDodatno on, a non-empty Dodatno goes in the row right after MB/OIB
            ' and sets the flag.
            If bOpcijeTvrtka.PartnerIspisDodatno = True Then
                If stavka("Dodatno").ToString.Length > 0 Then
                    eventOwner1Fim = rowFim.CreateCell(0)
                    eventOwner1Fim.SetCellType(CellType.String)
                    eventOwner1Fim.SetCellValue(stavka("Dodatno").ToString)
                    eventOwner1Fim.CellStyle = styleImePrezimeFim
                    DodatnoPresaoGornju = True
                End If
            End If

            rowIndexFim = rowIndexFim + 1
            rowFim = sheet1.CreateRow(rowIndexFim)
            ' The second Dodatno slot is used only when the first was not. Using it also moves
            ' rowIndexFim one row further, which pushes the title down.
            If Not DodatnoPresaoGornju Then
                If bOpcijeTvrtka.PartnerIspisDodatno = True Then
                    If stavka("Dodatno").ToString.Length > 0 Then
                        eventOwner1Fim = rowFim.CreateCell(0)
                        eventOwner1Fim.SetCellType(CellType.String)
                        eventOwner1Fim.SetCellValue(stavka("Dodatno").ToString)
                        eventOwner1Fim.CellStyle = styleImePrezimeFim
                        rowIndexFim = rowIndexFim + 1
                    End If
                End If
            End If
            eventOwner1Fim.CellStyle = styleImePrezimeFim
            'dodajemo broj 

            rowIndexFim = rowIndexFim + 2
            ' The title sits two rows below the last party row, leaving one blank row between
            ' them.
            rowFim = sheet1.CreateRow(rowIndexFim)
            eventOwner1Fim = rowFim.CreateCell(0)
            eventOwner1Fim.SetCellType(CellType.String)
            eventOwner1Fim.SetCellValue(naslov)
            eventOwner1Fim.CellStyle = styleNaslov
            ' The title is merged across all item-table columns, 0 to BrojKol - 1.
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 0, BrojKol - 1))

            ' Two more rows down, again leaving one row blank.
            rowIndexFim = rowIndexFim + 2

            'dodajem podatke o Partner BrojRacuna
            rowFim = sheet1.CreateRow(rowIndexFim)
            ' The supplier's own invoice number gets a row only when PartnerBroj is non-empty.
            ' Otherwise the column-header row takes this same index.
            If stavka("PartnerBroj").ToString.Length > 0 Then
                rowFim = sheet1.CreateRow(rowIndexFim)
                eventOwner1Fim = rowFim.CreateCell(0)
                eventOwner1Fim.SetCellType(CellType.String)
                eventOwner1Fim.SetCellValue("DOBAVLJAČEV BROJ RAČUNA : " & stavka("PartnerBroj").ToString)
                eventOwner1Fim.CellStyle = styleNormalniFontFim
                kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 0, BrojKol - 1))
                rowIndexFim = rowIndexFim + 1
            End If

            ' The column-header row of the item table.
            rowFim = sheet1.CreateRow(rowIndexFim)

            'dodajem vrijednost
            Dim vrijednostNaslova As Integer = 0

            ' Column 0 holds the article name. SetColumnWidth counts in 1/256 of a character, so
            ' 40 * 256 means 40 characters.
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.NazivArtikla)
            sheet1.SetColumnWidth(vrijednostNaslova, 40 * 256)
            vrijednostNaslova = vrijednostNaslova + 1
            ' Column 1's width is set before its header cell is written; each later block sets the
            ' width of the column it writes.
            sheet1.SetColumnWidth(vrijednostNaslova, 20 * 256)
            'dodajem vrijednost
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderFim
            ' The headers take their text from bTrenutniJezik, so their language follows what
            ' UcitajOsnovni loaded.
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Sifra)
            vrijednostNaslova = vrijednostNaslova + 1
            ' Column 2, the unit of measure, is 10 characters wide.
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.MjernaJedinica)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            ' Columns 3 to 14 are 10 characters wide with right-aligned headers, to match the
            ' right-aligned numbers below them.
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Kolicina)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Global_KupovnaCijena)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Global_KupovnaUkupno)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            ' The RabatIznos header in column 6 uses the left-aligned header style, unlike its
            ' neighbours.
            eventOwner1Fim.CellStyle = styleSheetHeaderFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.RabatIznos)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)

            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.IznosIznos)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.PopustIznos)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.IznosUkupno)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Global_PoreznaStopa)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Global_Porez)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Global_Sveukupno)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            eventOwner1Fim.SetCellValue(bTrenutniJezik.Global_Ovisni)
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1

            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleSheetHeaderDesnoFim
            ' Column 14 is the last item column, index BrojKol - 1. Its header is a fixed text,
            ' not a language label.
            eventOwner1Fim.SetCellValue("Prodajna cijena")
            sheet1.SetColumnWidth(vrijednostNaslova, 10 * 256)
            vrijednostNaslova = vrijednostNaslova + 1


            rowIndexFim = rowIndexFim + 1
            ' Items are chosen by IDFakture equal to this invoice's ID and sorted by rbr, so they
            ' appear in line-number order.
            sviPodaci = _TablicaArtikli.Select("IDFakture = " & stavka("ID").ToString, "rbr")

            ' Each item becomes one row whose columns follow the header order 0 to 14 exactly.
            For br As Integer = 0 To sviPodaci.Length - 1
                vrijednostNaslova = 0
                rowFim = sheet1.CreateRow(rowIndexFim)
                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.CellStyle = styleNormalniFontFim
                eventOwner1Fim.SetCellValue(sviPodaci(br)("Naziv").ToString)
                vrijednostNaslova = vrijednostNaslova + 1

                'dodajem vrijednost
                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.CellStyle = styleNormalniFontFim
                ' Text columns 0 to 2 take Naziv, Sifra and Mjera as strings, using the base item
                ' style.
                eventOwner1Fim.SetCellValue(sviPodaci(br)("Sifra").ToString)
                vrijednostNaslova = vrijednostNaslova + 1
                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.CellStyle = styleNormalniFontFim
                eventOwner1Fim.SetCellValue(sviPodaci(br)("Mjera").ToString)
                vrijednostNaslova = vrijednostNaslova + 1
                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                ' Numeric cells are always created and styled. A value is set only when the source
                ' is non-empty, so a missing value leaves a blank, bordered cell.
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleKomade
                ' DBNull.ToString returns an empty string, so this length test also skips CDec for
                ' null values.
                If sviPodaci(br)("Kolicina").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Kolicina")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Cijena").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Cijena")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Cijena").ToString.Length > 0 AndAlso sviPodaci(br)("Kolicina").ToString.Length > 0 Then
                    ' Column 5 is Cijena × Kolicina. For example, 12.50 × 4 = 50.00.
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Cijena")) * CDec(sviPodaci(br)("Kolicina")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Rabat").ToString.Length > 0 AndAlso sviPodaci(br)("Kolicina").ToString.Length > 0 Then
                    ' Column 6 is Rabat × Kolicina, with Rabat taken per unit. For example, 1.25 ×
                    ' 4 = 5.00.
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Rabat")) * CDec(sviPodaci(br)("Kolicina")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Cijena").ToString.Length > 0 AndAlso sviPodaci(br)("Kolicina").ToString.Length > 0 AndAlso sviPodaci(br)("Rabat").ToString.Length > 0 AndAlso sviPodaci(br)("Kolicina").ToString.Length > 0 Then
                    ' Column 7 is the purchase total less the discount amount, from the same
                    ' fields. With the numbers above, 50.00 − 5.00 = 45.00.
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Cijena")) * CDec(sviPodaci(br)("Kolicina")) - CDec(sviPodaci(br)("Rabat")) * CDec(sviPodaci(br)("Kolicina")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                ' Columns 8 to 14 are copied from the item row without any calculation: Popust,
                ' Iznos, PorezStopaNabava, Porez, Ukupno, Ovisni and ProdCijena.
                If sviPodaci(br)("Popust").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Popust")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Iznos").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Iznos")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("PorezStopaNabava").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("PorezStopaNabava")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Porez").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Porez")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Ukupno").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Ukupno")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("Ovisni").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("Ovisni")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleBrojkeFim
                If sviPodaci(br)("ProdCijena").ToString.Length > 0 Then
                    eventOwner1Fim.SetCellValue(CDec(sviPodaci(br)("ProdCijena")))
                End If
                vrijednostNaslova = vrijednostNaslova + 1

                rowIndexFim = rowIndexFim + 1
            Next

            vrijednostNaslova = 0
            ' The totals block starts on the row right after the last item.
            rowFim = sheet1.CreateRow(rowIndexFim)

            vrijednostNaslova = 0
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.SetCellType(CellType.String)
            ' Column 0 carries the top-border style even when it stays empty, so the line above
            ' the totals reaches the left edge.
            eventOwner1Fim.CellStyle = styleUkupno

            ' The paid note is written only when Placeno is non-empty and equals 1. Here
            ' "dd.MM.yyyy" is a .NET format, in which MM is the month.
            If stavka("Placeno").ToString.Length > 0 AndAlso CInt(stavka("Placeno")) = 1 Then
                eventOwner1Fim.SetCellValue("Račun je plaćen " & Format(stavka("PlacenoDatum"), "dd.MM.yyyy"))
            End If

            'pokusaj spajanja dugog upisa

            vrijednostNaslova = 1
            ' Total labels start in column 1 and are merged up to BrojKol - 3, which is column 12.
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.SetCellType(CellType.String)
            eventOwner1Fim.CellStyle = styleUkupno
            eventOwner1Fim.SetCellValue(bTrenutniJezik.IznosUkupno)

            ' Cells 2 to 12 are created with the bordered style because a merged region's borders
            ' come from its cells' own styles; without them the top line would stop after column
            ' 1.
            For k As Integer = 2 To BrojKol - 3
                eventOwner1Fim = rowFim.CreateCell(k)
                eventOwner1Fim.SetCellType(CellType.String)
                eventOwner1Fim.CellStyle = styleUkupno
            Next
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 1, BrojKol - 3))

            ' Column 14 gets the bordered amount style before column 13 gets the value, so the
            ' merged 13–14 amount shows a continuous top line.
            vrijednostNaslova = BrojKol - 1
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.CellStyle = styleUkupnoPoljeIznosaFimGornja
            vrijednostNaslova = BrojKol - 2
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.SetCellType(CellType.Numeric)
            eventOwner1Fim.CellStyle = styleUkupnoPoljeIznosaFimGornja
            ' The net total comes from the invoice header's Iznos, not from a sum of the item
            ' rows.
            eventOwner1Fim.SetCellValue(CDec(stavka("Iznos")))
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, BrojKol - 2, BrojKol - 1))
            rowIndexFim = rowIndexFim + 1


            vrijednostNaslova = 0
            rowFim = sheet1.CreateRow(rowIndexFim)

            vrijednostNaslova = 1
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.SetCellType(CellType.String)
            eventOwner1Fim.CellStyle = stylePoljeIznosaBoldFim
            ' The tax-total row uses the border-less styles, so only the first totals row has the
            ' line above it.
            eventOwner1Fim.SetCellValue(bTrenutniJezik.PorezUkupno)

            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 1, BrojKol - 3))

            vrijednostNaslova = BrojKol - 2
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.SetCellType(CellType.Numeric)
            eventOwner1Fim.CellStyle = styleUkupnoPoljeIznosaFim
            ' Porez is written only when non-empty; otherwise the merged amount cell stays blank.
            If stavka("Porez").ToString.Length > 0 Then
                eventOwner1Fim.SetCellValue(CDec(stavka("Porez")))
            End If
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, BrojKol - 2, BrojKol - 1))
            rowIndexFim = rowIndexFim + 1

            vrijednostNaslova = 1
            rowFim = sheet1.CreateRow(rowIndexFim)
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.SetCellType(CellType.String)
            eventOwner1Fim.CellStyle = stylePoljeIznosaBoldFim
            ' The document total comes from Sveukupno on the invoice header.
            eventOwner1Fim.SetCellValue(bTrenutniJezik.DokumentUkupno)
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 1, BrojKol - 3))

            vrijednostNaslova = BrojKol - 2
            eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
            eventOwner1Fim.SetCellType(CellType.Numeric)
            eventOwner1Fim.CellStyle = styleUkupnoPoljeIznosaFim
            eventOwner1Fim.SetCellValue(CDec(stavka("Sveukupno")))
            kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, BrojKol - 2, BrojKol - 1))
            rowIndexFim = rowIndexFim + 1


            ' The dependent-costs row is added only when Ovisni is non-empty and not zero, so a
            ' zero amount adds no row.
            If stavka("Ovisni").ToString.Length > 0 AndAlso CDec(stavka("Ovisni")) <> 0 Then

                vrijednostNaslova = 1
                rowFim = sheet1.CreateRow(rowIndexFim)
                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.String)
                eventOwner1Fim.CellStyle = stylePoljeIznosaBoldFim
                eventOwner1Fim.SetCellValue("OVISNI TROŠKOVI :")
                kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, 1, BrojKol - 3))
                vrijednostNaslova = BrojKol - 2
                eventOwner1Fim = rowFim.CreateCell(vrijednostNaslova)
                eventOwner1Fim.SetCellType(CellType.Numeric)
                eventOwner1Fim.CellStyle = styleUkupnoPoljeIznosaFim
                eventOwner1Fim.SetCellValue(CDec(stavka("Ovisni")))
                kolekcijaSpajanja.Add(New CellRangeAddress(rowIndexFim, rowIndexFim, BrojKol - 2, BrojKol - 1))
            End If

            ' Merges are applied only after all cells exist. Each region is added in its own Try,
            ' so a region the sheet rejects is skipped and the remaining regions are still added.
            For rn As Integer = 0 To kolekcijaSpajanja.Count - 1
                Try
                    sheet1.AddMergedRegion(kolekcijaSpajanja(rn))
                Catch ex As Exception
                End Try
            Next

            vrijednostNaslova = 0
        Next


        ' FileMode.Create replaces any existing file at strFileName.
        If JeHtml = False Then
            Try
                Using fs As New FileStream(strFileName, FileMode.Create)
                    hssfworkbook.Write(fs)
                    fs.Close()
                End Using

            Catch ex As Exception
                ' The error text is shown to the user, and False tells the caller that nothing was
                ' saved.
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            'create the ExcelToHtmlConverter and set the hssfworkbook 
            Dim excelToHtmlConverter As ExcelToHtmlConverter = New ExcelToHtmlConverter()
            ' Column letters are hidden from the output, while row numbers and hidden rows and
            ' columns are included.
            excelToHtmlConverter.OutputColumnHeaders = False
            excelToHtmlConverter.OutputHiddenColumns = True
            excelToHtmlConverter.OutputHiddenRows = True
            excelToHtmlConverter.OutputLeadingSpacesAsNonBreaking = False
            excelToHtmlConverter.OutputRowNumbers = True
            ' UseDivsToSpan makes the converter render cell spans with div elements.
            excelToHtmlConverter.UseDivsToSpan = True

            ' ProcessWorkbook converts every sheet of the workbook, and Document.Save writes the
            ' resulting HTML to strFileName.
            excelToHtmlConverter.ProcessWorkbook(hssfworkbook)
            excelToHtmlConverter.Document.Save(strFileName)

        End If

        ' Returns True on every path that reaches this point. Write errors in the .xls branch are
        ' shown in a message box and return False above.
        Return True

    End Function

End Class
