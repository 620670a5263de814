' Exports a supplier purchase-versus-sales report to a file, as PDF or RTF. Page size and
' orientation come from the printer settings and fonts from the bPredlozakFaktura template. The
' styles and header are built first, and the header height becomes the top margin. Then come an
' optional chart image, a titled period line and a four-column table, with one row per sorted
' DataRow of _TablaProdaja. Summary rows follow, computed with DataTable.Compute. Any existing
' target file is deleted before rendering, and the finished file is handed to OtvoriDatoteku.
Imports System.Drawing.Imaging
Imports Baza.Tipovi
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports System.IO

Partial Public Class Graf

    ''' <summary>
    ''' The function never assigns its Byte result. An existing file that cannot be deleted shows a
    ''' message and ends the export before anything is rendered.
    ''' </summary>
    Public Function ExportOdnosDobavljaciPDF(
                                _filename As String,
                                file_format As Integer,
                                _postavkePrintera As System.Drawing.Printing.PrinterSettings,
                                imgGraf As Image
                                ) As Byte
        ' Shared cell index. It starts at 0 for the header row and is reset to 0 before each later
        ' row.
        Dim i As Integer
        Dim _document As Document = New Document()
        _document.Info.Author = "inFarkturiranje"
        _document.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.product.example"

        ' Orientation is copied from the printer here. The physical page size is still taken in
        ' portrait terms below, so landscape width must be derived from the height.
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            _document.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            _document.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Each PaperKind family maps onto the nearest MigraDoc PageFormat. Kinds with an empty
        ' Case, and kinds not listed at all, leave PageFormat unchanged, so the size comes from
        ' whatever format the new Document already has.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Printing.PaperKind.A4, Printing.PaperKind.A4Small, Printing.PaperKind.A4Extra, Printing.PaperKind.A4Transverse,
                Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated
                _document.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Printing.PaperKind.A2
                _document.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra, Printing.PaperKind.A3Transverse, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated
                _document.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Printing.PaperKind.A5, Printing.PaperKind.A5Transverse, Printing.PaperKind.A5Extra, Printing.PaperKind.A5Rotated
                _document.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated
                _document.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Transverse,
                 Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated
                _document.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Printing.PaperKind.Ledger  '17x11in 
                _document.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra    '8.5x14in
                _document.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Printing.PaperKind.Letter, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterExtra,
                Printing.PaperKind.LetterTransverse, Printing.PaperKind.LetterExtraTransverse, Printing.PaperKind.LetterPlus,
                Printing.PaperKind.LetterRotated    '8.5x11in
                _document.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Printing.PaperKind.Standard11x17   '11x17in
                _document.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case Printing.PaperKind.Tabloid 'Tabloid(11x17in)
            Case Printing.PaperKind.Statement   '5.5x8.5in
            Case Printing.PaperKind.Executive   '7.5x10.5in
            Case Printing.PaperKind.B4  'B4
            Case Printing.PaperKind.Folio   '8.5x13in
            Case Printing.PaperKind.Quarto  '215x275mm
            Case Printing.PaperKind.Standard10x14   '10x14in
            Case Printing.PaperKind.TabloidExtra    '11.69x18in
            Case Printing.PaperKind.APlus
            Case Printing.PaperKind.BPlus
            Case Printing.PaperKind.JapaneseDoublePostcard  '200x148mm
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber2 '240x332mm
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber3 '240x322mm
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber3 '120x235mm
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber4 '90x205mm
            Case Printing.PaperKind.B4JisRotated
            Case Printing.PaperKind.JapanesePostcardRotated '100x148mm
            Case Printing.PaperKind.JapaneseDoublePostcardRotated   '200x148mm
        End Select

        Dim _width As Unit
        Dim _height As Unit
        ' GetPageSize returns the portrait dimensions of the chosen format, for example 210 x 297
        ' mm for A4. These are written back as explicit page height and width.
        PageSetup.GetPageSize(_document.DefaultPageSetup.PageFormat, _width, _height)
        _document.DefaultPageSetup.PageHeight = _height
        _document.DefaultPageSetup.PageWidth = _width

        ' Each font copies name, size and style flags from one template font and its colour from a
        ' separate template colour. A, R, G and B are passed in that order to the MigraDoc Color
        ' constructor.
        Dim _normalFontHead As Font = New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        _normalFontHead.Bold = bPredlozakFaktura.FakturaFontV.Bold
        _normalFontHead.Underline = bPredlozakFaktura.FakturaFontV.Underline
        _normalFontHead.Italic = bPredlozakFaktura.FakturaFontV.Italic
        _normalFontHead.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R,
                                             bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim _normalFont As Font = New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        _normalFont.Bold = bPredlozakFaktura.FakturaFontM.Bold
        _normalFont.Underline = bPredlozakFaktura.FakturaFontM.Underline
        _normalFont.Italic = bPredlozakFaktura.FakturaFontM.Italic
        _normalFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R,
                                             bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim _smallFont As Font = New Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        _smallFont.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        _smallFont.Underline = bPredlozakFaktura.FakturaFontDodatno.Underline
        _smallFont.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        _smallFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R,
                                            bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        Dim _boldFont As Font = New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With
                    {
                      .Bold = True,
                      .Underline = bPredlozakFaktura.FakturaFontM.Underline,
                      .Italic = bPredlozakFaktura.FakturaFontM.Italic
                    }

        ' The summary-row font is cloned before _boldFont receives its content colour, so it does
        ' not carry that colour. Its bold flag is cleared only when the template turns off bold
        ' totals.
        Dim _boldFontUkupno As Font = _boldFont.Clone
        If bPredlozakFaktura.FakturaUkupnoBold = False Then _boldFontUkupno.Bold = False

        _boldFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R,
                    bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)
        Dim _naslovFont As Font = New Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        _naslovFont.Bold = True
        _naslovFont.Underline = bPredlozakFaktura.FakturaFontNaslov.Underline
        _naslovFont.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        _naslovFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R,
                             bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)
        Dim _footerFont As Font = New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        _footerFont.Bold = bPredlozakFaktura.FakturaFontF.Bold
        _footerFont.Underline = bPredlozakFaktura.FakturaFontF.Underline
        _footerFont.Italic = bPredlozakFaktura.FakturaFontF.Italic
        _footerFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R,
                                        bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Styles such as "Heading1" and "Table", used further down, are expected to exist after
        ' this call, so it must come before any paragraph or table is added.
        DefinirajStilove(_document, _normalFontHead, _normalFont, _footerFont, _postavkePrintera)

        ' Usable content width in millimetres. In landscape the page's long side runs across, so
        ' the portrait height is used. For example, A4 landscape gives 297 minus the left and
        ' right margins.
        Dim _pgWidth As Double
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            _pgWidth = _height.Millimeter _
                                - (_document.DefaultPageSetup.RightMargin.Millimeter +
                                    _document.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            _pgWidth = _width.Millimeter _
                                - (_document.DefaultPageSetup.RightMargin.Millimeter +
                                    _document.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        _document.Info.Title = "Odnos nabava-prodaja po partnerima"
        _document.Info.Subject = "Odnos nabava-prodaja po partnerima"
        _document.Info.Author = "inFarkturiranje"

        ' One measurement object is reused. Its font is switched to the header font before the
        ' header is laid out, and afterwards to the title font.
        Dim measure = New TextMeasurement(_normalFont)
        ' All four table columns get an equal quarter of the content width. A content width of 180
        ' mm gives four 45 mm columns.
        Dim _nextcol As Double = _pgWidth / 4
        Dim _section As Section = _document.AddSection

        measure.Font = _normalFontHead.Clone

        ' FakturaHeader lays out the page header and returns its height. That value is applied in
        ' millimetres as the top margin, so body content starts below the header.
        Dim _height1 As Double = FakturaHeader(_section, measure, _pgWidth)

        _section.PageSetup.TopMargin = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_height1)
        measure.Font = _naslovFont.Clone()

        ' The chart is written to a fixed tmp.png under the internet cache folder, overwriting any
        ' earlier export's image, and the folder is created on first use. The image is added by
        ' file path, so the file has to remain in place until the document is rendered below.
        If imgGraf IsNot Nothing Then
            If Directory.Exists(DajInternetCache() & "/inFarkturiranje") = False _
                Then Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")

            imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", Imaging.ImageFormat.Png)
            Dim _imgGraf As Shapes.Image =
                    _section.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")
            _imgGraf.LockAspectRatio = True
            ' With the aspect ratio locked, setting only the width to the full content width
            ' scales the height proportionally.
            _imgGraf.Width = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_pgWidth)
        End If

        ' Title and reporting period, with both dates formatted as day.month.year. The Heading1
        ' style is applied, but the explicit font and centring set here take precedence over it.
        Dim _tableHead1 As Paragraph = _section.AddParagraph("Odnos nabava-prodaja po partnerima" & vbNewLine &
                    "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
        _tableHead1.Format.Font = _naslovFont.Clone
        _tableHead1.Format.Alignment = ParagraphAlignment.Center
        _tableHead1.Style = "Heading1"
        _tableHead1.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1)
        _tableHead1.Format.SpaceAfter = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1)

        ' The first column is partner text. The other three hold numbers and are right-aligned.
        Dim _table As Table = _section.AddTable()
        _table.Style = "Table"

        Dim columns As Columns = _table.Columns

        _table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_nextcol))
        Dim _c1 As Column = _table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_nextcol))
        _c1.Format.Alignment = ParagraphAlignment.Right
        Dim _c2 As Column = _table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_nextcol))
        _c2.Format.Alignment = ParagraphAlignment.Right
        Dim _c3 As Column = _table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_nextcol))
        _c3.Format.Alignment = ParagraphAlignment.Right

        Dim row1 As Row = _table.AddRow()
        row1.Format.Font = _normalFont.Clone

        row1.Cells(i).AddParagraph("Partner")
        i += 1
        row1.Cells(i).AddParagraph("Nabava")
        i += 1
        row1.Cells(i).AddParagraph("Prodaja")
        i += 1
        row1.Cells(i).AddParagraph("Razlika")

        ' At this point the table holds only the header row, so these edges draw a single line
        ' above and below the header alone.
        _table.SetEdge(0, 0, _table.Columns.Count, _table.Rows.Count, Edge.Top, BorderStyle.Single, 1)
        _table.SetEdge(0, 0, _table.Columns.Count, _table.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

        Dim _razlikaAVG As Decimal
        Dim _razlikaMAX As Decimal
        Dim _razlikaMIN As Decimal
        Dim _razlikaSUM As Decimal
        Dim _prodajaAVG As Decimal
        Dim _prodajaMAX As Decimal
        Dim _prodajaMIN As Decimal
        Dim _prodajaSUM As Decimal
        Dim _nabavaAVG As Decimal
        Dim _nabavaMAX As Decimal
        Dim _nabavaMIN As Decimal
        Dim _nabavaSUM As Decimal

        ' Each aggregate is wrapped on its own. On an empty table, or when every value is null,
        ' Compute returns DBNull, the conversion to Decimal throws, and the catch leaves that
        ' statistic at 0 without affecting the others.
        Try
            _razlikaAVG = _TablaProdaja.Compute("AVG(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            _razlikaAVG = 0
        End Try
        Try
            _razlikaMAX = _TablaProdaja.Compute("MAX(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            _razlikaMAX = 0
        End Try
        Try
            _razlikaMIN = _TablaProdaja.Compute("MIN(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            _razlikaMIN = 0
        End Try
        Try
            _razlikaSUM = _TablaProdaja.Compute("SUM(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            _razlikaSUM = 0
        End Try
        Try
            _prodajaAVG = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            _prodajaAVG = 0
        End Try
        Try
            ' MAX and MIN of sales skip zero values, so partners with no sales do not pull the
            ' minimum down to 0. SUM and AVG of sales include those zeros.
            _prodajaMAX = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            _prodajaMAX = 0
        End Try
        Try
            _prodajaMIN = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            _prodajaMIN = 0
        End Try
        Try
            _prodajaSUM = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            _prodajaSUM = 0
        End Try
        Try
            ' Purchase amounts are evidently stored as negative numbers, so every purchase
            ' aggregate is negated. For the same reason MAX uses MIN and MIN uses MAX. With values
            ' -100 and -300, MIN is -300, so the reported MAX is 300 and the reported MIN is 100.
            ' Zero purchases are excluded, which changes the AVG denominator.
            _nabavaAVG = _TablaProdaja.Compute("0 - AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _nabavaAVG = 0
        End Try
        Try
            _nabavaMAX = _TablaProdaja.Compute("0 - MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _nabavaMAX = 0
        End Try
        Try
            _nabavaMIN = _TablaProdaja.Compute("0 - MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _nabavaMIN = 0
        End Try
        Try
            _nabavaSUM = _TablaProdaja.Compute("0- SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _nabavaSUM = 0
        End Try

        ' An empty sort string keeps the rows in table order. This happens when sorting is off or
        ' IndexSortiranja is not 0, 1 or 2.
        Dim strSortiranje As String = String.Empty
        If Me.Sortiranje = True Then
            Select Case Me.IndexSortiranja
                Case 0
                    If SortAsc = True Then
                        strSortiranje = "naziv"
                    Else
                        strSortiranje = "naziv DESC"
                    End If
                Case 1
                    If SortAsc = True Then
                        strSortiranje = "prodaja"
                    Else
                        strSortiranje = "prodaja DESC"
                    End If
                ' Purchase sorting reverses the direction flag because the stored values are
                ' negative. Ascending magnitude, for example 100 before 300, needs "nabava DESC",
                ' which puts -100 before -300.
                Case 2
                    If SortAsc = True Then
                        strSortiranje = "nabava DESC"
                    Else
                        strSortiranje = "nabava"
                    End If
            End Select
        End If

        Dim row As Row

        ' Select with an empty filter returns all rows, ordered by strSortiranje.
        Dim SortedRows() As DataRow = _TablaProdaja.Select(String.Empty, strSortiranje)

        ' One table row per data row, with purchase, sales and difference formatted to two
        ' decimals. The per-row purchase value is printed as stored, without the negation applied
        ' to the summary rows.
        For i1 As Integer = 0 To SortedRows.Length - 1
            i = 0
            Dim _row As DataRow = SortedRows(i1)

            row = _table.AddRow()
            row.Format.Font = _normalFont.Clone
            row.Cells(i).AddParagraph(SortedRows(i1).Item("naziv").ToString)
            i += 1
            row.Cells(i).AddParagraph(FormatNumber(SortedRows(i1).Item("nabava"), 2))
            i += 1
            row.Cells(i).AddParagraph(FormatNumber(SortedRows(i1).Item("prodaja"), 2))
            i += 1
            row.Cells(i).AddParagraph(FormatNumber(SortedRows(i1).Item("razlika"), 2))

            ' A bottom border on every data row separates partners visually.
            row.Borders.Bottom.Visible = True

        Next

        ' The four summary rows, UKUPNO, MAX, MIN and AVG, share the totals font. Each row shows
        ' the purchase, sales and difference statistics computed above, in the same column order
        ' as the data rows.
        i = 0
        row = _table.AddRow()
        row.Format.Font = _boldFontUkupno.Clone
        row.Cells(i).AddParagraph("UKUPNO")
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_nabavaSUM, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_prodajaSUM, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_razlikaSUM, 2))

        i = 0
        row = _table.AddRow()
        row.Format.Font = _boldFontUkupno.Clone
        row.Cells(i).AddParagraph("MAX")
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_nabavaMAX, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_prodajaMAX, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_razlikaMAX, 2))

        i = 0
        row = _table.AddRow()
        row.Format.Font = _boldFontUkupno.Clone
        row.Cells(i).AddParagraph("MIN")
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_nabavaMIN, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_prodajaMIN, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_razlikaMIN, 2))

        i = 0
        row = _table.AddRow()
        row.Format.Font = _boldFontUkupno.Clone
        row.Cells(i).AddParagraph("AVG")
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_nabavaAVG, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_prodajaAVG, 2))
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(_razlikaAVG, 2))

        i = 0

        ' The target must be removable before rendering. If deletion fails, for example because
        ' the file is open elsewhere, the user sees the message and the export stops here.
        If File.Exists(_filename) = True Then
            Try
                File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
        End If

        ' file_format 0 renders through the PDF renderer, which is created with the Unicode flag
        ' set. Any other value produces RTF at the same path.
        If file_format = 0 Then
            Dim _pdfRenderer As PdfDocumentRenderer = New PdfDocumentRenderer(True) With {.Document = _document}
            _pdfRenderer.RenderDocument()
            _pdfRenderer.Save(_filename)
        Else
            Dim _RTFdoc As RtfDocumentRenderer = New RtfDocumentRenderer()
            _RTFdoc.Render(_document, _filename, Nothing)
        End If

        ' Reached only after a successful render. The written file's path is passed on here.
        OtvoriDatoteku(_filename)
    End Function

End Class
