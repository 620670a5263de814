' Converts an in-memory ExcelExportLib document and its named cell styles into an NPOI HSSF (.xls)
' workbook, and can write that workbook to a file. Styles are built first by DodajStilove, which
' records each style name's workbook index in HashStilovi; the sheet-building loop then looks
' those names up for every cell. Source positions are 1-based and are shifted to NPOI's 0-based
' row and column indexes. Merged regions are collected and applied per sheet, while hyperlinks are
' gathered across all sheets and attached only after every sheet exists. The Daj* helpers
' translate the library's enums and colours into NPOI values.
Imports ExcelExportLib
Imports NPOI
Imports NPOI.HPSF
Imports NPOI.HSSF.UserModel

Public Class ExcelKonverter
    ''' <summary>
    ''' Maps a style name to the index of the cell style created for it in the workbook; filled by
    ''' DodajStilove and read while styling cells. It lives on the instance and is never cleared, so
    ''' a name added by an earlier conversion keeps its earlier index.
    ''' </summary>
    Private HashStilovi As Hashtable
    ''' <summary>
    ''' Where a hyperlink must be attached, recorded while cells are created and used once all
    ''' sheets exist.
    ''' </summary>
    Private Structure Link
        Public SheetName As String
        Public IndCelija As Integer
        Public IndRow As Integer
        Public IndKolona As Integer
        Public link_adresa As String
    End Structure
    Public Sub New()
        HashStilovi = New Hashtable
    End Sub
    ''' <summary>
    ''' Building the workbook happens outside the Try, so conversion errors reach the caller; only
    ''' errors while writing are shown in a message box and reported as False. FileMode.Create
    ''' replaces any existing file.
    ''' </summary>
    Public Function Konvertiraj(ByVal file_name As String, ByVal in_dokument As ExcelDocument, ByVal in_styles As Dictionary(Of String, ExcelCellStyle), Optional ByVal doc_title As String = "") As Boolean
        Dim hssfworkbook As HSSFWorkbook = KonvertirajUHSSF(in_dokument, in_styles, doc_title)
        Try
            Using file As New IO.FileStream(file_name, IO.FileMode.Create)
                hssfworkbook.Write(file)
                file.Close()
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the finished workbook without saving it, so callers can write it to any stream
    ''' themselves.
    ''' </summary>
    Public Function KonvertirajUHSSF(ByVal in_dokument As ExcelDocument, ByVal in_styles As Dictionary(Of String, ExcelCellStyle), Optional ByVal doc_title As String = "") As NPOI.HSSF.UserModel.HSSFWorkbook
        Dim hssfworkbook As New HSSFWorkbook()

        ''create a entry of DocumentSummaryInformation
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()

        dsi.Company = bOpcijeTvrtka.NazivTvrtke

        ''set the Dso property of workboot
        hssfworkbook.DocumentSummaryInformation = dsi

        ''create a entry of Summary
        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()

        si.Author = "InFarkturiranje"
        si.Title = doc_title

        hssfworkbook.SummaryInformation = si

        ' Must run before any cell is filled, because the cell loop resolves style names through
        ' HashStilovi.
        DodajStilove(hssfworkbook, in_styles)

        Dim default_sheet As NPOI.SS.UserModel.ISheet
        Dim default_row As NPOI.SS.UserModel.IRow
        Dim default_excel_row As ExcelRow
        Dim default_cell As ExcelCell
        Dim default_npoi_cell As NPOI.SS.UserModel.ICell

        ' Declared once for all sheets but cleared after each sheet's regions are added, so
        ' regions never carry over to the next sheet.
        Dim list_of_merges As New List(Of NPOI.SS.Util.CellRangeAddress)
        ' Kept for the whole workbook and applied at the end, with each link found again by sheet
        ' name, row index and column index.
        Dim lista_linkova As New List(Of Link)

        For ind_tabele = 0 To in_dokument.tables.Count - 1
            default_sheet = hssfworkbook.CreateSheet(in_dokument.tables(ind_tabele).tableName)


            For ind_row = 0 To in_dokument.tables(ind_tabele).rows.Count - 1
                default_excel_row = in_dokument.tables(ind_tabele).rows(ind_row)
                ' Rows without cells are skipped. The NPOI row index comes from the first cell's
                ' 1-based row, so row 5 becomes index 4, whatever the row's place in the list.
                If default_excel_row.cells.Count > 0 Then
                    default_row = default_sheet.CreateRow(default_excel_row.cells(0).GetPosition().row - 1)
                    For ind_cell = 0 To default_excel_row.cells.Count - 1
                        default_cell = default_excel_row.cells(ind_cell)
                        default_npoi_cell = default_row.CreateCell(default_cell.GetPosition().column - 1)
                        ' The NPOI type comes from the declared cell type only; the value set
                        ' below can still be a string, number or date.
                        default_npoi_cell.SetCellType(DajCellType(default_cell.type))
                        ' A non-empty formula takes precedence over the text. Otherwise text that
                        ' parses as a number or date is stored as one unless the cell is typed
                        ' Text, so "0012" stays a string in a Text cell but becomes 12 in a
                        ' Numeric cell.
                        If Not default_cell._cellFormula Is Nothing AndAlso default_cell._cellFormula.Length > 0 Then
                            default_npoi_cell.SetCellFormula(default_cell._cellFormula)
                        Else
                            If default_cell.type <> eCellType.Text AndAlso IsNumeric(default_cell.text) Then
                                default_npoi_cell.SetCellValue(CDec(default_cell.text))
                            ElseIf default_cell.type <> eCellType.Text AndAlso IsDate(default_cell.text) Then
                                default_npoi_cell.SetCellValue(CDate(default_cell.text))
                            Else
                                default_npoi_cell.SetCellValue(default_cell.text)
                            End If
                        End If


                        If Not default_cell.cellStyle Is Nothing AndAlso default_cell.cellStyle.Length > 0 Then
                            ' A name missing from HashStilovi, such as a style whose creation
                            ' failed, gives Nothing, which converts to style index 0.
                            default_npoi_cell.CellStyle = hssfworkbook.GetCellStyleAt(HashStilovi(default_cell.cellStyle))
                        End If


                        ' Only done when the cell spans more than itself; the covered cells
                        ' receive the anchor's style so borders and fill extend over the merged
                        ' area.
                        If default_cell._cellMergeAcros > 0 Or default_cell._cellMergeDown > 0 Then
                            If Not default_npoi_cell.CellStyle Is Nothing Then
                                If default_cell._cellMergeAcros > 0 Then
                                    ' The 1-based column equals the 0-based index just right of
                                    ' the anchor, so column 3 with a span of 2 styles indexes 3
                                    ' and 4 beside the anchor at index 2.
                                    For colm_ind = default_cell.GetPosition().column To default_cell.GetPosition().column - 1 + default_cell._cellMergeAcros
                                        If default_row.Cells.Count - 1 < colm_ind Then
                                            default_row.CreateCell(colm_ind).CellStyle = default_npoi_cell.CellStyle
                                        Else
                                            default_row.Cells(colm_ind).CellStyle = default_npoi_cell.CellStyle
                                        End If

                                    Next
                                End If

                                If default_cell._cellMergeDown > 0 Then
                                    For row_ind = default_cell.GetPosition().row To default_cell.GetPosition().row - 1 + default_cell._cellMergeAcros

                                    Next
                                End If
                            End If
                            ' Range is inclusive and 0-based: a cell at row 2, column 3 with down
                            ' 1 and across 2 merges rows 1 to 2 and columns 2 to 4.
                            list_of_merges.Add(New NPOI.SS.Util.CellRangeAddress(default_cell.GetPosition().row - 1, default_cell.GetPosition().row - 1 + default_cell._cellMergeDown, default_cell.GetPosition().column - 1, default_cell.GetPosition().column - 1 + default_cell._cellMergeAcros))
                        End If
                        ' Only the position is stored here; the link is created after every sheet
                        ' is built.
                        If Not default_cell.HRef Is Nothing AndAlso default_cell.HRef.Length > 0 Then
                            Dim link_temp As New Link
                            link_temp.IndCelija = ind_cell
                            link_temp.IndKolona = default_npoi_cell.ColumnIndex
                            link_temp.IndRow = default_npoi_cell.RowIndex
                            link_temp.SheetName = default_sheet.SheetName
                            link_temp.link_adresa = default_cell.HRef
                            lista_linkova.Add(link_temp)
                        End If
                    Next
                End If
            Next

            For merge_ind = 0 To list_of_merges.Count - 1
                default_sheet.AddMergedRegion(list_of_merges(merge_ind))
            Next
            list_of_merges.Clear()

            For col_ind = 0 To in_dokument.tables(ind_tabele).columns.Count - 1
                ' Source width is divided by this constant and scaled by 256, since SetColumnWidth
                ' takes units of 1/256 character; a width of 54.019014693172 gives 10 * 256 =
                ' 2560.
                default_sheet.SetColumnWidth(col_ind, CInt(in_dokument.tables(ind_tabele).columns(col_ind).width / 5.4019014693172 * 256))
            Next
        Next

        For link_ind = 0 To lista_linkova.Count - 1
            ' Document-type links point inside the workbook, and the address is used as given.
            Dim link_new As New HSSFHyperlink(NPOI.SS.UserModel.HyperlinkType.Document)
            link_new.Address = lista_linkova(link_ind).link_adresa
            hssfworkbook.GetSheet(lista_linkova(link_ind).SheetName).GetRow(lista_linkova(link_ind).IndRow).GetCell(lista_linkova(link_ind).IndKolona).Hyperlink = link_new
        Next

        Return hssfworkbook

    End Function
    ''' <summary>
    ''' Date maps to Numeric because Excel stores dates as numbers; types not listed become Blank.
    ''' </summary>
    Private Function DajCellType(ByVal in_cell_type As ExcelExportLib.eCellType) As NPOI.SS.UserModel.CellType
        Select Case in_cell_type
            Case eCellType.Default, eCellType.Integer, eCellType.Decimal, eCellType.Numeric
                Return NPOI.SS.UserModel.CellType.Numeric
            Case eCellType.Date
                Return NPOI.SS.UserModel.CellType.Numeric
            Case eCellType.Text
                Return NPOI.SS.UserModel.CellType.String
            Case Else
                Return NPOI.SS.UserModel.CellType.Blank
        End Select
    End Function
    ''' <summary>
    ''' Creates one workbook cell style per entry and records its index under the style's name. The
    ''' data-format table is fetched once and reused for every style.
    ''' </summary>
    Private Function DodajStilove(ByVal RadnaKnjiga As HSSFWorkbook, ByVal stilovi As Dictionary(Of String, ExcelCellStyle)) As Boolean
        Dim rezultat As New Hashtable
        Dim format As NPOI.SS.UserModel.IDataFormat = RadnaKnjiga.CreateDataFormat()
        For Each kvp In stilovi
            ' Any error while building a style is swallowed, leaving that name out of HashStilovi,
            ' so cells using it fall back to index 0.
            Try
                Dim novi_stil As NPOI.SS.UserModel.ICellStyle = RadnaKnjiga.CreateCellStyle
                If kvp.Value.horizontal.HasValue Then
                    novi_stil.Alignment = DajHorizontalAlligment(kvp.Value.horizontal.Value)
                Else
                    ' An unset alignment becomes Left, while an explicit Default is mapped to
                    ' General by DajHorizontalAlligment.
                    novi_stil.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Left
                End If

                ' Each side is set independently, and a side's colour is applied only when the
                ' border gives one.
                If kvp.Value.borders.Count > 0 Then
                    If kvp.Value.borders.ContainsKey(eBorderPosition.Bottom) Then
                        novi_stil.BorderBottom = DajDebljinuBorder(kvp.Value.borders(eBorderPosition.Bottom))
                        If kvp.Value.borders(eBorderPosition.Bottom).BorderColor.HasValue Then
                            novi_stil.BottomBorderColor = DajBoju(RadnaKnjiga, kvp.Value.borders(eBorderPosition.Bottom).BorderColor.Value)
                        End If
                    End If

                    If kvp.Value.borders.ContainsKey(eBorderPosition.Left) Then
                        novi_stil.BorderLeft = DajDebljinuBorder(kvp.Value.borders(eBorderPosition.Left))
                        If kvp.Value.borders(eBorderPosition.Left).BorderColor.HasValue Then
                            novi_stil.LeftBorderColor = DajBoju(RadnaKnjiga, kvp.Value.borders(eBorderPosition.Left).BorderColor.Value)
                        End If
                    End If

                    If kvp.Value.borders.ContainsKey(eBorderPosition.Right) Then
                        novi_stil.BorderRight = DajDebljinuBorder(kvp.Value.borders(eBorderPosition.Right))
                        If kvp.Value.borders(eBorderPosition.Right).BorderColor.HasValue Then
                            novi_stil.RightBorderColor = DajBoju(RadnaKnjiga, kvp.Value.borders(eBorderPosition.Right).BorderColor.Value)
                        End If

                    End If

                    If kvp.Value.borders.ContainsKey(eBorderPosition.Top) Then
                        novi_stil.BorderTop = DajDebljinuBorder(kvp.Value.borders(eBorderPosition.Top))

                        If kvp.Value.borders(eBorderPosition.Top).BorderColor.HasValue Then
                            novi_stil.TopBorderColor = DajBoju(RadnaKnjiga, kvp.Value.borders(eBorderPosition.Top).BorderColor.Value)
                        End If

                    End If

                End If

                If Not IsNothing(kvp.Value.numberFormat) AndAlso kvp.Value.numberFormat.Length > 0 Then
                    ' GetFormat returns the index of this format string, adding it to the workbook
                    ' when it is new.
                    novi_stil.DataFormat = format.GetFormat(kvp.Value.numberFormat)
                End If

                ' Both colours get the same value because a SolidForeground pattern displays the
                ' foreground colour.
                If kvp.Value.BacgroundColor.HasValue Then
                    novi_stil.FillBackgroundColor = DajBoju(RadnaKnjiga, kvp.Value.BacgroundColor.Value)
                    novi_stil.FillForegroundColor = DajBoju(RadnaKnjiga, kvp.Value.BacgroundColor.Value)
                    novi_stil.FillPattern = NPOI.SS.UserModel.FillPattern.SolidForeground
                End If

                ' A font is created only when family, bold or colour is set; a style with only
                ' underline or size keeps the default font.
                If Not kvp.Value.Font Is Nothing AndAlso (kvp.Value.Font.FontFamily.HasValue Or kvp.Value.Font.Bold.HasValue Or kvp.Value.Font.Color.HasValue) Then
                    Dim novi_font As NPOI.SS.UserModel.IFont = DajFont(RadnaKnjiga, kvp.Value.Font)
                    novi_stil.SetFont(novi_font)
                End If

                If kvp.Value.vertical.HasValue Then
                    novi_stil.VerticalAlignment = DajVerticalAllingment(kvp.Value.vertical.Value)
                End If

                If kvp.Value.wrapText.HasValue Then
                    novi_stil.WrapText = kvp.Value.wrapText.Value
                End If

                ' Keyed by the style's own name, not the dictionary key. Adding a name already
                ' present throws and is caught, so the first index for that name is kept.
                HashStilovi.Add(kvp.Value.name, novi_stil.Index)
            Catch ex As Exception

            End Try
        Next
    End Function
    ''' <summary>
    ''' Default maps to Bottom, and both justify variants map to Justify.
    ''' </summary>
    Private Function DajVerticalAllingment(ByVal in_alligment As eVerticalAlignment) As NPOI.SS.UserModel.VerticalAlignment
        Select Case in_alligment
            Case eVerticalAlignment.Default, eVerticalAlignment.Bottom
                Return NPOI.SS.UserModel.VerticalAlignment.Bottom
            Case eVerticalAlignment.Center
                Return NPOI.SS.UserModel.VerticalAlignment.Center
            Case eVerticalAlignment.Distributed
                Return NPOI.SS.UserModel.VerticalAlignment.Distributed
            Case eVerticalAlignment.Justify, eVerticalAlignment.JustifyDistributed
                Return NPOI.SS.UserModel.VerticalAlignment.Justify
            Case eVerticalAlignment.Top
                Return NPOI.SS.UserModel.VerticalAlignment.Top
        End Select
    End Function
    ''' <summary>
    ''' Creates a new workbook font and copies over only the properties that have values; with no
    ''' workbook it returns Nothing.
    ''' </summary>
    Private Function DajFont(ByVal RadnaKnjiga As HSSFWorkbook, ByVal originalni_font As ExcelCellStyleFont) As NPOI.SS.UserModel.IFont
        Dim font As NPOI.SS.UserModel.IFont = Nothing
        If Not RadnaKnjiga Is Nothing Then
            font = RadnaKnjiga.CreateFont
            With font
                If originalni_font.FontFamily.HasValue Then
                    .FontName = originalni_font.FontFamily.Value
                End If
                If originalni_font.Bold.HasValue Then
                    .IsBold = originalni_font.Bold.Value
                End If
                ' Only HasValue is checked, so any set value, False included, gives single
                ' underline.
                If originalni_font.Underline.HasValue Then
                    .Underline = NPOI.SS.UserModel.FontUnderlineType.Single
                End If
                If originalni_font.Color.HasValue Then
                    .Color = DajBoju(RadnaKnjiga, originalni_font.Color.Value)
                End If
                If originalni_font.Size.HasValue Then
                    .FontHeightInPoints = originalni_font.Size.Value
                End If
            End With
        End If
        Return font
    End Function
    ''' <summary>
    ''' Returns a palette index for the colour, using only R, G and B. An exact palette match is
    ''' reused; otherwise the colour is added, and if adding throws the nearest existing palette
    ''' colour is used instead.
    ''' </summary>
    Private Function DajBoju(ByVal RadnaKnjiga As HSSFWorkbook, ByVal SystemColour As Color) As Short
        Dim main_palette As HSSFPalette = RadnaKnjiga.GetCustomPalette
        Dim npoi_color As HSSF.Util.HSSFColor = main_palette.FindColor(SystemColour.R, SystemColour.G, SystemColour.B)
        If IsNothing(npoi_color) Then
            Try
                npoi_color = main_palette.AddColor(SystemColour.R, SystemColour.G, SystemColour.B)
            Catch ex As Exception
                npoi_color = main_palette.FindSimilarColor(SystemColour.R, SystemColour.G, SystemColour.B)
            End Try
            Return npoi_color.Indexed
        Else
            Return npoi_color.Indexed
        End If
    End Function
    ''' <summary>
    ''' CenterContinuous becomes CenterSelection, JustifyDistributed becomes Distributed, and
    ''' unlisted values fall back to General.
    ''' </summary>
    Private Function DajHorizontalAlligment(ByVal in_alligment As ExcelExportLib.eHorizontalAlignment) As NPOI.SS.UserModel.HorizontalAlignment
        Select Case in_alligment
            Case eHorizontalAlignment.Default
                Return NPOI.SS.UserModel.HorizontalAlignment.General
            Case eHorizontalAlignment.Center
                Return NPOI.SS.UserModel.HorizontalAlignment.Center
            Case eHorizontalAlignment.CenterContinuous
                Return NPOI.SS.UserModel.HorizontalAlignment.CenterSelection
            Case eHorizontalAlignment.Distributed
                Return NPOI.SS.UserModel.HorizontalAlignment.Distributed
            Case eHorizontalAlignment.Fill
                Return NPOI.SS.UserModel.HorizontalAlignment.Fill
            Case eHorizontalAlignment.Justify
                Return NPOI.SS.UserModel.HorizontalAlignment.Justify
            Case eHorizontalAlignment.JustifyDistributed
                Return NPOI.SS.UserModel.HorizontalAlignment.Distributed
            Case eHorizontalAlignment.Left
                Return NPOI.SS.UserModel.HorizontalAlignment.Left
            Case eHorizontalAlignment.Right
                Return NPOI.SS.UserModel.HorizontalAlignment.Right
            Case Else
                Return NPOI.SS.UserModel.HorizontalAlignment.General
        End Select
    End Function
    ''' <summary>
    ''' Weight is checked before style, so a border with both a known weight and a dash style comes
    ''' out as a plain solid line of that weight.
    ''' </summary>
    Private Function DajDebljinuBorder(ByVal in_border As ExcelCellStyleBorder) As NPOI.SS.UserModel.BorderStyle
        Dim weight As ExcelExportLib.eBorderWeight? = in_border.BorderWeight
        ' When the weight is Nothing each comparison yields Nothing, which If treats as false, so
        ' control reaches the style mapping.
        If weight = ExcelExportLib.eBorderWeight.Thick Then
            Return NPOI.SS.UserModel.BorderStyle.Thick
        ElseIf weight = ExcelExportLib.eBorderWeight.Hair Then
            Return NPOI.SS.UserModel.BorderStyle.Hair
        ElseIf weight = ExcelExportLib.eBorderWeight.Medium Then
            Return NPOI.SS.UserModel.BorderStyle.Medium
        ElseIf weight = ExcelExportLib.eBorderWeight.Thin Then
            Return NPOI.SS.UserModel.BorderStyle.Thin
        Else
            Select Case in_border.BorderStyle
                Case ExcelExportLib.eBorderStyle.Dash
                    Return NPOI.SS.UserModel.BorderStyle.Dashed
                Case ExcelExportLib.eBorderStyle.DashDot
                    Return NPOI.SS.UserModel.BorderStyle.DashDot
                Case ExcelExportLib.eBorderStyle.DashDotDot
                    Return NPOI.SS.UserModel.BorderStyle.DashDotDot
                Case ExcelExportLib.eBorderStyle.Dot
                    Return NPOI.SS.UserModel.BorderStyle.Dotted
                Case ExcelExportLib.eBorderStyle.Double
                    Return NPOI.SS.UserModel.BorderStyle.Double
                Case ExcelExportLib.eBorderStyle.None
                    Return NPOI.SS.UserModel.BorderStyle.None
                Case ExcelExportLib.eBorderStyle.SlantDashDot
                    Return NPOI.SS.UserModel.BorderStyle.SlantedDashDot
                ' For other styles the weight's numeric value is returned as a BorderStyle; if
                ' that conversion throws, for instance with no weight, 0 is returned.
                Case Else
                    Try
                        Return in_border.BorderWeight
                    Catch ex As Exception
                        Return 0
                    End Try
            End Select
        End If

    End Function
End Class
