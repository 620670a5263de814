' ExcelExportLib: the program's own Excel document model. ExportExcel, Graf, Grafovi and
' Export.Prodaja build a document of tables, rows, cells and named styles; Save writes it as an
' Excel XML spreadsheet (SpreadsheetML 2003, opened by Excel and LibreOffice), and ExcelKonverter
' reads the same model into NPOI's HSSFWorkbook (.xls).
Namespace Global.ExcelExportLib

    ''' <summary>
    ''' Each name is written through ToString as the Border's ss:Position. The style keys its
    ''' borders by this value, so a style holds at most one border per side.
    ''' </summary>
    Public Enum eBorderPosition
        Left
        Top
        Right
        Bottom
    End Enum

    ''' <summary>
    ''' Written by name as ss:LineStyle. None is the value a new ExcelCellStyleBorder starts with.
    ''' </summary>
    Public Enum eBorderStyle
        None
        Continuous
        Dash
        Dot
        DashDot
        DashDotDot
        SlantDashDot
        [Double]
    End Enum

    ''' <summary>The values are Excel XML's ss:Weight.</summary>
    Public Enum eBorderWeight
        Hair = 0
        Thin = 1
        Medium = 2
        Thick = 3
    End Enum

    ''' <summary>
    ''' ExcelCellStyle.Write skips Default and writes CenterContinuous as CenterAcrossSelection.
    ''' Every other value is written by its name.
    ''' </summary>
    Public Enum eHorizontalAlignment
        [Default]
        Left
        Center
        Right
        Fill
        Justify
        CenterContinuous
        Distributed
        JustifyDistributed
    End Enum

    ''' <summary>
    ''' As with the horizontal alignment, Default writes no attribute and the rest are written by
    ''' name.
    ''' </summary>
    Public Enum eVerticalAlignment
        [Default]
        Top
        Bottom
        Center
        Justify
        Distributed
        JustifyDistributed
    End Enum

    ''' <summary>Underline (the hyperlink style of ExportExcel) is written as the font's single underline.</summary>
    Public Enum eFontVerticalAlign
        ''' <summary>
        ''' None writes nothing. Subscript and Superscript are written by name as the font's
        ''' ss:VerticalAlign.
        ''' </summary>
        None
        Subscript
        Superscript
        Underline
    End Enum

    Public Enum eFontFamily
        Automatic
    End Enum

    ''' <summary>
    ''' Date drops the time of day and keeps the short date as the cell's text. DateTime keeps the
    ''' full value.
    ''' </summary>
    Public Enum eDateType
        [Date]
        DateTime
    End Enum

    ''' <summary>
    ''' ExcelCell.Write writes Date as DateTime and Integer, Decimal and Numeric as Number. Text,
    ''' and Default by falling through, are written as String.
    ''' </summary>
    Public Enum eCellType
        [Default]
        Text
        Numeric
        [Integer]
        [Decimal]
        [Date]
    End Enum

    Public Class ExcelDocument
        Public tables As New List(Of ExcelTable)
        ''' <summary>
        ''' UTF8Encoding(False) writes no byte order mark. Save passes this encoding to the
        ''' XmlWriter, so a caller that replaces it changes the file's encoding and its XML
        ''' declaration.
        ''' </summary>
        Public xml_encoding As System.Text.Encoding = New System.Text.UTF8Encoding(False)

        ''' <summary>
        ''' Each table becomes one worksheet, in the order added. Names are stored as given, with no
        ''' check for length or for duplicates.
        ''' </summary>
        Public Function AddTable(ByVal table_name As String) As ExcelTable
            Dim t As New ExcelTable(table_name)
            tables.Add(t)
            Return t
        End Function

        ''' <summary>Writes the document with every style registered in ExcelCellStyle.styles.</summary>
        Public Sub Save(ByVal file_name As String)
            ' The SpreadsheetML namespace; every element and ss: attribute in the workbook is
            ' written in it, and ExcelCell.Write and ExcelCellStyle.Write repeat the same string.
            Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim settings As New System.Xml.XmlWriterSettings With {.Indent = True, .Encoding = xml_encoding}
            Using w = System.Xml.XmlWriter.Create(file_name, settings)
                w.WriteStartDocument()
                ' The mso-application processing instruction lets Windows open the .xml file in
                ' Excel instead of as plain XML.
                w.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
                w.WriteStartElement("Workbook", ss)
                w.WriteAttributeString("xmlns", "o", Nothing, "urn:schemas-microsoft-com:office:office")
                w.WriteAttributeString("xmlns", "x", Nothing, "urn:schemas-microsoft-com:office:excel")
                w.WriteAttributeString("xmlns", "ss", Nothing, ss)
                w.WriteAttributeString("xmlns", "html", Nothing, "http://www.w3.org/TR/REC-html40")

                ' Styles come before the worksheets, and the whole shared registry is written. A
                ' style registered by an earlier export in the same process therefore also appears
                ' in this file.
                w.WriteStartElement("Styles", ss)
                For Each st In ExcelCellStyle.styles.Values
                    st.Write(w)
                Next
                w.WriteEndElement()

                For Each t In tables
                    w.WriteStartElement("Worksheet", ss)
                    w.WriteAttributeString("Name", ss, t.tableName)
                    w.WriteStartElement("Table", ss)
                    ' Columns carry no index, so the Nth entry sizes column N. A table with fewer
                    ' columns than cells leaves the rest at Excel's default width.
                    For Each c In t.columns
                        w.WriteStartElement("Column", ss)
                        w.WriteAttributeString("AutoFitWidth", ss, If(c.autoFit, "1", "0"))
                        ' InvariantCulture keeps the decimal point: 75.5 becomes "75.5", not
                        ' "75,5" as under a comma culture.
                        w.WriteAttributeString("Width", ss, c.width.ToString(Globalization.CultureInfo.InvariantCulture))
                        w.WriteEndElement()
                    Next
                    For Each r In t.rows
                        w.WriteStartElement("Row", ss)
                        w.WriteAttributeString("Index", ss, r.index.ToString)
                        For Each cell In r.cells
                            cell.Write(w)
                        Next
                        w.WriteEndElement()
                    Next
                    ' Closes Table first, then Worksheet; the order must mirror the two starts
                    ' above.
                    w.WriteEndElement()
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.WriteEndDocument()
            End Using
        End Sub
    End Class

    Public Class ExcelColumn
        Public autoFit As Boolean
        Public width As Double
    End Class

    Public Class ExcelTable
        Public tableName As String
        Public columns As New List(Of ExcelColumn)
        Public rows As New List(Of ExcelRow)

        Public Sub New(ByVal table_name As String)
            tableName = table_name
        End Sub

        Public Function AddColumn(ByVal auto_fit As Boolean, ByVal column_width As Double) As ExcelColumn
            Dim c As New ExcelColumn With {.autoFit = auto_fit, .width = column_width}
            columns.Add(c)
            Return c
        End Function

        ''' <summary>Rows follow one another: the new row's index (1-based) is the row count.</summary>
        Public Function AddRow() As ExcelRow
            Dim r As New ExcelRow(rows.Count + 1)
            rows.Add(r)
            Return r
        End Function
    End Class

    Public Class ExcelRow
        Public index As Integer
        Public cells As New List(Of ExcelCell)
        ''' <summary>
        ''' Columns requested by SkipCell that no cell has yet consumed.
        ''' </summary>
        Private _skip As Integer

        Public Sub New(ByVal row_index As Integer)
            index = row_index
        End Sub

        ''' <summary>The next cell stands right after the previous one, plus the cells skipped since (a merge does not move it: the callers skip the merged cells).</summary>
        Private Function NextCell() As ExcelCell
            ' Example: a cell in column 1, then SkipCell(1), gives col = 1 + 1 + 1 = 3. The first
            ' cell of a row with no skips gets column 1.
            Dim col As Integer = 1 + _skip
            If cells.Count > 0 Then col += cells(cells.Count - 1).index
            ' Reset so that a skip moves only the one cell that follows it.
            _skip = 0
            Dim c As New ExcelCell(index, col)
            cells.Add(c)
            Return c
        End Function

        ''' <summary>
        ''' Skips add up until the next cell. A skip at the end of a row writes nothing.
        ''' </summary>
        Public Sub SkipCell(Optional ByVal count As Integer = 1)
            _skip += count
        End Sub

        ''' <summary>A text, number or date value; its type is taken from the value.</summary>
        Public Function AddCell(ByVal value As Object, Optional ByVal href As String = Nothing) As ExcelCell
            Dim c As ExcelCell = NextCell()
            c.HRef = href
            ' Nothing and DBNull still take a column as an empty text cell, so they can carry a
            ' style such as a border.
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                c.type = eCellType.Text
                c.text = String.Empty
            ElseIf TypeOf value Is String OrElse TypeOf value Is Char Then
                c.type = eCellType.Text
                c.text = value.ToString
            ElseIf TypeOf value Is Date Then
                ' Returns early, so a Date keeps its time through DateTime and the shared value
                ' block below does not overwrite its text.
                Return SetDate(c, eDateType.DateTime, CDate(value))
            ElseIf TypeOf value Is Decimal Then
                ' Decimal is tested before the integer types and the general IsNumeric check, so
                ' it keeps its own cell type.
                c.type = eCellType.Decimal
            ElseIf TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then
                c.type = eCellType.Integer
            ElseIf IsNumeric(value) Then
                c.type = eCellType.Numeric
            Else
                c.type = eCellType.Text
                c.text = value.ToString
            End If
            ' Non-text cells keep the raw value for Write's invariant output. Text is only a
            ' current-culture copy.
            If c.type <> eCellType.Text Then
                c.value = value
                c.text = value.ToString
            End If
            Return c
        End Function

        Public Function AddCell(ByVal date_type As eDateType, ByVal value As Date) As ExcelCell
            Return SetDate(NextCell(), date_type, value)
        End Function

        Private Function SetDate(ByVal c As ExcelCell, ByVal date_type As eDateType, ByVal value As Date) As ExcelCell
            c.type = eCellType.Date
            If date_type = eDateType.Date Then value = value.Date
            c.value = value
            ' The text follows the current culture, while Write uses the value itself.
            c.text = If(date_type = eDateType.Date, value.ToShortDateString, value.ToString)
            Return c
        End Function
    End Class

    Public Structure ExcelCellPosition
        Public row As Integer
        Public column As Integer
    End Structure

    Public Class ExcelCell
        Public text As String = String.Empty
        Public type As eCellType = eCellType.Text
        ''' <summary>
        ''' Must equal a key in ExcelCellStyle.styles. Nothing checks it, and an empty or Nothing
        ''' value writes no StyleID.
        ''' </summary>
        Public cellStyle As String
        ''' <summary>The cell's column, 1-based.</summary>
        Public index As Integer
        Public HRef As String
        ''' <summary>
        ''' Both merge counts are extra cells beyond this one: 1 covers two columns or rows, and 0
        ''' merges nothing. NextCell does not skip them.
        ''' </summary>
        Public _cellFormula As String
        Public _cellMergeAcros As Integer
        Public _cellMergeDown As Integer
        ''' <summary>
        ''' Set only for Date and number cells, and read by Write in place of text.
        ''' </summary>
        Friend value As Object
        Private _row As Integer

        Public Sub New(ByVal row_index As Integer, ByVal column_index As Integer)
            _row = row_index
            index = column_index
        End Sub

        Public Function GetPosition() As ExcelCellPosition
            Return New ExcelCellPosition With {.row = _row, .column = index}
        End Function

        Friend Sub Write(ByVal w As System.Xml.XmlWriter)
            Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim inv = Globalization.CultureInfo.InvariantCulture
            w.WriteStartElement("Cell", ss)
            ' Every cell writes its own Index, so the columns skipped by SkipCell come out as
            ' empty gaps.
            w.WriteAttributeString("Index", ss, index.ToString)
            If Not String.IsNullOrEmpty(cellStyle) Then w.WriteAttributeString("StyleID", ss, cellStyle)
            If _cellMergeAcros > 0 Then w.WriteAttributeString("MergeAcross", ss, _cellMergeAcros.ToString)
            If _cellMergeDown > 0 Then w.WriteAttributeString("MergeDown", ss, _cellMergeDown.ToString)
            If Not String.IsNullOrEmpty(HRef) Then w.WriteAttributeString("HRef", ss, HRef)
            w.WriteStartElement("Data", ss)
            Select Case type
                Case eCellType.Date
                    w.WriteAttributeString("Type", ss, "DateTime")
                    ' The literal T and InvariantCulture give Excel's ISO form, year-month-day T
                    ' hour:minute:second.millisecond, whatever the machine's culture.
                    w.WriteString(CDate(value).ToString("yyyy-MM-dd\THH:mm:ss.fff", inv))
                Case eCellType.Integer, eCellType.Decimal, eCellType.Numeric
                    w.WriteAttributeString("Type", ss, "Number")
                    ' Invariant conversion: a Decimal 1234.5 is written as "1234.5". The style's
                    ' numberFormat decides how it is shown.
                    w.WriteString(Convert.ToString(value, inv))
                Case Else
                    w.WriteAttributeString("Type", ss, "String")
                    ' XmlWriter escapes characters such as < and & in the text.
                    w.WriteString(text)
            End Select
            w.WriteEndElement()
            w.WriteEndElement()
        End Sub
    End Class

    Public Class ExcelCellStyleFont
        Public Bold As Boolean?
        Public Underline As Boolean?
        Public Size As Double?
        Public Color As System.Drawing.Color?
        Public FontFamily As eFontFamily?
        Public VerticalAlign As eFontVerticalAlign?
    End Class

    Public Class ExcelCellStyleBorder
        Public BorderStyle As eBorderStyle
        Public BorderWeight As eBorderWeight?
        Public BorderColor As System.Drawing.Color?
    End Class

    Public Class ExcelCellStyle
        ''' <summary>Every style registered by name; cells name their style, and Save and the callers' copies read them from here.</summary>
        Public Shared styles As New Dictionary(Of String, ExcelCellStyle)

        ''' <summary>
        ''' The name becomes the style's ss:ID, which cells reference through cellStyle.
        ''' excelStyleName is an optional ss:Name.
        ''' </summary>
        Public name As String
        Public excelStyleName As String
        Public Font As New ExcelCellStyleFont
        ''' <summary>
        ''' Keyed by side, so a second border on the same side replaces the first one.
        ''' </summary>
        Public borders As New Dictionary(Of eBorderPosition, ExcelCellStyleBorder)
        Public horizontal As eHorizontalAlignment?
        Public vertical As eVerticalAlignment?
        Public numberFormat As String
        Public wrapText As Boolean?
        Public BacgroundColor As System.Drawing.Color?

        ''' <summary>Registers a new, empty style under the name; a style already under it is replaced.</summary>
        Public Shared Function AddCellStyle(ByVal style_name As String) As ExcelCellStyle
            Dim st As New ExcelCellStyle With {.name = style_name}
            styles(style_name) = st
            Return st
        End Function

        Public Sub AddBorder(ByVal position As eBorderPosition, ByVal style As eBorderStyle, ByVal weight As eBorderWeight, ByVal color As System.Drawing.Color)
            borders(position) = New ExcelCellStyleBorder With {.BorderStyle = style, .BorderWeight = weight, .BorderColor = color}
        End Sub

        ''' <summary>A black border; with no position it is the top one (Grafovi's header styles).</summary>
        Public Sub AddBorder(Optional ByVal position As eBorderPosition = eBorderPosition.Top, Optional ByVal style As eBorderStyle = eBorderStyle.Continuous, Optional ByVal weight As eBorderWeight = eBorderWeight.Thick)
            AddBorder(position, style, weight, System.Drawing.Color.Black)
        End Sub

        Private Shared Function Boja(ByVal c As System.Drawing.Color) As String
            ' Drops alpha and writes RGB as hex: Color.Black gives "#000000", and (255, 128, 0)
            ' gives "#FF8000".
            Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
        End Function

        Friend Sub Write(ByVal w As System.Xml.XmlWriter)
            Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
            w.WriteStartElement("Style", ss)
            w.WriteAttributeString("ID", ss, name)
            If Not String.IsNullOrEmpty(excelStyleName) Then w.WriteAttributeString("Name", ss, excelStyleName)
            ' The Alignment element is written only when at least one of its three settings is
            ' set.
            If horizontal.HasValue Or vertical.HasValue Or wrapText.HasValue Then
                w.WriteStartElement("Alignment", ss)
                If horizontal.HasValue AndAlso horizontal.Value <> eHorizontalAlignment.Default Then
                    w.WriteAttributeString("Horizontal", ss, If(horizontal.Value = eHorizontalAlignment.CenterContinuous, "CenterAcrossSelection", horizontal.Value.ToString))
                End If
                If vertical.HasValue AndAlso vertical.Value <> eVerticalAlignment.Default Then w.WriteAttributeString("Vertical", ss, vertical.Value.ToString)
                If wrapText.HasValue Then w.WriteAttributeString("WrapText", ss, If(wrapText.Value, "1", "0"))
                w.WriteEndElement()
            End If
            If borders.Count > 0 Then
                w.WriteStartElement("Borders", ss)
                For Each kvp In borders
                    w.WriteStartElement("Border", ss)
                    w.WriteAttributeString("Position", ss, kvp.Key.ToString)
                    w.WriteAttributeString("LineStyle", ss, kvp.Value.BorderStyle.ToString)
                    ' The enum's number is the ss:Weight value: Thin gives "1" and Thick gives
                    ' "3".
                    If kvp.Value.BorderWeight.HasValue Then w.WriteAttributeString("Weight", ss, CInt(kvp.Value.BorderWeight.Value).ToString)
                    If kvp.Value.BorderColor.HasValue Then w.WriteAttributeString("Color", ss, Boja(kvp.Value.BorderColor.Value))
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            End If
            ' The Font element is always written, even when none of its settings is set.
            w.WriteStartElement("Font", ss)
            If Font.Bold.HasValue Then w.WriteAttributeString("Bold", ss, If(Font.Bold.Value, "1", "0"))
            If Font.Color.HasValue Then w.WriteAttributeString("Color", ss, Boja(Font.Color.Value))
            ' Underline is checked first and written as ss:Underline="Single" instead of a
            ' vertical alignment.
            If Font.VerticalAlign.HasValue AndAlso Font.VerticalAlign.Value = eFontVerticalAlign.Underline Then
                w.WriteAttributeString("Underline", ss, "Single")
            ElseIf Font.VerticalAlign.HasValue AndAlso Font.VerticalAlign.Value <> eFontVerticalAlign.None Then
                w.WriteAttributeString("VerticalAlign", ss, Font.VerticalAlign.Value.ToString)
            End If
            w.WriteEndElement()
            ' An empty numberFormat writes no NumberFormat element, so styles that set
            ' String.Empty fall back to Excel's General format.
            If Not String.IsNullOrEmpty(numberFormat) Then
                w.WriteStartElement("NumberFormat", ss)
                w.WriteAttributeString("Format", ss, numberFormat)
                w.WriteEndElement()
            End If
            w.WriteEndElement()
        End Sub
    End Class

End Namespace
