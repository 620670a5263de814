' Builds a binary Excel workbook of supplier return notes, with one sheet per row of _Tablica. It
' saves the workbook as an .xls file or, when JeHtml is set, as HTML converted from the same
' workbook. All cell styles are made once before the loop and shared by every sheet, while the
' list of merged regions is emptied and refilled for each note. Each sheet runs top to bottom: a
' partner block with the date, a centred title, a bold header row, one row per item from
' _TablicaArtikli matched on IDFakture, and a total row. Merges are collected while cells are
' written and applied only once the sheet's rows exist.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.POIFS.FileSystem
Imports NPOI.HPSF
Imports NPOI.HSSF.Record
Imports NPOI.HSSF.Record.CF
Imports NPOI.HSSF.Util
Imports NPOI.POIFS
Imports NPOI.Util
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports System.Collections.Generic
Imports NPOI.XSSF.UserModel
Imports NPOI.SS
Partial Public Class ExportExcelNPOI
    ''' <summary>
    ''' Returns False only when writing the .xls file fails. The HTML path returns True unless an
    ''' exception escapes. strFileName is used exactly as given, with no extension added.
    ''' </summary>
    Public Function ExcelIzvozPovratniceDobavljacu(ByVal strFileName As String, ByVal _Tablica As DataTable, ByVal _TablicaArtikli As DataTable, Optional JeHtml As Boolean = False) As Boolean

        Dim workbook As HSSFWorkbook = New HSSFWorkbook()
        ' The workbook's document properties carry the company name from bOpcijeTvrtka and a fixed
        ' title, both shown in the file's properties dialog.
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        workbook.DocumentSummaryInformation = dsi

        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Povratnica dobavljaču"
        workbook.SummaryInformation = si

        Dim pr As String
        Dim Sirina As Integer = 6

        ' Called before any text is read from bTrenutniJezik, since the header texts, the OIB
        ' prefix and the total label all come from it.
        bTrenutniJezik.UcitajOsnovni()

        Dim listOfMergedRegions4 As List(Of CellRangeAddress) = New List(Of CellRangeAddress)

        Dim d As DataRow()

        ' An empty filter selects every row of _Tablica, and sorting by Broj makes the sheets
        ' appear in ascending note number.
        d = _Tablica.Select(String.Empty, "Broj")
            ' One data format table serves every number and date format below; GetFormat returns
            ' the index for a format string and adds the string if it is new.
            Dim df As IDataFormat = workbook.CreateDataFormat()

            ' Styles are created once, 16 in all, and shared by every note's sheet: the .xls
            ' format caps a workbook at about 4,000 cell styles.
            Dim styleCj As ICellStyle = workbook.CreateCellStyle()
            ' This is the base item style, with its font from the invoice template and its colour
            ' from the offer template. When item borders are enabled it gets a thin top border in
            ' a configured colour, and the item number styles are cloned from it so they share
            ' that look.
            styleCj.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontM, Module1.bPredlozakPonuda.PonudaBojaContent))
            If (Module1.bPredlozakPonuda.PonudaGraniceArtikli = True) Then
                styleCj.BorderTop = BorderStyle.Thin
                styleCj.TopBorderColor = KreirajBoju(workbook, Module1.bPredlozakPonuda.IspisPonudaBojaArtikli)
            End If
            styleCj.WrapText = True

            Dim styleArtikliCrta As ICellStyle = workbook.CreateCellStyle()
            styleArtikliCrta.CloneStyleFrom(styleCj)
            styleArtikliCrta.BorderTop = BorderStyle.None

            Dim styleKol As ICellStyle = workbook.CreateCellStyle()
            styleKol.CloneStyleFrom(styleCj)
            styleKol.Alignment = HorizontalAlignment.Right
            Dim styleNormalni As ICellStyle = workbook.CreateCellStyle()
            styleNormalni.CloneStyleFrom(styleCj)
            styleNormalni.WrapText = True

            ' Two decimals for price and amount: with Excel's separators 1234.5 shows as 1,234.50,
            ' and zero shows as 0.00 because of the trailing zeros in the pattern.
            Dim FormatCijene As String = $"###,###,##0.00"
            styleKol.DataFormat = df.GetFormat(FormatCijene)

            Dim styleKol2 As ICellStyle = workbook.CreateCellStyle()
            styleKol2.CloneStyleFrom(styleCj)
            styleKol2.Alignment = HorizontalAlignment.Right

            ' Quantities get three decimals, so 2.5 shows as 2.500.
            Dim FormatCijeneStrani As String = $"###,###,##0.000"
            styleKol2.DataFormat = df.GetFormat(FormatCijeneStrani)



            Dim styleUkupnoNaslova As ICellStyle = workbook.CreateCellStyle()
            Dim styleUkupnoIsplista As ICellStyle = workbook.CreateCellStyle()


            ' The total row font is bold only when the offer template asks for it, while the
            ' header style set below is always bold.
            If (Module1.bPredlozakPonuda.PonudaUkupnoBold = True) Then

                styleUkupnoIsplista.SetFont(KreirajFont(workbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), Module1.bPredlozakPonuda.PonudaBojaContent))
            Else
                styleUkupnoIsplista.SetFont(KreirajFont(workbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Regular), Module1.bPredlozakPonuda.PonudaBojaContent))
            End If

            styleUkupnoIsplista.Alignment = HorizontalAlignment.Right

            Dim styleUkupnoIsplistaCrta As ICellStyle = workbook.CreateCellStyle()
            styleUkupnoIsplistaCrta.CloneStyleFrom(styleUkupnoIsplista)
            ' The Crta variants add a thin top border, which draws a rule above the total row.
            styleUkupnoIsplistaCrta.BorderTop = BorderStyle.Thin


            Dim styleUkupnoIsplistaK2 As ICellStyle = workbook.CreateCellStyle()
            styleUkupnoIsplistaK2.CloneStyleFrom(styleUkupnoIsplista)
            styleUkupnoIsplistaK2.Alignment = HorizontalAlignment.Right


            styleUkupnoNaslova.SetFont(KreirajFont(workbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), Module1.bPredlozakPonuda.PonudaBojaContent))

            styleUkupnoIsplistaK2.DataFormat = df.GetFormat(FormatCijene)


            Dim styleUkupnoIsplistaK2Crta As ICellStyle = workbook.CreateCellStyle()
            styleUkupnoIsplistaK2Crta.CloneStyleFrom(styleUkupnoIsplistaK2)
            styleUkupnoIsplistaK2Crta.BorderTop = BorderStyle.Thin

            ' Header row styles are bold with borders above and below; the D variant stays
            ' left-aligned and the K variant is right-aligned.
            Dim styleUkupnoUkupnoOznaciD As ICellStyle = workbook.CreateCellStyle()
            styleUkupnoUkupnoOznaciD.CloneStyleFrom(styleUkupnoNaslova)
            styleUkupnoUkupnoOznaciD.BorderBottom = BorderStyle.Thin
            styleUkupnoUkupnoOznaciD.BorderTop = BorderStyle.Thin

            Dim styleUkupnoUkupnoOznaciK As ICellStyle = workbook.CreateCellStyle()
            styleUkupnoUkupnoOznaciK.CloneStyleFrom(styleUkupnoUkupnoOznaciD)
            styleUkupnoUkupnoOznaciK.Alignment = HorizontalAlignment.Right

            Dim styleDodatno As ICellStyle = workbook.CreateCellStyle()
            styleDodatno.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontDodatno, bPredlozakFaktura.FakturaFontDodatnoBoja))
            styleDodatno.WrapText = True
            If (bPredlozakPonuda.PonudaArtikliDodatnoCrta = True) Then

                styleDodatno.BorderTop = BorderStyle.Thin
                styleDodatno.TopBorderColor = KreirajBoju(workbook, bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja)
            End If

            ' The title uses the template's title font, centred. The date and partner styles clone
            ' it and switch to left alignment, and the date style adds a dd.mm.yyyy display
            ' format.
            Dim styleNaslov As ICellStyle = workbook.CreateCellStyle()
            styleNaslov.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontNaslov, bPredlozakFaktura.FakturaFontDodatnoBoja))
            styleNaslov.Alignment = HorizontalAlignment.Center

            Dim styleDatum As ICellStyle = workbook.CreateCellStyle()
            styleDatum.CloneStyleFrom(styleNaslov)
            styleDatum.DataFormat = df.GetFormat("dd.mm.yyyy")
            styleDatum.Alignment = HorizontalAlignment.Left

            Dim stylePartner As ICellStyle = workbook.CreateCellStyle()
            stylePartner.CloneStyleFrom(styleNaslov)
            stylePartner.Alignment = HorizontalAlignment.Left
        For Each red As DataRow In d

            Dim IdValuta As Integer = kGlavna.DajParametarOsnovneValute("Id", red("Datum"))

            ' Merged regions belong to a single sheet, so the list is emptied before this note's
            ' regions are gathered.
            listOfMergedRegions4.Clear()
            ' The note number is padded to at least three digits and joined with the year of
            ' Datum, so Broj 7 becomes 007 while Broj 1234 stays 1234.
            pr = Strings.Format(red("Broj"), "00#") + "/" + Strings.Format(red("Datum"), "yyyy")

            Dim SheetTitle As String = $"POVRATNICA DOBAVLJAČU br.{pr}"
            ' Excel forbids slashes in sheet names and caps them at 31 characters, so slashes
            ' become underscores and the name is cut to 30. The id suffix keeps apart notes with
            ' the same number and year, unless the cut removes it.
            Dim nn As String = pr.Replace("/", "_").Replace("\", "_") + " (id" + red("ID").ToString + ")"
            If nn.Length > 30 Then nn = (nn.Substring(0, 30))
            Dim sheet1 As ISheet = workbook.CreateSheet(nn)



            Dim cellS As ICell
            ' The layout starts at row index 2, which leaves the first two rows empty.
            Dim ro As Integer = 2
            Dim rowStage As NPOI.SS.UserModel.IRow = sheet1.CreateRow(ro)


            cellS = rowStage.CreateCell(0)
            ' The cell in column 0 is created even when Partner is empty; only its value and style
            ' are skipped.
            If (red("Partner").ToString.Length > 0) Then
                cellS.SetCellType(CellType.String)
                cellS.SetCellValue($"{red("Partner").ToString}")

                cellS.CellStyle = stylePartner
            End If

            cellS = rowStage.CreateCell(2)
            cellS.SetCellType(CellType.String)
            cellS.SetCellValue($"Datum :")
            cellS.CellStyle = stylePartner

            ' With Sirina 6, the label spans columns 2–3 and the date spans 4–5, the right half of
            ' the six-column layout.
            listOfMergedRegions4.Add(New CellRangeAddress(ro, ro, 2, 3))


            cellS = rowStage.CreateCell(4)
            ' The date is written as a real date value, so the dd.mm.yyyy format of styleDatum
            ' controls how it is shown.
            cellS.SetCellValue(CDate(red("Datum")))

            cellS.CellStyle = styleDatum
            listOfMergedRegions4.Add(New CellRangeAddress(ro, ro, 4, Sirina - 1))


            ' Each partner line gets its own row even when its field is empty, so a missing value
            ' leaves a blank row instead of moving the later lines up.
            ro += 1
            rowStage = sheet1.CreateRow(ro)
            If red("Adresa").ToString.Length > 0 Then

                cellS = rowStage.CreateCell(0)
                cellS.SetCellType(CellType.String)
                cellS.SetCellValue("" + red("Adresa").ToString + "")
                cellS.CellStyle = stylePartner

            End If

            ro += 1
            rowStage = sheet1.CreateRow(ro)
            If red("Mjesto").ToString.Length > 0 Then

                cellS = rowStage.CreateCell(0)
                cellS.SetCellType(CellType.String)
                ' A Drzava that is neither null nor empty is put before the place as "Drzava,
                ' Mjesto"; otherwise only Mjesto is written.
                If IsDBNull(red("Drzava")) = False Then

                    If red("Drzava").ToString.Length > 0 Then
                        cellS.SetCellValue("" + red("Drzava").ToString + ", " + red("Mjesto").ToString)
                    Else
                        cellS.SetCellValue("" + red("Mjesto").ToString)

                    End If
                Else
                    cellS.SetCellValue("" + red("Mjesto").ToString)
                End If
                cellS.CellStyle = stylePartner
            End If

            ro += 1
            rowStage = sheet1.CreateRow(ro)
            ' A PartnerIspisMBOIB of 0 prints the MB line; any other value prints the OIB after
            ' the language-specific prefix.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If red("Maticni").ToString.Length > 0 Then
                    cellS = rowStage.CreateCell(0)
                    cellS.SetCellType(CellType.String)
                    cellS.SetCellValue("MB : " + red("Maticni").ToString)
                    cellS.CellStyle = stylePartner
                End If
            Else
                If red("OIB").ToString.Length > 0 Then
                    rowStage = sheet1.CreateRow(ro)
                    cellS = rowStage.CreateCell(0)
                    cellS.SetCellType(CellType.String)
                    cellS.SetCellValue(bTrenutniJezik.OIB_TEXT + red("OIB").ToString)
                    cellS.CellStyle = stylePartner
                End If
            End If

            ro += 1
            rowStage = sheet1.CreateRow(ro)

            Dim daljePrvi As Boolean
            ' When Dodatno is printed here, daljePrvi is set so the block below does not print it
            ' again.
            If bOpcijeTvrtka.PartnerIspisDodatno = True Then
                If red("Dodatno").ToString.Length > 0 Then
                    cellS = rowStage.CreateCell(0)
                    cellS.SetCellType(CellType.String)
                    cellS.SetCellValue($"{red("Dodatno").ToString}")
                    cellS.CellStyle = stylePartner
                    daljePrvi = True
                End If
            End If

            ro += 1
            rowStage = sheet1.CreateRow(ro)

            ' This second Dodatno block runs only while daljePrvi is False. When it writes, it
            ' also advances ro, pushing the title one row further down.
            If daljePrvi = False Then

                If bOpcijeTvrtka.PartnerIspisDodatno = True Then
                    If red("Dodatno").ToString.Length > 0 Then

                        cellS = rowStage.CreateCell(0)
                        cellS.SetCellType(CellType.String)
                        cellS.SetCellValue($"{red("Dodatno").ToString}")
                        cellS.CellStyle = stylePartner
                        ro += 1
                    End If
                End If
            End If

            ' Reapplies the partner style when the last cell written sits in column 0.
            If cellS.ColumnIndex = 0 Then cellS.CellStyle = stylePartner
            ' Moving two rows down leaves one blank row before the title, which is merged across
            ' all Sirina columns (0–5 with Sirina 6).
            ro += 2
            rowStage = sheet1.CreateRow(ro)

            cellS = rowStage.CreateCell(0)
            cellS.SetCellType(CellType.String)
            cellS.SetCellValue($"{SheetTitle}")
            cellS.CellStyle = styleNaslov
            listOfMergedRegions4.Add(New CellRangeAddress(ro, ro, 0, Sirina - 1))

            ro += 2
            rowStage = sheet1.CreateRow(ro)

            ' KoliSt walks the six columns from left to right. Widths are in 1/256 of a character,
            ' so 17920 is 70 characters, 5120 is 20 and 2560 is 10.
            Dim KoliSt As Integer = 0
            cellS = rowStage.CreateCell(KoliSt)
            cellS.CellStyle = styleUkupnoUkupnoOznaciD
            cellS.SetCellValue(bTrenutniJezik.NazivArtikla)
            sheet1.SetColumnWidth(KoliSt, 17920)

            KoliSt += 1
            sheet1.SetColumnWidth(KoliSt, 5120)
            cellS = rowStage.CreateCell(KoliSt)
            cellS.CellStyle = styleUkupnoUkupnoOznaciD
            cellS.SetCellValue(bTrenutniJezik.Sifra)

            KoliSt += 1
            sheet1.SetColumnWidth(KoliSt, 2560)
            cellS = rowStage.CreateCell(KoliSt)
            cellS.CellStyle = styleUkupnoUkupnoOznaciD
            cellS.SetCellValue(bTrenutniJezik.MjernaJedinica)

            KoliSt += 1
            cellS = rowStage.CreateCell(KoliSt)
            cellS.CellStyle = styleUkupnoUkupnoOznaciK
            cellS.SetCellValue(bTrenutniJezik.Kolicina)
            sheet1.SetColumnWidth(KoliSt, 5120)

            KoliSt += 1
            cellS = rowStage.CreateCell(KoliSt)
            cellS.CellStyle = styleUkupnoUkupnoOznaciK
            cellS.SetCellValue(bTrenutniJezik.Cijena)
            sheet1.SetColumnWidth(KoliSt, 5120)

            KoliSt += 1
            cellS = rowStage.CreateCell(KoliSt)
            cellS.CellStyle = styleUkupnoUkupnoOznaciD
            cellS.SetCellValue(bTrenutniJezik.Iznos)
            sheet1.SetColumnWidth(KoliSt, 5120)

            ro += 1
            ' Items are matched to this note's ID through IDFakture and ordered by rbr. With no
            ' matches the loop is skipped and the total row comes straight after the header.
            Dim ddv As DataRow() = _TablicaArtikli.Select($"IDFakture = {red("ID").ToString}", "rbr")
            For j As Integer = 0 To ddv.Length - 1

                KoliSt = 0
                rowStage = sheet1.CreateRow(ro)
                cellS = rowStage.CreateCell(KoliSt)
                cellS.CellStyle = styleCj
                cellS.SetCellValue($"{ddv(j)("Naziv").ToString}")

                KoliSt += 1
                cellS = rowStage.CreateCell(KoliSt)
                cellS.CellStyle = styleCj
                cellS.SetCellValue($"{ddv(j)("Sifra").ToString}")

                KoliSt += 1
                cellS = rowStage.CreateCell(KoliSt)
                cellS.CellStyle = styleCj
                cellS.SetCellValue($"{ddv(j)("Mjera").ToString}")

                KoliSt += 1
                cellS = rowStage.CreateCell(KoliSt)
                ' Quantity, price and amount are written as numbers rather than text so Excel can
                ' calculate with them. Each column must hold a numeric value, since CDec of DBNull
                ' throws.
                cellS.SetCellType(CellType.Numeric)
                cellS.CellStyle = styleKol2
                cellS.SetCellValue(CDec(ddv(j)("Kolicina")))

                KoliSt += 1
                cellS = rowStage.CreateCell(KoliSt)
                cellS.SetCellType(CellType.Numeric)

                cellS.CellStyle = styleKol
                cellS.SetCellValue(CDec(ddv(j)("Cijena")))

                KoliSt += 1
                cellS = rowStage.CreateCell(KoliSt)
                cellS.SetCellType(CellType.Numeric)

                cellS.CellStyle = styleKol
                cellS.SetCellValue(CDec(ddv(j)("Iznos")))

                ro += 1
            Next

            ' In the total row, the label in column 1 is merged across columns 1–3, and the amount
            ' in column 4 is merged with column 5.
            KoliSt = 0
            rowStage = sheet1.CreateRow(ro)


            KoliSt = 0
            cellS = rowStage.CreateCell(KoliSt)
            cellS.SetCellType(CellType.String)
            cellS.CellStyle = styleUkupnoIsplistaCrta

            KoliSt = 1
            cellS = rowStage.CreateCell(KoliSt)
            cellS.SetCellType(CellType.String)
            cellS.CellStyle = styleUkupnoIsplistaCrta
            cellS.SetCellValue(bTrenutniJezik.IznosUkupno)


            ' Columns 2 to Sirina-3 (2 and 3 when Sirina is 6) are created only so the top border
            ' runs across the whole merged label span.
            For dd As Integer = 2 To Sirina - 3
                cellS = rowStage.CreateCell(dd)
                cellS.SetCellType(CellType.String)
                cellS.CellStyle = styleUkupnoIsplistaCrta
            Next
            listOfMergedRegions4.Add(New CellRangeAddress(ro, ro, 1, Sirina - 3))


            KoliSt = Sirina - 1
            cellS = rowStage.CreateCell(KoliSt)
            cellS.CellStyle = styleUkupnoIsplistaK2Crta

            KoliSt = Sirina - 2
            cellS = rowStage.CreateCell(KoliSt)
            cellS.SetCellType(CellType.Numeric)

            cellS.CellStyle = styleUkupnoIsplistaK2Crta
            ' The total is taken from the note's own Iznos column, not added up from the item
            ' rows.
            cellS.SetCellValue(CDec(red("Iznos")))

            listOfMergedRegions4.Add(New CellRangeAddress(ro, ro, Sirina - 2, Sirina - 1))

            ' Merges are applied after every cell exists. A merge that throws is skipped silently,
            ' and the remaining merges still apply.
            For j = 0 To listOfMergedRegions4.Count - 1
                Try
                    sheet1.AddMergedRegion(listOfMergedRegions4(j))

                Catch ex As Exception
                End Try
            Next

            KoliSt = 0

        Next

        If JeHtml = False Then
            Try
                ' FileMode.Create overwrites an existing file. A write error is only shown in a
                ' message box, and the function then returns False.
                Using exportData = New FileStream(strFileName, FileMode.Create)
                    workbook.Write(exportData)
                    exportData.Close()
                End Using

            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            ' The HTML path converts the in-memory workbook directly. It shows row numbers but not
            ' column letters, keeps hidden rows and columns, and uses divs for spans.
            Dim DD As New NPOI.SS.Converter.ExcelToHtmlConverter()
            DD.OutputColumnHeaders = False
            DD.OutputHiddenColumns = True
            DD.OutputHiddenRows = True
            DD.OutputLeadingSpacesAsNonBreaking = False
            DD.OutputRowNumbers = True
            DD.UseDivsToSpan = True

            DD.ProcessWorkbook(workbook)
            ' Errors from the converter or from Save are not caught here, so they reach the
            ' caller.
            DD.Document.Save(strFileName)


        End If

        Return True
    End Function
End Class
