' Exports stock-taking records to an Excel 97-2003 workbook, or to HTML rendered from that
' workbook. The export method builds one set of cell styles up front. It then walks the header
' table sorted by number and gives each record its own sheet: a date and number block, a column
' header row, the item rows whose IDInventure matches the record's ID, and three total rows summed
' by the private totalling helper. The colour and font helpers turn System.Drawing values into
' palette indexes and workbook fonts while the styles are built. Nothing is written to disk until
' every sheet is filled.
Imports System.Data
Imports System.Drawing
Imports NPOI
Imports NPOI.HPSF
Imports NPOI.POIFS.FileSystem
Imports NPOI.HSSF.UserModel
Imports NPOI.HSSF.Util
Imports NPOI.SS.UserModel
Imports System.Data.SQLite
Imports System.IO


Partial Public Class ExportExcelNPOI


#Region "Fakturiranje"

    ''' <summary>
    ''' Returns True after writing either format, and False when the binary write throws; the HTML
    ''' branch has no handler, so its errors reach the caller. _Tablica must have Broj, Datum and ID
    ''' columns, and _TablicaArtikli must carry IDInventure, rbr and every item column read below,
    ''' or Select and the row indexers throw.
    ''' </summary>
    Public Function ExcelIzvozInventureRobnoStanje(strFileName As String, _Tablica As DataTable, _TablicaArtikli As DataTable, Optional JeHtml As Boolean = False) As Boolean

        ' Create a new workbook
        Dim m_xlsBook As New HSSFWorkbook()
        ' Document properties for the file: the company name comes from the company settings,
        ' while author and title are fixed strings.
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        m_xlsBook.DocumentSummaryInformation = dsi
        Dim xi As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        xi.Author = "InFarkturiranje"
        xi.Title = "Inventura"
        m_xlsBook.SummaryInformation = xi
        Dim sBrojInventure As String

        Dim aLista() As DataRow
        Dim R As DataRow

        ' An empty filter returns every header row, ordered by Broj, so sheets appear in
        ' inventory-number order; with no rows the loop body never runs and no sheet is created.
        aLista = _Tablica.Select(String.Empty, "Broj")
            ' FONTOVI

            Dim m_dataFormat = m_xlsBook.CreateDataFormat()
            ' TABELE ZA FAKTURE
            Dim cellStyleTableBorderedhead = m_xlsBook.CreateCellStyle()
            ' Styles and fonts belong to the workbook, not to a sheet, so they are built once here
            ' and shared by every sheet the loop creates. This is the base body style; the others
            ' clone it and then override alignment or number format.
            cellStyleTableBorderedhead.SetFont(KreirajFont(m_xlsBook, bPredlozakFaktura.FakturaFontM, bPredlozakFaktura.FakturaBojaContent))
            cellStyleTableBorderedhead.TopBorderColor = KreirajBoju(m_xlsBook, bPredlozakFaktura.IspisFakturaBojaArtikli)

            cellStyleTableBorderedhead.WrapText = True

            Dim cellStyleTableBorderedlast = m_xlsBook.CreateCellStyle()
            cellStyleTableBorderedlast.CloneStyleFrom(cellStyleTableBorderedhead)
            cellStyleTableBorderedlast.BorderTop = NPOI.SS.UserModel.BorderStyle.None

            Dim cellStyleTableBordered = m_xlsBook.CreateCellStyle()
            cellStyleTableBordered.CloneStyleFrom(cellStyleTableBorderedhead)
            cellStyleTableBordered.Alignment = HorizontalAlignment.Right
            Dim cellStyleTableBorderedContent = m_xlsBook.CreateCellStyle()
            cellStyleTableBorderedContent.CloneStyleFrom(cellStyleTableBorderedhead)
            cellStyleTableBorderedContent.WrapText = True

            ' Two decimals with thousand grouping for prices and values: 1234567.891 displays as
            ' 1,234,567.89.
            Dim m_DataFormat_CellStyleTableBordered As String = "###,###,##0.00"
            cellStyleTableBordered.DataFormat = m_dataFormat.GetFormat(m_DataFormat_CellStyleTableBordered)

            Dim cellStyleTableBorderedC = m_xlsBook.CreateCellStyle()
            cellStyleTableBorderedC.CloneStyleFrom(cellStyleTableBorderedhead)
            cellStyleTableBorderedC.Alignment = HorizontalAlignment.Right
            ' Three decimals for quantities: 12.5 displays as 12.500.
            Dim m_DataFormat_CellStyleTableBorderedC As String = "###,###,##0.000"
            cellStyleTableBorderedC.DataFormat = m_dataFormat.GetFormat(m_DataFormat_CellStyleTableBorderedC)

            Dim cellStyleTableBolf = m_xlsBook.CreateCellStyle()
            Dim cellStyleTableBolfOnlyBorderhead = m_xlsBook.CreateCellStyle()
            ' Bold variant with the same family and size as the body font; the right-aligned total
            ' styles below are cloned from it.
            cellStyleTableBolfOnlyBorderhead.SetFont(KreirajFont(m_xlsBook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))
            cellStyleTableBolfOnlyBorderhead.Alignment = HorizontalAlignment.Right
            'prvo bez postotka
            Dim cellStyleTableBolfOnlyBorderheadText = m_xlsBook.CreateCellStyle()
            cellStyleTableBolfOnlyBorderheadText.CloneStyleFrom(cellStyleTableBolfOnlyBorderhead)
            'onda broj
            Dim cellStyleTableBolfOnlyBorderheadNumber = m_xlsBook.CreateCellStyle()
            cellStyleTableBolfOnlyBorderheadNumber.CloneStyleFrom(cellStyleTableBolfOnlyBorderhead)
            cellStyleTableBolfOnlyBorderheadNumber.Alignment = HorizontalAlignment.Right
            cellStyleTableBolfOnlyBorderheadNumber.DataFormat = m_dataFormat.GetFormat(m_DataFormat_CellStyleTableBordered)
            'onda zadnjeg
            cellStyleTableBolf.SetFont(KreirajFont(m_xlsBook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))
            Dim cellStyleTableBolflast = m_xlsBook.CreateCellStyle()
            ' Bold, right-aligned, two-decimal style used for the three total values.
            cellStyleTableBolflast.CloneStyleFrom(cellStyleTableBolfOnlyBorderheadNumber)
            Dim cellStyleTableBolfHead = m_xlsBook.CreateCellStyle()
            cellStyleTableBolfHead.CloneStyleFrom(cellStyleTableBolf)
            Dim cellStyleTableBolfOnlyBorderheadheadlast = m_xlsBook.CreateCellStyle()
            ' Right-aligned bold header for numeric columns, so the heading lines up with the
            ' right-aligned figures beneath it.
            cellStyleTableBolfOnlyBorderheadheadlast.CloneStyleFrom(cellStyleTableBolfHead)
            cellStyleTableBolfOnlyBorderheadheadlast.Alignment = HorizontalAlignment.Right


            ' FONT ZA NASLOV


            Dim cellStyleFaktura As ICellStyle = m_xlsBook.CreateCellStyle()
            cellStyleFaktura.SetFont(KreirajFont(m_xlsBook, bPredlozakFaktura.FakturaFontNaslov, bPredlozakFaktura.FakturaFontDodatnoBoja))
            cellStyleFaktura.Alignment = HorizontalAlignment.Center


            Dim cellStyleFakturaDate As ICellStyle = m_xlsBook.CreateCellStyle()
            cellStyleFakturaDate.CloneStyleFrom(cellStyleFaktura)
            ' In an Excel format string, mm between day and year is read as month, so the cell
            ' keeps a real date value but shows day.month.year.
            cellStyleFakturaDate.DataFormat = m_dataFormat.GetFormat("dd.mm.yyyy")
            cellStyleFakturaDate.Alignment = HorizontalAlignment.Left


            Dim cellStyleFakturaTekstic As ICellStyle = m_xlsBook.CreateCellStyle()
            cellStyleFakturaTekstic.CloneStyleFrom(cellStyleFaktura)
            cellStyleFakturaTekstic.Alignment = HorizontalAlignment.Left
        ' For Each takes the array once at loop start, so reassigning aLista to the item rows
        ' further down does not change which header rows are visited.
        For Each R In aLista
            ' Format pads Broj to at least three digits and appends the four-digit year of Datum:
            ' Broj 7 gives 007, a slash, then the year.
            sBrojInventure = Format(R("Broj"), "00#") & "/" & Format(R("Datum"), "yyyy")
            Dim m_ExcelNaziv As String = "INVENTURA br." & sBrojInventure

            ' Sheet names may not contain / or \, so both become underscores, and the record ID is
            ' appended so inventories with the same number and year get distinct names; for ID 15
            ' the name is 007_, the year, then (id15).
            Dim m_ExcelSheetime As String = sBrojInventure.Replace("/", "_").Replace("\", "_") & " (id" & R("ID").ToString & ")"
            ' Names longer than 30 characters are cut to 30, keeping under Excel's 31-character
            ' limit; CreateSheet throws if a name repeats in the workbook.
            If m_ExcelSheetime.Length > 30 Then m_ExcelSheetime = m_ExcelSheetime.Substring(0, 30)
            Dim sheet1 = m_xlsBook.CreateSheet(m_ExcelSheetime)



            Dim row As IRow

            Dim cell As ICell
            Dim rr As Integer

            ' Layout: rows 0 and 1 stay empty, the date goes on row 2, the number on row 3, row 4
            ' is blank and the column header is on row 5, so item rows start at row 6.
            rr = 2

            row = sheet1.CreateRow(rr)

            cell = row.CreateCell(0)
            cell.SetCellType(CellType.String)
            cell.SetCellValue("Datum :")
            cell.CellStyle = cellStyleFakturaTekstic


            cell = row.CreateCell(1)
            ' CDate needs a convertible Datum; a DBNull here throws and aborts the whole export.
            cell.SetCellValue(CDate(R("Datum")))
            cell.CellStyle = cellStyleFakturaDate


            rr = rr + 1

            row = sheet1.CreateRow(rr)

            cell = row.CreateCell(0)
            cell.SetCellType(CellType.String)
            cell.SetCellValue("Broj :")
            cell.CellStyle = cellStyleFakturaTekstic

            cell = row.CreateCell(1)
            cell.SetCellType(CellType.String)
            cell.SetCellValue(m_ExcelNaziv)
            cell.CellStyle = cellStyleFakturaTekstic

            rr = rr + 2

            Dim kolona As Integer
            ' header


            row = sheet1.CreateRow(rr)
            ' Eleven columns, 0 to 10, in a fixed order that the item rows and the totals at
            ' columns 9 and 10 depend on; adding or moving one means shifting every later index.
            kolona = 0

            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfHead
            cell.SetCellValue(bTrenutniJezik.Rbr)
            ' Width is in 1/256 of a character: 80*32 = 2560, about 10 characters; 160*32 gives
            ' about 20 and 320*32 about 40.
            sheet1.SetColumnWidth(kolona, 80 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfHead
            cell.SetCellValue(bTrenutniJezik.Sifra)
            sheet1.SetColumnWidth(kolona, 160 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfHead
            cell.SetCellValue(bTrenutniJezik.NazivArtikla)
            sheet1.SetColumnWidth(kolona, 320 * 32)

            kolona = kolona + 1
            sheet1.SetColumnWidth(kolona, 160 * 32)
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfHead
            cell.SetCellValue(bTrenutniJezik.MjernaJedinica)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadheadlast
            cell.SetCellValue(bTrenutniJezik.Kolicina)
            sheet1.SetColumnWidth(kolona, 80 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadheadlast
            cell.SetCellValue(bTrenutniJezik.NabavnaCijena)
            sheet1.SetColumnWidth(kolona, 160 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadheadlast
            cell.SetCellValue("Nabavna vrijednost")
            sheet1.SetColumnWidth(kolona, 160 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadheadlast
            cell.SetCellValue(bTrenutniJezik.NabavnaCijena & " (AVG)")
            sheet1.SetColumnWidth(kolona, 160 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfHead
            cell.SetCellValue("Nabavna vrijednost (AVG)")
            sheet1.SetColumnWidth(kolona, 160 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadheadlast
            cell.SetCellValue(bTrenutniJezik.Cijena)
            sheet1.SetColumnWidth(kolona, 160 * 32)

            kolona = kolona + 1
            cell = row.CreateCell(kolona)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadheadlast
            cell.SetCellValue(bTrenutniJezik.Global_ProdajnaVrijednostMalo)
            sheet1.SetColumnWidth(kolona, 160 * 32)

            rr = rr + 1

            ' Item rows for this record only, ordered by rbr; the filter string is built from the
            ' numeric ID.
            aLista = _TablicaArtikli.Select("IDInventure = " & R("ID").ToString, "rbr")


            For i As Integer = 0 To aLista.Length - 1
                kolona = 0

                row = sheet1.CreateRow(rr)

                cell = row.CreateCell(kolona)
                cell.CellStyle = cellStyleTableBorderedhead
                ' rbr, Sifra, Naziv and Mjera are written as text, so even a numeric row number
                ' ends up as a string cell.
                cell.SetCellValue(aLista(i)("rbr").ToString)

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.CellStyle = cellStyleTableBorderedhead
                cell.SetCellValue(aLista(i)("Sifra").ToString)

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.CellStyle = cellStyleTableBorderedhead
                cell.SetCellValue(aLista(i)("Naziv").ToString)

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.CellStyle = cellStyleTableBorderedhead
                cell.SetCellValue(aLista(i)("Mjera").ToString)

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleTableBorderedC
                ' DBNull.ToString is empty, so a missing value leaves the cell blank instead of
                ' failing in CDec; a non-empty value that is not numeric still throws. The five
                ' value columns after it follow the same rule.
                If aLista(i)("KolicinaNova").ToString.Length > 0 Then cell.SetCellValue(CDec(aLista(i)("KolicinaNova")))

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleTableBordered
                If aLista(i)("NabCijena").ToString.Length > 0 Then cell.SetCellValue(CDec(aLista(i)("NabCijena")))

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleTableBordered
                If aLista(i)("NabVrijednost").ToString.Length > 0 Then cell.SetCellValue(CDec(aLista(i)("NabVrijednost")))

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleTableBordered
                If aLista(i)("NabCijenaAVG").ToString.Length > 0 Then cell.SetCellValue(CDec(aLista(i)("NabCijenaAVG")))

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleTableBordered
                If aLista(i)("NabVrijednostAVG").ToString.Length > 0 Then cell.SetCellValue(CDec(aLista(i)("NabVrijednostAVG")))

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleTableBordered
                If aLista(i)("Cijena").ToString.Length > 0 Then cell.SetCellValue(CDec(aLista(i)("Cijena")))

                kolona = kolona + 1
                cell = row.CreateCell(kolona)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = cellStyleTableBordered
                If aLista(i)("ProdVrijednost").ToString.Length > 0 Then cell.SetCellValue(CDec(aLista(i)("ProdVrijednost")))


                rr = rr + 1
            Next


            'Nabavna vrijednost
            kolona = 0

            row = sheet1.CreateRow(rr)

            kolona = 9
            cell = row.CreateCell(kolona)
            cell.SetCellType(CellType.String)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadText
            cell.SetCellValue("Nabava ukupno :")

            kolona = 10
            cell = row.CreateCell(kolona)
            cell.SetCellType(CellType.String)
            cell.CellStyle = cellStyleTableBolflast
            ' The sum is taken over _TablicaArtikli filtered by this ID, not over the rows just
            ' written, and is converted to Double because cells store numbers as Double.
            cell.SetCellValue(CDbl(InventuraDajUkupno("NabVrijednost", _TablicaArtikli, CInt(R("ID")))))

            rr = rr + 1

            row = sheet1.CreateRow(rr)

            kolona = 9
            cell = row.CreateCell(kolona)
            cell.SetCellType(CellType.String)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadText
            cell.SetCellValue("Nabava (AVG) ukupno :")

            kolona = 10
            cell = row.CreateCell(kolona)
            cell.SetCellType(CellType.String)
            cell.CellStyle = cellStyleTableBolflast
            cell.SetCellValue(CDbl(InventuraDajUkupno("NabVrijednostAVG", _TablicaArtikli, CInt(R("ID")))))

            rr = rr + 1

            row = sheet1.CreateRow(rr)

            kolona = 9
            cell = row.CreateCell(kolona)
            cell.SetCellType(CellType.String)
            cell.CellStyle = cellStyleTableBolfOnlyBorderheadText
            cell.SetCellValue("Prodaja ukupno :")

            kolona = 10
            cell = row.CreateCell(kolona)
            cell.SetCellType(CellType.String)
            cell.CellStyle = cellStyleTableBolflast
            cell.SetCellValue(CDbl(InventuraDajUkupno("ProdVrijednost", _TablicaArtikli, CInt(R("ID")))))

            rr = 0
            kolona = 0

        Next


        ' A write failure is shown in a message box and not rethrown; the caller gets False.
        ' FileMode.Create overwrites an existing file.
        If JeHtml = False Then
            Try
                Using file = New System.IO.FileStream(strFileName, System.IO.FileMode.Create)
                    m_xlsBook.Write(file)
                    file.Close()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            ' Renders the finished workbook in memory; all sheets go into one HTML document saved
            ' to strFileName, with row numbers shown but no column letters.
            Dim excelToHtmlConverter As NPOI.SS.Converter.ExcelToHtmlConverter
            excelToHtmlConverter = New NPOI.SS.Converter.ExcelToHtmlConverter
            excelToHtmlConverter.OutputColumnHeaders = False
            excelToHtmlConverter.OutputHiddenColumns = True
            excelToHtmlConverter.OutputHiddenRows = True
            excelToHtmlConverter.OutputLeadingSpacesAsNonBreaking = False
            excelToHtmlConverter.OutputRowNumbers = True
            excelToHtmlConverter.UseDivsToSpan = True
            excelToHtmlConverter.ProcessWorkbook(m_xlsBook)
            excelToHtmlConverter.Document.Save(strFileName)


        End If

        Return True
    End Function
    ''' <summary>
    ''' Sums one column over the item rows of one inventory with DataTable.Compute. With no matching
    ''' rows SUM yields DBNull, CDec throws, and the empty Catch leaves the Decimal at its default
    ''' 0; a missing column or a bad expression also ends as 0. nazivKolona goes into the expression
    ''' unquoted, so it must be a plain column name.
    ''' </summary>
    Private Function InventuraDajUkupno(ByVal nazivKolona As String, tablica As DataTable, ID As Integer) As Decimal
        Dim UkupnoCijena As Decimal
        Try
            UkupnoCijena = CDec(tablica.Compute("SUM(" & nazivKolona & ")", "IDInventure = " & ID.ToString))
        Catch ex As Exception

        End Try

        Return UkupnoCijena
    End Function


#End Region


    ''' <summary>
    ''' Maps a System.Drawing colour to an HSSF palette index. An exact RGB match is reused;
    ''' otherwise the colour is added to the workbook's custom palette, and if adding throws, for
    ''' instance when no free slot is left, the nearest existing colour is taken instead. Alpha is
    ''' not considered.
    ''' </summary>
    Private Function KreirajBoju(ByVal xlWorkbook As HSSFWorkbook, ByVal SystemColour As Color) As Short
        Dim FoundColor As HSSFColor
        Dim Palette As HSSFPalette

        Palette = xlWorkbook.GetCustomPalette
        FoundColor = Palette.FindColor(SystemColour.R, SystemColour.G, SystemColour.B)
        If IsNothing(FoundColor) Then
            Try
                FoundColor = Palette.AddColor(SystemColour.R, SystemColour.G, SystemColour.B)
            Catch ex As Exception
                FoundColor = Palette.FindSimilarColor(SystemColour.R, SystemColour.G, SystemColour.B)
            End Try

            KreirajBoju = FoundColor.Indexed
        Else
            KreirajBoju = FoundColor.Indexed
        End If

    End Function


    ''' <summary>
    ''' Builds a new workbook font from a System.Drawing font, copying name, bold, single underline
    ''' and point size; italic and strikeout are not carried over. Each call adds another font to
    ''' the workbook. Returns Nothing when no workbook is given.
    ''' </summary>
    Private Function KreirajFont(ByVal m_Workbook As HSSFWorkbook, originalni_font As System.Drawing.Font, originalna_boja As System.Drawing.Color) As IFont

        Dim hssff_Font As IFont = Nothing
        If Not m_Workbook Is Nothing Then
            hssff_Font = m_Workbook.CreateFont
            With hssff_Font
                .FontName = originalni_font.Name
                If originalni_font.Bold Then .IsBold = True
                If originalni_font.Underline Then .Underline = FontUnderlineType.Single
                ' SizeInPoints converts from the font's own unit, so a font defined in pixels or
                ' another unit still gets the matching point height.
                .FontHeightInPoints = originalni_font.SizeInPoints

            End With
        End If
        Return hssff_Font

    End Function


End Class
