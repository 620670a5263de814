' Builds an order workbook with one sheet per order row, then saves it either as an .xls file or
' as HTML. ExcelIzvozNarudzbenica first creates every cell style once. Then, for each order sorted
' by Broj, it formats the document number from the company numbering setting and writes the
' partner block, the title, an optional intro text, a header row, one row per item found in the
' item table by IDFakture, and an optional total and closing text. Merged regions for each sheet
' are gathered in a list and added only after that sheet's cells are written.
' NarudzbenicaBrojKolona counts the item columns the template turns on, and that count sets how
' far the title, text and total merges reach, so the header and item rows must add the same
' columns.
Imports System.Drawing.Text
Imports System.IO
Imports Tipovi
Imports System.Runtime.InteropServices
Imports NPOI.HSSF.UserModel
Imports NPOI.HPSF
Imports NPOI.HSSF.Record
Imports NPOI.SS.UserModel

Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Writes every row of _Tablica as its own sheet, with the item rows from _TablicaArtikli whose
    ''' IDFakture equals that order's ID. The result goes to strFileName as a binary .xls workbook,
    ''' or as an HTML document when JeHtml is True. Returns False only when the .xls write throws;
    ''' the HTML path has no handler, so its errors reach the caller.
    ''' </summary>
    Public Function ExcelIzvozNarudzbenica(ByVal strFileName As String, ByVal _Tablica As DataTable, ByVal _TablicaArtikli As DataTable, Optional ByVal JeHtml As Boolean = False) As Boolean

        ' HSSFWorkbook produces the legacy binary .xls format, which is also the input the HTML
        ' converter below reads.
        Dim workbook As New HSSFWorkbook()

        'Create new Document and set Author
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        ' The company name and the fixed author and title go into the file's document properties,
        ' not into any cell.
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        workbook.DocumentSummaryInformation = dsi
        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Narudžbenica"
        workbook.SummaryInformation = si

        Dim strBroj, strNazivDokumenta As String
        Dim iBrojKolona As Integer

        Dim iRedniBrojIndex As Integer
        Dim iBrojArtikliPrikazani As Integer


        ' Counted once from the template settings, so every sheet in the workbook shares the same
        ' column count and merge widths.
        iBrojKolona = NarudzbenicaBrojKolona()

        'broj dokumenta ovisno o načinu numeriranja
        bTrenutniJezik.UcitajOsnovni()

        ' Holds the merge regions for the sheet being built; it is cleared at the start of each
        ' order and flushed into that sheet at the end.
        Dim arrMerge As New List(Of NPOI.SS.Util.CellRangeAddress)

            ' Styles are created once, before the orders, and shared by every sheet: the .xls
            ' format allows about 4000 cell styles per workbook.
            Dim DataFormat As IDataFormat = workbook.CreateDataFormat()

            'CONTENT
            Dim cellStyleArtikli As ICellStyle = workbook.CreateCellStyle()
            ' Base style for item cells: the template's main font and content color, with a thin
            ' top border in the item color when item borders are on. The numeric and wrapping
            ' variants below clone it, so it must be finished before they are made.
            cellStyleArtikli.SetFont(KreirajFont(workbook, bPredlozakNarudzbenica.NarudzbenicaFontM, bPredlozakNarudzbenica.NarudzbenicaBojaContent))
            If bPredlozakNarudzbenica.NarudzbenicaGraniceArtikli Then

                cellStyleArtikli.BorderTop = BorderStyle.Thin
                cellStyleArtikli.TopBorderColor = KreirajBoju(workbook, bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli)

            End If


            'CONTENTINT
            Dim cellStyleArtikliInt As ICellStyle = workbook.CreateCellStyle()
            ' CloneStyleFrom copies the font, border and format of the base, and only the
            ' alignment and number format are changed after it.
            cellStyleArtikliInt.CloneStyleFrom(cellStyleArtikli)
            cellStyleArtikliInt.Alignment = HorizontalAlignment.Right

            Dim cellStyleArtikliWrap As ICellStyle = workbook.CreateCellStyle()
            cellStyleArtikliWrap.CloneStyleFrom(cellStyleArtikli)
            cellStyleArtikliWrap.WrapText = True


            Dim strFormatCijena As String
            ' Prices show grouping separators and exactly two decimals, e.g. 1234.5 is displayed
            ' as 1,234.50 with Excel's locale separators.
            strFormatCijena = "###,###,##0.00"

            cellStyleArtikliInt.DataFormat = DataFormat.GetFormat(strFormatCijena)
            Dim cellStyleArtikliIntKoliocina As ICellStyle = workbook.CreateCellStyle()
            cellStyleArtikliIntKoliocina.CloneStyleFrom(cellStyleArtikli)
            cellStyleArtikliIntKoliocina.Alignment = HorizontalAlignment.Right

            Dim bStavljenaTocka As Boolean = False
            Dim strFormatKolicina As String = "###,###,##0"

            ' Appends the decimal point once and then one zero per configured decimal place, e.g.
            ' 3 decimals give "###,###,##0.000". With 0 the loop does not run and quantities show
            ' as whole numbers.
            For i As Integer = 1 To bOpcijeTvrtka.NarudzbenicaKolicinaDecimala

                If bStavljenaTocka = False Then
                    strFormatKolicina += "."
                    bStavljenaTocka = True
                End If

                strFormatKolicina += "0"

            Next


            cellStyleArtikliIntKoliocina.DataFormat = DataFormat.GetFormat(strFormatKolicina)

            Dim cellStyleZaglavlje As ICellStyle = workbook.CreateCellStyle()

            Dim cellStyleZaglavljeUkupno As ICellStyle = workbook.CreateCellStyle()
            ' Bold copy of the main font at the same family and size, used for the total label and
            ' value.
            cellStyleZaglavljeUkupno.SetFont(KreirajFont(workbook, New Font(bPredlozakNarudzbenica.NarudzbenicaFontM.FontFamily, bPredlozakNarudzbenica.NarudzbenicaFontM.Size, FontStyle.Bold), bPredlozakNarudzbenica.NarudzbenicaBojaContent))

            Dim cellStyleZaglavljeUkupnoDec As ICellStyle = workbook.CreateCellStyle()
            cellStyleZaglavljeUkupnoDec.CloneStyleFrom(cellStyleZaglavljeUkupno)
            cellStyleZaglavljeUkupnoDec.Alignment = HorizontalAlignment.Right
            cellStyleZaglavljeUkupnoDec.DataFormat = DataFormat.GetFormat(strFormatCijena)

            cellStyleZaglavlje.SetFont(KreirajFont(workbook, New Font(bPredlozakNarudzbenica.NarudzbenicaFontM.FontFamily, bPredlozakNarudzbenica.NarudzbenicaFontM.Size, FontStyle.Bold), bPredlozakNarudzbenica.NarudzbenicaBojaContent))


            Dim cellStyleZaglavljeSitno As ICellStyle = workbook.CreateCellStyle()
            cellStyleZaglavljeSitno.SetFont(KreirajFont(workbook, New Font(bPredlozakNarudzbenica.NarudzbenicaFontM.FontFamily, 8, bPredlozakNarudzbenica.NarudzbenicaFontM.Style), bPredlozakNarudzbenica.NarudzbenicaBojaContent))

            ' Column header style: bold with thin lines above and below; the right-aligned copy is
            ' for the quantity, price and amount headings so they line up with their numbers.
            Dim CellStyleZaglavljeVektikal As ICellStyle = workbook.CreateCellStyle()
            CellStyleZaglavljeVektikal.CloneStyleFrom(cellStyleZaglavlje)
            CellStyleZaglavljeVektikal.BorderBottom = BorderStyle.Thin
            CellStyleZaglavljeVektikal.BorderTop = BorderStyle.Thin

            Dim cellStyleZaglavljeVektikalInt As ICellStyle = workbook.CreateCellStyle()
            cellStyleZaglavljeVektikalInt.CloneStyleFrom(CellStyleZaglavljeVektikal)
            cellStyleZaglavljeVektikalInt.Alignment = HorizontalAlignment.Right

            Dim cellStyleDodatno As ICellStyle = workbook.CreateCellStyle()
            ' Style for the partner block and free texts: wraps long text, and gets a top line in
            ' its own color when the template asks for it.
            cellStyleDodatno.SetFont(KreirajFont(workbook, bPredlozakNarudzbenica.NarudzbenicaFontDodatno, bPredlozakNarudzbenica.NarudzbenicaFontDodatnoBoja))
            cellStyleDodatno.WrapText = True
            If bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrta Then
                cellStyleDodatno.BorderTop = BorderStyle.Thin
                cellStyleDodatno.TopBorderColor = KreirajBoju(workbook, bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrtaBoja)
            End If

            Dim cellStyleNaslov As ICellStyle = workbook.CreateCellStyle()
            ' The title is centred in the title font but takes its color from the additional-text
            ' color setting.
            cellStyleNaslov.SetFont(KreirajFont(workbook, bPredlozakNarudzbenica.NarudzbenicaFontNaslov, bPredlozakNarudzbenica.NarudzbenicaFontDodatnoBoja))
            cellStyleNaslov.Alignment = HorizontalAlignment.Center
            Dim cellStyleNaslovLijevo As ICellStyle = workbook.CreateCellStyle()
            cellStyleNaslovLijevo.CloneStyleFrom(cellStyleNaslov)
            cellStyleNaslovLijevo.Alignment = HorizontalAlignment.Left
            ' The left-aligned copy carries a dd.mm.yyyy number format because it is used for the
            ' order date cell, which holds a real date value.
            cellStyleNaslovLijevo.DataFormat = DataFormat.GetFormat("dd.mm.yyyy")


            Dim cellStyleNaslovLijevo3 As ICellStyle = workbook.CreateCellStyle()
            cellStyleNaslovLijevo3.CloneStyleFrom(cellStyleNaslov)
            cellStyleNaslovLijevo3.DataFormat = DataFormat.GetFormat("dd.mm.yyyy")
            cellStyleNaslovLijevo3.Alignment = HorizontalAlignment.Left

            Dim cellStyleDodatnoLijevo As ICellStyle = workbook.CreateCellStyle()
            cellStyleDodatnoLijevo.CloneStyleFrom(cellStyleDodatno)
            cellStyleDodatnoLijevo.Alignment = HorizontalAlignment.Left
        ' Select with an empty filter returns every order row, sorted ascending by Broj.
        For Each kRow As DataRow In _Tablica.Select(String.Empty, "Broj")

            Dim decUkupno As Decimal = 0

            Dim iDecimalePrikaz As Integer = 2

            iDecimalePrikaz = kGlavna.DajParametarOsnovneValute("Id", CDate(kRow.Item("Datum")))

            ' Merge regions belong to one sheet, so those of the previous order must not be
            ' carried over.
            arrMerge.Clear()

            iRedniBrojIndex = 0
            iBrojArtikliPrikazani = 0

            ' Builds the visible document number. Scheme 0 gives the number padded to three
            ' digits, a slash and the four-digit year, e.g. Broj 7 gives "007/" followed by the
            ' year. Scheme 1 gives the year, a dash, the two-digit month and the padded number.
            ' Scheme 2 fills tokens in a custom template.
            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                Case 0
                    strBroj = Format(kRow.Item("Broj"), "00#") & "/" & Format(kRow.Item("Datum"), "yyyy")
                Case 1
                    strBroj = Format(kRow.Item("Datum"), "yyyy") & "-" & Format(kRow.Item("Datum"), "MM") & Format(kRow.Item("Broj"), "00#")
                Case 2

                    ' An empty custom template falls back to the same format as scheme 0.
                    If Not bOpcijeTvrtka.NumeriranjeCustomString.Length = 0 Then
                        strBroj = bOpcijeTvrtka.NumeriranjeCustomString
                        ' Each token is closed by ">", so "<G>" never matches inside "<GG>" and
                        ' the order of these replacements does not matter. The "%" prefix makes a
                        ' single-letter pattern a custom date format instead of a standard one.
                        strBroj = strBroj.Replace("<G>", Format(kRow.Item("Datum"), "%y"))
                        strBroj = strBroj.Replace("<GG>", Format(kRow.Item("Datum"), "yy"))
                        strBroj = strBroj.Replace("<GGG>", Format(kRow.Item("Datum"), "yyy"))
                        strBroj = strBroj.Replace("<GGGG>", Format(kRow.Item("Datum"), "yyyy"))
                        strBroj = strBroj.Replace("<M>", Format(kRow.Item("Datum"), "%M"))
                        strBroj = strBroj.Replace("<MM>", Format(kRow.Item("Datum"), "MM"))
                        ' MMM, MMMM, ddd and dddd give month and day names in the current culture.
                        strBroj = strBroj.Replace("<MMM>", Format(kRow.Item("Datum"), "MMM"))
                        strBroj = strBroj.Replace("<MMMM>", Format(kRow.Item("Datum"), "MMMM"))

                        strBroj = strBroj.Replace("<D>", Format(kRow.Item("Datum"), "%d"))
                        strBroj = strBroj.Replace("<DD>", Format(kRow.Item("Datum"), "dd"))
                        strBroj = strBroj.Replace("<DDD>", Format(kRow.Item("Datum"), "ddd"))
                        strBroj = strBroj.Replace("<DDDD>", Format(kRow.Item("Datum"), "dddd"))

                        ' "<B>" inserts the number with no padding.
                        strBroj = strBroj.Replace("<B>", kRow.Item("Broj").ToString)

                        ' Tokens of two or more B characters pad the number with zeros: a
                        ' token with n Bs uses n-1 zeros plus "#", so "<BBB>" with Broj 7
                        ' gives "007" and "<BBBB>" gives "0007". No token can be longer than
                        ' the string, so its length bounds the loop.
                        For i As Integer = 1 To strBroj.Length - 1
                            Dim strTrazeno As String = "<"
                            For j As Integer = 0 To i
                                strTrazeno += "B"
                            Next
                            strTrazeno += ">"
                            Dim strStvarniFormat As String = String.Empty
                            For j As Integer = 0 To i - 1
                                strStvarniFormat += "0"
                            Next
                            strStvarniFormat += "#"
                            strBroj = strBroj.Replace(strTrazeno, Format(kRow.Item("Broj"), strStvarniFormat))
                        Next

                        ' A null BrojDodatno removes the "<DODATNO>" token instead of leaving it
                        ' in the number.
                        If Not kRow.Item("BrojDodatno").Equals(DBNull.Value) Then
                            strBroj = strBroj.Replace("<DODATNO>", kRow.Item("BrojDodatno").ToString)
                        Else
                            strBroj = strBroj.Replace("<DODATNO>", String.Empty)
                        End If


                    Else
                        strBroj = Format(kRow.Item("Broj"), "00#") & "/" & Format(kRow.Item("Datum"), "yyyy")
                    End If



            End Select

            strNazivDokumenta = String.Empty
            ' Without a template title a fixed prefix is used; a template title is joined to the
            ' number with no separator, so any space must be in the setting itself.
            If bPredlozakNarudzbenica.NaslovNarudzbenica.Length = 0 Then
                strNazivDokumenta = "Narudžbenica br." & strBroj
            Else
                strNazivDokumenta = bPredlozakNarudzbenica.NaslovNarudzbenica & strBroj
            End If

            ' Excel sheet names may not contain "/" or "\" and are limited to 31 characters.
            ' The " (idN)" suffix keeps apart orders that share a title; the cut to 30 characters
            ' is taken from the title, so the suffix is kept.
            Dim strNaziv As String = strNazivDokumenta.Replace("/", "_").Replace("\", "_") + " (id" + kRow.Item("ID").ToString + ")"

            ' Example: a 40-character name for order ID 12 has the suffix " (id12)" of 7
            ' characters, so the first 23 characters of the name are kept and the suffix is added,
            ' giving 30.
            If strNaziv.Length > 30 Then
                Dim strSufiks As String = " (id" + kRow.Item("ID").ToString + ")"
                strNaziv = strNaziv.Substring(0, Math.Max(0, 30 - strSufiks.Length)) + strSufiks
            End If


            Dim sheet1 As ISheet
            sheet1 = workbook.CreateSheet(strNaziv)


            ' Output starts at row 2, leaving the first two rows empty above the partner block.
            Dim iRed As Integer = 2

            Dim rrow As IRow = sheet1.CreateRow(iRed)

            Dim cell As ICell = rrow.CreateCell(0)

            If kRow.Item("Partner").ToString.Length > 0 Then
                cell.SetCellType(CellType.String)
                cell.SetCellValue(kRow.Item("Partner").ToString)
                cell.CellStyle = cellStyleDodatnoLijevo
            End If

            ' Partner, address, place and registration rows are each merged over columns 0 to 2,
            ' even when their cell is empty, while the date goes in columns 3 and 4.
            arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, 2))

            cell = rrow.CreateCell(3)
            cell.SetCellType(CellType.String)
            cell.SetCellValue("Datum :")
            cell.CellStyle = cellStyleDodatnoLijevo
            cell = rrow.CreateCell(4)
            ' Stored as a date value, not text, so the dd.mm.yyyy format of cellStyleNaslovLijevo
            ' controls how it is shown.
            cell.SetCellValue(CDate(kRow.Item("Datum")))
            cell.CellStyle = cellStyleNaslovLijevo


            ' The date cell spreads to the last column only when there are more than five columns;
            ' with exactly five, column 4 is already the last and the region would be a single
            ' cell.
            If iBrojKolona > 5 Then
                arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 4, iBrojKolona - 1))
            End If

            iRed += 1

            rrow = sheet1.CreateRow(iRed)

            If kRow.Item("Adresa").ToString.Length > 0 Then
                cell = rrow.CreateCell(0)
                cell.SetCellType(CellType.String)
                cell.SetCellValue(kRow.Item("Adresa").ToString)
                cell.CellStyle = cellStyleDodatnoLijevo
            End If

            arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, 2))

            iRed += 1

            rrow = sheet1.CreateRow(iRed)

            If kRow.Item("Mjesto").ToString.Length > 0 Then
                cell = rrow.CreateCell(0)
                cell.SetCellType(CellType.String)
                ' The place is prefixed with "Drzava, " only when the country is neither null nor
                ' empty.
                If Not IsDBNull(kRow.Item("Drzava")) Then
                    If kRow.Item("Drzava").ToString.Length > 0 Then
                        cell.SetCellValue(kRow.Item("Drzava").ToString & ", " & kRow.Item("Mjesto").ToString)
                    Else
                        cell.SetCellValue(kRow.Item("Mjesto").ToString)
                    End If
                Else
                    cell.SetCellValue(kRow.Item("Mjesto").ToString)
                End If

                cell.CellStyle = cellStyleDodatnoLijevo
            End If

            arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, 2))

            iRed += 1

            rrow = sheet1.CreateRow(iRed)

            ' Setting 0 prints the registration number with an "MB : " label; any other value
            ' prints the OIB with the label text from the current language.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If kRow.Item("Maticni").ToString.Length > 0 Then
                    cell = rrow.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue("MB : " & kRow.Item("Maticni").ToString)
                    cell.CellStyle = cellStyleDodatnoLijevo
                End If
            Else
                If kRow.Item("OIB").ToString.Length > 0 Then
                    'ispis OIB
                    rrow = sheet1.CreateRow(iRed)
                    cell = rrow.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue(bTrenutniJezik.OIB_TEXT & kRow.Item("OIB").ToString)
                    cell.CellStyle = cellStyleDodatnoLijevo
                End If
            End If


            arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, 2))
            iRed += 1

            rrow = sheet1.CreateRow(iRed)

            ' The row index moves on only when the VAT ID line is written, so otherwise the next
            ' optional line reuses the same row index.
            If bPredlozakNarudzbenica.PrimateljPDVID Then
                If kRow.Item("PorezniBroj").ToString.Length > 0 Then
                    cell = rrow.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue(bTrenutniJezik.PDV_ID & kRow.Item("PorezniBroj").ToString)
                    cell.CellStyle = cellStyleDodatnoLijevo
                    iRed += 1
                End If
            End If
            ' The "made by" line is the template label directly followed by the order's Izradio
            ' value, merged over columns 0 to 3.
            If bPredlozakNarudzbenica.NarudzbeniceIzradio Then
                If bPredlozakNarudzbenica.NarudzbeniceIzradioTekst.Length > 0 Then
                    rrow = sheet1.CreateRow(iRed)

                    cell = rrow.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue(bPredlozakNarudzbenica.NarudzbeniceIzradioTekst + kRow.Item("Izradio").ToString)
                    cell.CellStyle = cellStyleDodatnoLijevo
                    arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, 3))
                    iRed += 1
                End If
            End If

            If bOpcijeTvrtka.PartnerIspisDodatno Then
                If kRow.Item("Dodatno").ToString.Length > 0 Then
                    rrow = sheet1.CreateRow(iRed)

                    cell = rrow.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue(kRow.Item("Dodatno").ToString)
                    cell.CellStyle = cellStyleDodatnoLijevo
                    arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, 3))
                    iRed += 1
                End If
            End If
            ' One more region over columns 0 to 3 is added on the row after the partner block,
            ' which stays empty, before the two-row gap to the title.
            arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, 3))


            iRed += 2
            rrow = sheet1.CreateRow(iRed)
            cell = rrow.CreateCell(0)
            cell.SetCellType(CellType.String)
            cell.SetCellValue(strNazivDokumenta)
            cell.CellStyle = cellStyleNaslov
            ' The title spans the full table width; NarudzbenicaBrojKolona always counts at least
            ' name and quantity, so this region has two or more cells.
            arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, iBrojKolona - 1))
            iRed += 2
            rrow = sheet1.CreateRow(iRed)

            If kRow.Item("TekstPrije").ToString.Length > 0 Then
                rrow = sheet1.CreateRow(iRed)
                cell = rrow.CreateCell(0)

                Dim strKomentarPrije As String

                ' The intro text is passed through DokumentDajKomentar together with the order row
                ' and the formatted number, and the returned string is what the sheet shows.
                strKomentarPrije = kGlavna.DokumentDajKomentar(kRow.Item("TekstPrije").ToString, kRow, strBroj, Class1.ArtikalDodatnoParent.Dokument)

                cell.SetCellType(CellType.String)
                cell.SetCellValue(strKomentarPrije)
                cell.CellStyle = cellStyleDodatnoLijevo
                arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, iBrojKolona - 1))
                iRed += 1
            End If

            rrow = sheet1.CreateRow(iRed)

            iRedniBrojIndex = 0

            ' Column widths are in 1/256 of a character, so 1024 is about 4 characters for the
            ' running number and 256 * 20 is 20 characters.
            If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr Then
                sheet1.SetColumnWidth(iRedniBrojIndex, 1024)
                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = CellStyleZaglavljeVektikal
                cell.SetCellValue(bTrenutniJezik.Rbr)
                iRedniBrojIndex += 1
            End If

            ' Order setting 1 puts the code column before the name and 0 puts it after, and the
            ' item rows below test the same condition so each value lands under its heading.
            If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 1 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra Then
                sheet1.SetColumnWidth(iRedniBrojIndex, 256 * 20)
                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = CellStyleZaglavljeVektikal
                cell.SetCellValue(bTrenutniJezik.Sifra)
                iRedniBrojIndex += 1
            End If

            cell = rrow.CreateCell(iRedniBrojIndex)
            cell.CellStyle = CellStyleZaglavljeVektikal
            cell.SetCellValue(bPredlozakNarudzbenica.NarudzbenicaArtikliKolonaNaziv)
            iRedniBrojIndex += 1

            sheet1.SetColumnWidth(iRedniBrojIndex, 17920)

            If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 0 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra Then
                sheet1.SetColumnWidth(iRedniBrojIndex, 256 * 20)
                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = CellStyleZaglavljeVektikal
                cell.SetCellValue(bTrenutniJezik.Sifra)
                iRedniBrojIndex += 1
            End If

            If bPredlozakNarudzbenica.NarudzbenicaArtikliKataloski Then
                sheet1.SetColumnWidth(iRedniBrojIndex, 256 * 20)
                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = CellStyleZaglavljeVektikal
                cell.SetCellValue(bTrenutniJezik.KataloskiBroj)
                iRedniBrojIndex += 1

            End If
            If bPredlozakNarudzbenica.NarudzbenicaArtikliMjera Then
                sheet1.SetColumnWidth(iRedniBrojIndex, 256 * 10)
                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = CellStyleZaglavljeVektikal
                cell.SetCellValue(bTrenutniJezik.MjernaJedinica)
                iRedniBrojIndex += 1
            End If

            cell = rrow.CreateCell(iRedniBrojIndex)
            cell.CellStyle = cellStyleZaglavljeVektikalInt


            cell.SetCellValue(bTrenutniJezik.Kolicina)
            sheet1.SetColumnWidth(iRedniBrojIndex, 2560)
            iRedniBrojIndex += 1

            ' The header row adds columns in the same order as NarudzbenicaBrojKolona counts them:
            ' running number, code, name, catalogue number, unit, quantity, price, amount.
            If bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena Then
                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = cellStyleZaglavljeVektikalInt
                cell.SetCellValue(bPredlozakNarudzbenica.NarudzbenicaArtikliKolonaNabavnaCijena)
                sheet1.SetColumnWidth(iRedniBrojIndex, 2560)
                iRedniBrojIndex += 1
            End If

            If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos Then
                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = cellStyleZaglavljeVektikalInt
                cell.SetCellValue("Iznos")
                sheet1.SetColumnWidth(iRedniBrojIndex, 3840)
                iRedniBrojIndex += 1
            End If

            iRed += 1

            ' The filter is built from the order's ID as a number, and the items come back sorted
            ' by rbr.
            Dim kRowsArtikli As DataRow() = _TablicaArtikli.Select("IDFakture = " & kRow.Item("ID").ToString, "rbr")
            For i As Integer = 0 To kRowsArtikli.Length - 1

                iRedniBrojIndex = 0

                rrow = sheet1.CreateRow(iRed)
                If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr Then
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.CellStyle = cellStyleArtikli
                    ' The running number is the item's position in the sorted list plus one with a
                    ' dot, e.g. "1." for the first item, not the stored rbr value.
                    cell.SetCellValue((i + 1).ToString & ".")
                    iRedniBrojIndex += 1
                End If

                If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 1 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra Then
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.CellStyle = cellStyleArtikli
                    cell.SetCellValue(kRowsArtikli(i).Item("Sifra").ToString)
                    iRedniBrojIndex += 1
                End If

                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.CellStyle = cellStyleArtikli
                cell.SetCellValue(kRowsArtikli(i).Item("Naziv").ToString)
                iRedniBrojIndex += 1

                If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 0 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra Then
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.CellStyle = cellStyleArtikli
                    cell.SetCellValue(kRowsArtikli(i).Item("Sifra").ToString)
                    iRedniBrojIndex += 1
                End If


                If bPredlozakNarudzbenica.NarudzbenicaArtikliKataloski Then
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.CellStyle = cellStyleArtikli
                    cell.SetCellValue(kRowsArtikli(i).Item("Kataloski").ToString)
                    iRedniBrojIndex += 1

                End If


                If bPredlozakNarudzbenica.NarudzbenicaArtikliMjera Then
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.CellStyle = cellStyleArtikli
                    cell.SetCellValue(kRowsArtikli(i).Item("Mjera").ToString)
                    iRedniBrojIndex += 1
                End If


                cell = rrow.CreateCell(iRedniBrojIndex)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleArtikliIntKoliocina
                ' Quantity is converted without a check, so every item row must hold a number in
                ' Kolicina.
                cell.SetCellValue(CDec(kRowsArtikli(i).Item("Kolicina")))
                iRedniBrojIndex += 1

                If bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena Then
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.SetCellType(CellType.Numeric)
                    cell.CellStyle = cellStyleArtikliInt

                    ' An empty or null price leaves the numeric cell without a value, and then the
                    ' amount cell is left blank too and nothing is added to decUkupno.
                    If kRowsArtikli(i).Item("Cijena").ToString.Length > 0 Then
                        cell.SetCellValue(CDec(kRowsArtikli(i).Item("Cijena")))
                    End If

                    iRedniBrojIndex += 1
                End If

                If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos Then
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.SetCellType(CellType.Numeric)
                    cell.CellStyle = cellStyleArtikliInt

                    If kRowsArtikli(i).Item("Cijena").ToString.Length > 0 Then
                        ' The amount is price times quantity, e.g. 2.5 × 4 gives 10.00 in the
                        ' price format.
                        cell.SetCellValue(CDec(kRowsArtikli(i).Item("Cijena")) * CDec(kRowsArtikli(i).Item("Kolicina")))
                        decUkupno += CDec(kRowsArtikli(i).Item("Cijena")) * CDec(kRowsArtikli(i).Item("Kolicina"))
                    End If


                    iRedniBrojIndex += 1
                End If

                iRed += 1

                ' The item's extra text goes on its own row under the item, merged from column 0
                ' to the second-to-last column, e.g. columns 0 to 4 when there are six columns.
                If bPredlozakNarudzbenica.NarudzbenicaArtikliDodatno Then

                    If kRowsArtikli(i).Item("Dodatno").ToString.Length > 0 Then

                        iRedniBrojIndex = 0

                        rrow = sheet1.CreateRow(iRed)

                        cell = rrow.CreateCell(0)
                        cell.SetCellType(CellType.String)
                        cell.CellStyle = cellStyleDodatno
                        cell.SetCellValue(kRowsArtikli(i).Item("Dodatno").ToString)
                        arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, iBrojKolona - 2))
                        iRed += 1

                    End If

                End If
            Next

            ' The order-level total from Ukupno is printed only when there is no per-item amount
            ' column; a null or empty Ukupno skips the row entirely.
            If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos = False Then

                If kRow.Item("Ukupno").ToString.Length > 0 Then
                    rrow = sheet1.CreateRow(iRed)
                    ' With more than three columns the label spans from the first column to the
                    ' third from the right and the value the last two, e.g. columns 0-2 and 3-4 of a
                    ' five-column table. With fewer the label goes two columns from the right and
                    ' the value in the last one.
                    iRedniBrojIndex = If(iBrojKolona > 3, 0, iBrojKolona - 2)
                    rrow = sheet1.CreateRow(iRed)

                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.SetCellType(CellType.String)
                    cell.CellStyle = cellStyleZaglavljeUkupno
                    cell.SetCellValue(bTrenutniJezik.DokumentUkupno)

                    If iBrojKolona > 3 Then
                        arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, iBrojKolona - 3))
                    End If

                    iRedniBrojIndex = If(iBrojKolona > 3, iBrojKolona - 2, iBrojKolona - 1)
                    cell = rrow.CreateCell(iRedniBrojIndex)
                    cell.SetCellType(CellType.Numeric)
                    cell.CellStyle = cellStyleZaglavljeUkupnoDec
                    cell.SetCellValue(CDec(kRow.Item("Ukupno")))

                    If iBrojKolona > 3 Then
                        arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, iBrojKolona - 2, iBrojKolona - 1))
                    End If

                    iRed += 2

                End If
            End If
            ' The closing text goes through the same DokumentDajKomentar call as the intro text
            ' and spans the full width.
            If kRow.Item("TekstPoslije").ToString.Length > 0 Then
                rrow = sheet1.CreateRow(iRed)

                cell = rrow.CreateCell(0)

                Dim strKomentarPoslije As String

                strKomentarPoslije = kGlavna.DokumentDajKomentar(kRow.Item("TekstPoslije").ToString, kRow, strBroj, Class1.ArtikalDodatnoParent.Dokument)

                cell.SetCellType(CellType.String)
                cell.SetCellValue(strKomentarPoslije)
                cell.CellStyle = cellStyleDodatnoLijevo
                arrMerge.Add(New NPOI.SS.Util.CellRangeAddress(iRed, iRed, 0, iBrojKolona - 1))
                iRed += 1
            End If

            ' Regions are added only once all of the sheet's cells exist, and the list is cleared
            ' again at the start of the next order.
            For i As Integer = 0 To arrMerge.Count - 1
                sheet1.AddMergedRegion(arrMerge.Item(i))
            Next

        Next

        ' FileMode.Create overwrites an existing file. Write errors are shown in a message box
        ' and the function returns False; they are not rethrown.
        If JeHtml = False Then

            Try

                ' Using disposes the stream even when Write throws, before the Catch shows the
                ' message.
                Using file2 As New FileStream(strFileName, FileMode.Create)
                    workbook.Write(file2)
                    file2.Close()
                End Using

            Catch ex As Exception

                MsgBox(ex.Message)
                Return False

            End Try

        Else

            ' The converter renders every sheet of the finished workbook, shows row numbers but no
            ' column letters, includes hidden rows and columns, and uses divs for text that spills
            ' into the next cells.
            Dim excelToHtmlConverter As New NPOI.SS.Converter.ExcelToHtmlConverter

            excelToHtmlConverter.OutputColumnHeaders = False
            excelToHtmlConverter.OutputHiddenColumns = True
            excelToHtmlConverter.OutputHiddenRows = True
            excelToHtmlConverter.OutputLeadingSpacesAsNonBreaking = False
            excelToHtmlConverter.OutputRowNumbers = True
            excelToHtmlConverter.UseDivsToSpan = True

            excelToHtmlConverter.ProcessWorkbook(workbook)

            ' Document is the generated XML document; Save writes it to the same target path that
            ' the .xls branch would use.
            excelToHtmlConverter.Document.Save(strFileName)

        End If



        ' True is returned on both paths, unless a write error was caught above.
        Return True

    End Function

    ''' <summary>
    ''' Counts the item columns: name and quantity are always there, and running number, code,
    ''' catalogue number, unit, price and amount are each added when the template turns them on,
    ''' giving 2 to 8. The code column is counted whatever its position relative to the name.
    ''' </summary>
    Private Function NarudzbenicaBrojKolona() As Integer

        Dim iBrojKolona As Integer
        iBrojKolona = 0

        If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr Then
            iBrojKolona += 1
        End If
        If bPredlozakNarudzbenica.NarudzbenicaArtikliSifra Then
            iBrojKolona += 1
        End If

        'naziv
        iBrojKolona += 1

        If bPredlozakNarudzbenica.NarudzbenicaArtikliKataloski Then
            iBrojKolona += 1
        End If
        If bPredlozakNarudzbenica.NarudzbenicaArtikliMjera Then
            iBrojKolona += 1
        End If

        'kolicina
        iBrojKolona += 1
        If bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena Then
            iBrojKolona += 1
        End If

        If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos Then
            iBrojKolona += 1
        End If

        Return iBrojKolona

    End Function

    ''' <summary>
    ''' Counts columns for the invoice template: name, quantity and amount always, plus running
    ''' number and code when ArtikliKolonaVidljiva reports them visible, giving 3 to 5.
    ''' </summary>
    Private Function FakturaPredujamBrojKolona() As Integer

        Dim iBrojKolona As Integer
        iBrojKolona = 0

        If bPredlozakFaktura.ArtikliKolonaVidljiva("RedniBroj") Then
            iBrojKolona += 1
        End If
        If bPredlozakFaktura.ArtikliKolonaVidljiva("Sifra") Then
            iBrojKolona += 1
        End If

        'naziv
        iBrojKolona += 1

        'kolicina
        iBrojKolona += 1
        'iznos
        iBrojKolona += 1

        Return iBrojKolona

    End Function

End Class
