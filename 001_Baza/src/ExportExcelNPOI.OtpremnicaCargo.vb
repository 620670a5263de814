' Both functions here turn rows of a shipment DataTable into a delivery-note spreadsheet, then
' either write it as a binary .xls file or convert it to HTML and save that.
' ExcelIzvozOtrpemnicaCargoTwo fills a template workbook and gives each table row its own copy of
' the template sheet, with values placed in fixed cells. ExcelIzvozOtrpemnicaCargo builds a new
' workbook with one sheet: a header row, then one row per table row. Its columns are AWB, the
' visible columns from bPredlozakOtpremnica in RedniBroj order, then deliverer and vehicle. Option
' Compare Text makes the Select Case on column names ignore letter case.
Option Compare Text

Imports System.ComponentModel
Imports Baza.TipoviPodataka
Imports NPOI.SS.Util

Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Returns True once the file is written. Returns False only when the .xls write fails.
    ''' </summary>
    Public Function ExcelIzvozOtrpemnicaCargoTwo(strFileName As String, _TablicaArtikli As DataTable, Optional JeHtml As Boolean = False) As Boolean

        ' The template is read from a fixed subfolder of the local data folder. Its first sheet is
        ' the one that gets copied and filled.
        Dim strFullFileName As String = bOpcijeLokalno.LocalDataFolder & "\Cargo\OtpremnicaTemplate.xls"
        Dim _FileStream As IO.FileStream = New IO.FileStream(strFullFileName, IO.FileMode.Open, IO.FileAccess.Read)
        Dim _WorkBook As NPOI.HSSF.UserModel.HSSFWorkbook = New NPOI.HSSF.UserModel.HSSFWorkbook(_FileStream)
        ' Starts at 1 because sheet 0 already exists, so the workbook ends with exactly one sheet
        ' per table row. With 3 rows, sheet 0 is cloned twice, giving sheets 0, 1 and 2. All
        ' clones are made before any filling, so each copy is still the empty template. With an
        ' empty table neither loop runs, and the unfilled template is saved.
        For i As Integer = 1 To _TablicaArtikli.Rows.Count - 1
            _WorkBook.CloneSheet(0)
        Next

        ' Row i of the table goes to sheet i. The row and cell indexes are zero-based and must
        ' already exist in the template: GetRow returns null for an undefined row. Cells(n) is the
        ' nth existing cell in that row, not necessarily column n.
        For i As Integer = 0 To _TablicaArtikli.Rows.Count - 1
            Dim _Sheet As NPOI.SS.UserModel.ISheet = _WorkBook.GetSheetAt(i)

            ' The document number gets a fixed text prefix. The other values are copied as their
            ' ToString text, so numbers land in the sheet as text.
            _Sheet.GetRow(8).Cells(4).SetCellValue("ASHR - " & _TablicaArtikli.Rows(i)("OtpremnicaBrojGodina").ToString)
            _Sheet.GetRow(11).Cells(5).SetCellValue(_TablicaArtikli.Rows(i)("AWBNaziv").ToString)
            _Sheet.GetRow(13).Cells(1).SetCellValue(_TablicaArtikli.Rows(i)("PartnerDodatno").ToString)
            _Sheet.GetRow(16).Cells(7).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno3").ToString)
            _Sheet.GetRow(19).Cells(1).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno7").ToString)
            _Sheet.GetRow(19).Cells(4).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno9").ToString)
            _Sheet.GetRow(20).Cells(4).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno10").ToString)
            _Sheet.GetRow(24).Cells(2).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno2").ToString)
            _Sheet.GetRow(26).Cells(2).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno5").ToString)
            _Sheet.GetRow(28).Cells(2).SetCellValue(_TablicaArtikli.Rows(i)("OperaterNaziv").ToString)
            _Sheet.GetRow(30).Cells(2).SetCellValue(_TablicaArtikli.Rows(i)("VoziloNaziv").ToString)
            _Sheet.GetRow(36).Cells(2).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno4").ToString)
            _Sheet.GetRow(39).Cells(2).SetCellValue(_TablicaArtikli.Rows(i)("OtpremnicaArtikalDodatno6").ToString)
            _Sheet.GetRow(43).Cells(1).SetCellValue(_TablicaArtikli.Rows(i)("RacunBroj").ToString)
            _Sheet.GetRow(43).Cells(6).SetCellValue(_TablicaArtikli.Rows(i)("AWBOriginalRecived").ToString)

        Next

        ' A write error is shown in a message box and the function returns False. The HTML branch
        ' has no Try, so its errors reach the caller.
        If JeHtml = False Then
            ' Only the file write is guarded. Errors from filling the sheets above propagate to
            ' the caller.
            Try
                ' FileMode.Create replaces any existing file at strFileName.
                Using FileStream As IO.FileStream = New IO.FileStream(strFileName, IO.FileMode.Create)
                    _WorkBook.Write(FileStream)
                    FileStream.Close()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            'Convert the data to Html
            Dim Converter As New NPOI.SS.Converter.ExcelToHtmlConverter()
            ' Column headers are turned off but row numbers are turned on. Hidden rows and columns
            ' are included, so the HTML shows every cell of every sheet.
            With Converter
                .OutputColumnHeaders = False
                .OutputHiddenColumns = True
                .OutputHiddenRows = True
                .OutputLeadingSpacesAsNonBreaking = False
                .OutputRowNumbers = True
                .UseDivsToSpan = True
                ' Each sheet in the workbook is rendered. The resulting HTML document is then
                ' saved directly to strFileName.
                .ProcessWorkbook(_WorkBook)
                .Document.Save(strFileName)
            End With
        End If

        Return True
    End Function
    ''' <summary>
    ''' Unlike the template version, this builds the layout in code. Widths, fonts, colours and the
    ''' number of decimals all come from the delivery-note template settings and the company
    ''' settings.
    ''' </summary>
    Public Function ExcelIzvozOtrpemnicaCargo(strFileName As String, _TablicaArtikli As DataTable, Optional JeHtml As Boolean = False) As Boolean
        Dim _WorkBook As NPOI.HSSF.UserModel.HSSFWorkbook = New NPOI.HSSF.UserModel.HSSFWorkbook()

        ' Document properties stored in the .xls: the company name from settings, plus a fixed
        ' author and title.
        Dim dsi As NPOI.HPSF.DocumentSummaryInformation = NPOI.HPSF.PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        _WorkBook.DocumentSummaryInformation = dsi

        Dim si As NPOI.HPSF.SummaryInformation = NPOI.HPSF.PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Otpremnica"
        _WorkBook.SummaryInformation = si

        bTrenutniJezik.UcitajOsnovni()


        Dim MerangedRedak As New List(Of CellRangeAddress)

        Dim rows() As DataRow

        ' Select with no filter returns every row of the table as an array. The data loop below
        ' walks this array.
        rows = _TablicaArtikli.Select


        ' Sheet names have a length limit, so the name is cut to 30 characters before the sheet is
        ' created.
        Dim ozNaziv As String = "AWB"
        If ozNaziv.Length > 30 Then ozNaziv = ozNaziv.Substring(0, 30)
        Dim _Sheet = _WorkBook.CreateSheet(ozNaziv)


        Dim df As NPOI.SS.UserModel.IDataFormat = _WorkBook.CreateDataFormat()

        ' Base text style: template font and colour, and wrapped text. It gets a thin coloured top
        ' border only when article borders are enabled in the template.
        Dim cellStyleContent As NPOI.SS.UserModel.ICellStyle = _WorkBook.CreateCellStyle
        cellStyleContent.SetFont(KreirajFont(_WorkBook, bPredlozakOtpremnica.OtpremnicaFontM, bPredlozakOtpremnica.OtpremnicaBojaContent))
        If bPredlozakOtpremnica.OtpremnicaGraniceArtikli = True Then
            cellStyleContent.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
            cellStyleContent.TopBorderColor = KreirajBoju(_WorkBook, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli)
        End If
        cellStyleContent.WrapText = True

        ' Copy of the base style with the top border removed. Every data cell uses this style or
        ' one of its numeric clones, so data rows never show the border.
        Dim cellStyleContentNoBorder As NPOI.SS.UserModel.ICellStyle = _WorkBook.CreateCellStyle
        cellStyleContentNoBorder.CloneStyleFrom(cellStyleContent)
        cellStyleContentNoBorder.BorderTop = NPOI.SS.UserModel.BorderStyle.None

        Dim cellStyleBroj As NPOI.SS.UserModel.ICellStyle = _WorkBook.CreateCellStyle
        cellStyleBroj.CloneStyleFrom(cellStyleContentNoBorder)
        cellStyleBroj.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Right
        ' Builds a grouped number format with as many zero decimals as the company's price
        ' setting. The flag adds the point only once. For 2 decimals this gives "###,###,##0.00".
        ' For 0, the loop does not run and the format stays "###,###,##0".
        Dim strFormat As String = "###,###,##0"
        Dim bDodanaDecimalnaTocka As Boolean = False
        For i = 1 To bOpcijeTvrtka.OtpremnicaCijenaDecimala
            If bDodanaDecimalnaTocka = False Then
                strFormat = strFormat & "."
                bDodanaDecimalnaTocka = True
            End If

            strFormat = strFormat & "0"
        Next i
        cellStyleBroj.DataFormat = df.GetFormat(strFormat)

        Dim cellStyleKolicina As NPOI.SS.UserModel.ICellStyle = _WorkBook.CreateCellStyle
        cellStyleKolicina.CloneStyleFrom(cellStyleContentNoBorder)
        cellStyleKolicina.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Right
        bDodanaDecimalnaTocka = False
        Dim strFormatKolicina As String = "###,###,##0"
        ' Quantities are built the same way and use the same price-decimals setting, so both
        ' formats always match.
        For i = 1 To bOpcijeTvrtka.OtpremnicaCijenaDecimala
            If bDodanaDecimalnaTocka = False Then
                strFormatKolicina = strFormatKolicina & "."
                bDodanaDecimalnaTocka = True
            End If

            strFormatKolicina = strFormatKolicina & "0"
        Next i
        cellStyleKolicina.DataFormat = df.GetFormat(strFormatKolicina)

        ' Header style: the base style with a bold version of the template font and thin top and
        ' bottom borders. cellStyleTitleBroj is the right-aligned variant.
        Dim cellStyleTitle As NPOI.SS.UserModel.ICellStyle = _WorkBook.CreateCellStyle
        cellStyleTitle.CloneStyleFrom(cellStyleContent)
        cellStyleTitle.SetFont(KreirajFont(_WorkBook, New System.Drawing.Font(bPredlozakOtpremnica.OtpremnicaFontM.FontFamily, bPredlozakOtpremnica.OtpremnicaFontM.Size, FontStyle.Bold), bPredlozakOtpremnica.OtpremnicaBojaContent))
        cellStyleTitle.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
        cellStyleTitle.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

        Dim cellStyleTitleBroj As NPOI.SS.UserModel.ICellStyle = _WorkBook.CreateCellStyle
        cellStyleTitleBroj.CloneStyleFrom(cellStyleTitle)
        cellStyleTitleBroj.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Right

        Dim indexColumn As Integer = 0
        ' The header goes on row 1 and data starts on row 2. Row 0 is left empty.
        Dim indexRow As Integer = 1
        Dim SirinaUkupno As Single = bPredlozakOtpremnica.KoloneFillUkupno()
        Dim SirinaStupca As Single = 15
        Dim Srow As NPOI.SS.UserModel.IRow = _Sheet.CreateRow(indexRow)
        ' The AWB column gets a fixed weight of 250, taken as a percentage of the summed fill
        ' weights. Widths are set in 1/256 of a character. With a total of 1000, postotak is 25
        ' and the width is 15*25*25 = 9375. A total of 0 yields infinity, and CInt then throws an
        ' OverflowException.
        Dim postotak As Single = CSng(250 / (((SirinaUkupno / 100))))
        Dim cell As NPOI.SS.UserModel.ICell = Srow.CreateCell(indexColumn)

        _Sheet.SetColumnWidth(indexColumn, CInt(SirinaStupca * postotak * 25))

        cell.CellStyle = cellStyleTitle
        cell.SetCellValue("AWB")
        indexColumn = indexColumn + 1

        ' A visible column's width scales with its FillWeight the same way. With FillWeight 100
        ' and a total of 1000, postotak is 10 and the width is 3750. The data loop repeats this
        ' exact query, so headers and values stay in the same order.
        For Each KolonaTmp In (From k In bPredlozakOtpremnica.RedosljedKolona Where k.Vidljiva Order By k.RedniBroj Select k).ToList
            postotak = CSng(KolonaTmp.FillWeight / (((SirinaUkupno / 100))))

            cell = Srow.CreateCell(indexColumn)

            _Sheet.SetColumnWidth(indexColumn, CInt(SirinaStupca * postotak * 25))

            cell.CellStyle = cellStyleTitle
            cell.SetCellValue(KolonaTmp.DisplayName)
            indexColumn = indexColumn + 1

        Next

        ' The deliverer and vehicle columns get no width and keep the sheet default.
        cell = Srow.CreateCell(indexColumn)
        cell.CellStyle = cellStyleTitle
        cell.SetCellValue("Dostavljač")
        indexColumn = indexColumn + 1

        cell = Srow.CreateCell(indexColumn)
        cell.CellStyle = cellStyleTitle
        cell.SetCellValue("Vozilo")
        indexColumn = indexColumn + 1

        indexRow = indexRow + 1
        For I = 0 To rows.Length - 1
            Srow = _Sheet.CreateRow(indexRow)
            ' The column index resets for each row, so each row's cells line up under the header
            ' built above.
            indexColumn = 0
            cell = Srow.CreateCell(indexColumn)
            cell.SetCellValue(rows(I)("AWB").ToString())
            cell.CellStyle = cellStyleContentNoBorder
            indexColumn = indexColumn + 1
            For Each KolonaTmp In (From k In bPredlozakOtpremnica.RedosljedKolona Where k.Vidljiva Order By k.RedniBroj Select k).ToList

                cell = Srow.CreateCell(indexColumn)

                ' Template column names map to table fields, which sometimes have other names:
                ' KataloskiBroj reads Kataloski, NabavnaCijena reads NabCijena, CijenaRabat reads
                ' RabCijena, and PoreznaStopa reads PorezNaziv. An unmatched name leaves an empty
                ' cell, but the index still advances, so alignment holds.
                Select Case KolonaTmp.NazivKolone
                    Case "Sifra"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Sifra").ToString)
                    Case "Naziv"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Naziv").ToString)
                    Case "KataloskiBroj"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Kataloski").ToString)
                    Case "Mjera"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Mjera").ToString)
                    Case "Kolicina"
                        ' Numeric columns convert the field with CDec. A DBNull or non-numeric
                        ' value throws here, and the export stops before anything is saved.
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleKolicina
                        cell.SetCellValue(CDec(rows(I)("Kolicina")))
                    Case "Cijena"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        cell.SetCellValue(CDec(rows(I)("Cijena")))
                    Case "NabavnaCijena"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        cell.SetCellValue(CDec(rows(I)("NabCijena")))
                    Case "Rabat"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        ' The choice depends on the invoice template, not the delivery-note
                        ' template. If that template shows the discounted-price column, the unit
                        ' discount is written. Otherwise it is multiplied by quantity: a
                        ' RabatIznos of 2 and a Kolicina of 5 give 10.
                        If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") = True Then
                            cell.SetCellValue(CDec(rows(I)("RabatIznos")))
                        Else
                            cell.SetCellValue(CDec(rows(I)("RabatIznos")) * CDec(rows(I)("Kolicina")))
                        End If
                    Case "RabatPosto"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        cell.SetCellValue(CDec(rows(I)("RabatPosto")))
                    Case "CijenaRabat"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        cell.SetCellValue(CDec(rows(I)("RabCijena")))
                    Case "PopustPosto"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        cell.SetCellValue(CDec(rows(I)("PopustPosto")))
                    Case "Popust"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        cell.SetCellValue(CDec(rows(I)("Popust")))
                    Case "PoreznaStopa"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("PorezNaziv").ToString)
                    Case "Iznos"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        cell.SetCellValue(CDec(rows(I)("Iznos")))
                    Case "Dodatno1"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno1").ToString)
                    Case "Dodatno2"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno2").ToString)
                    Case "Dodatno3"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno3").ToString)
                    Case "Dodatno4"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno4").ToString)
                    Case "Dodatno5"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno5").ToString)
                    Case "Dodatno6"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno6").ToString)
                    Case "Dodatno7"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno7").ToString)
                    Case "Dodatno8"
                        cell.CellStyle = cellStyleContentNoBorder
                        cell.SetCellValue(rows(I)("Dodatno8").ToString)
                    Case "Dodatno9"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        ' An empty Dodatno9 leaves the numeric cell blank instead of failing in
                        ' CDec. Any non-empty text must still convert to a number. Dodatno10
                        ' follows the same rule.
                        If rows(I)("Dodatno9").ToString.Length > 0 Then
                            cell.SetCellValue(CDec(rows(I)("Dodatno9")))
                        End If
                    Case "Dodatno10"
                        cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        cell.CellStyle = cellStyleBroj
                        If rows(I)("Dodatno10").ToString.Length > 0 Then
                            cell.SetCellValue(CDec(rows(I)("Dodatno10")))
                        End If
                End Select

                indexColumn = indexColumn + 1
            Next

            ' The last two columns always follow the template columns, matching the two fixed
            ' header cells.
            cell = Srow.CreateCell(indexColumn)
            cell.CellStyle = cellStyleContentNoBorder
            cell.SetCellValue(rows(I)("Dostavljac").ToString)
            indexColumn = indexColumn + 1

            cell = Srow.CreateCell(indexColumn)
            cell.CellStyle = cellStyleContentNoBorder
            cell.SetCellValue(rows(I)("Vozilo").ToString)
            indexColumn = indexColumn + 1

            indexRow = indexRow + 1

        Next

        ' The save step matches the template version. The .xls write is guarded and returns False
        ' after showing the error. The HTML conversion is unguarded, and the same converter
        ' settings are used.
        If JeHtml = False Then
            Try

                Using FileStream As IO.FileStream = New IO.FileStream(strFileName, IO.FileMode.Create)
                    _WorkBook.Write(FileStream)

                    FileStream.Close()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else

            'Convert the data to Html
            Dim Converter As New NPOI.SS.Converter.ExcelToHtmlConverter()
            With Converter
                .OutputColumnHeaders = False
                .OutputHiddenColumns = True
                .OutputHiddenRows = True
                .OutputLeadingSpacesAsNonBreaking = False
                .OutputRowNumbers = True
                .UseDivsToSpan = True
                .ProcessWorkbook(_WorkBook)
                .Document.Save(strFileName)
            End With

        End If

        ' Reached after either output is saved. A failed HTML conversion throws instead of
        ' returning False.
        Return True
    End Function


End Class
