' Builds a day-by-day report comparing purchases (nabava) with sales (prodaja) and writes it as a
' PDF or RTF file. The one export method copies orientation and paper size from the given printer
' settings into a MigraDoc document. It builds fonts from the template object bPredlozakFaktura
' and lets DefinirajStilove and FakturaHeader set up styles and the page header. It then adds an
' optional chart image, a centred title with the _DatumOd–_DatumDo range, and a four-column table
' filled from _TablaProdaja, with total, MAX, MIN and AVG rows after the daily rows. Any existing
' target file is deleted first, the chosen renderer writes the document, and the path is passed to
' OtvoriDatoteku.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables

Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports Serilog

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

#Region "varijable"

#End Region

#Region "Odnos greške"
    ''' <summary>
    ''' file_format 0 selects PDF and any other value selects RTF. imgGraf may be Nothing, in which
    ''' case the report has no chart. _TablaProdaja must already hold the columns datum, nabava,
    ''' prodaja and razlika for the chosen period.
    ''' </summary>
    Public Function ExportOdnosDaniPDF(_filename As String, file_format As Integer, _postavkePrintera As PrinterSettings, imgGraf As System.Drawing.Image) As Byte

        Dim doc As Document = New Document()
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = String.Concat("inFarkturiranje 1.0", vbNewLine, "http://www.softver.example")

        ' Only the orientation flag is copied here; the page dimensions are set further down from
        ' the chosen page format.
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            doc.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        Dim _vrstaPapira As PaperKind
        _vrstaPapira = _postavkePrintera.DefaultPageSettings.PaperSize.Kind
        ' Each group of printer paper kinds is folded onto the nearest MigraDoc PageFormat; for
        ' example, A4Rotated and A4Small both become A4.
        Select Case _vrstaPapira
            Case PaperKind.A4,
                 PaperKind.A4Extra,
                 PaperKind.A4Plus,
                 PaperKind.A4Rotated,
                 PaperKind.A4Small,
                 PaperKind.A4Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2
                doc.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3,
                 PaperKind.A3Extra,
                 PaperKind.A3ExtraTransverse,
                 PaperKind.A3Rotated,
                 PaperKind.A3Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5,
                 PaperKind.A5Extra,
                 PaperKind.A5Rotated,
                 PaperKind.A5Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6,
                 PaperKind.A6Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A6
            Case PaperKind.B5,
                 PaperKind.B5Envelope,
                 PaperKind.B5Extra,
                 PaperKind.B5JisRotated,
                 PaperKind.B5Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.B5
            Case PaperKind.Ledger
                doc.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case PaperKind.Legal,
                 PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter,
                 PaperKind.LetterExtra,
                 PaperKind.LetterExtraTransverse,
                 PaperKind.LetterPlus,
                 PaperKind.LetterRotated,
                 PaperKind.LetterSmall,
                 PaperKind.LetterTransverse
                doc.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Standard11x17
                doc.DefaultPageSetup.PageFormat = PageFormat.P11x17
            ' The empty cases from here on, like any kind not listed, leave PageFormat at whatever
            ' value the document already had, so those papers are not matched in size.
            Case PaperKind.Tabloid
            Case PaperKind.Statement
            Case PaperKind.Executive
            Case PaperKind.B4
            Case PaperKind.Folio
            Case PaperKind.Quarto
            Case PaperKind.Standard10x14
            Case PaperKind.TabloidExtra
            Case PaperKind.APlus
            Case PaperKind.BPlus
            Case PaperKind.JapaneseDoublePostcard
            Case PaperKind.JapaneseEnvelopeKakuNumber2
            Case PaperKind.JapaneseEnvelopeKakuNumber3
            Case PaperKind.JapaneseEnvelopeChouNumber3
            Case PaperKind.JapaneseEnvelopeChouNumber4
            Case PaperKind.B4JisRotated
            Case PaperKind.JapanesePostcardRotated
            Case PaperKind.JapaneseDoublePostcardRotated
        End Select

        Dim width As Unit, height As Unit
        ' GetPageSize returns the format's dimensions in portrait order, with width smaller than
        ' height. Writing both back makes the page setup match the format chosen above.
        PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, width, height)

        doc.DefaultPageSetup.PageHeight = height
        doc.DefaultPageSetup.PageWidth = width

        Dim fontContent As Global.MigraDoc.DocumentObjectModel.Font
        ' Each report font is rebuilt from a template font and colour, taking name, size, bold,
        ' underline and italic. The colour constructor is given alpha first, then red, green and
        ' blue.
        fontContent = New Global.MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        fontContent.Bold = bPredlozakFaktura.FakturaFontV.Bold
        fontContent.Underline = CType(CInt(bPredlozakFaktura.FakturaFontV.Underline), Underline)
        fontContent.Italic = bPredlozakFaktura.FakturaFontV.Italic
        fontContent.Color = New Global.MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim fontGrid As Global.MigraDoc.DocumentObjectModel.Font
        fontGrid = New Global.MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        fontGrid.Bold = bPredlozakFaktura.FakturaFontM.Bold
        fontGrid.Underline = CType(CInt(bPredlozakFaktura.FakturaFontM.Underline), Underline)
        fontGrid.Italic = bPredlozakFaktura.FakturaFontM.Italic
        fontGrid.Color = New Global.MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim FontContentKreditor As Global.MigraDoc.DocumentObjectModel.Font
        FontContentKreditor = New Global.MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        FontContentKreditor.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        FontContentKreditor.Underline = CType(CInt(bPredlozakFaktura.FakturaFontDodatno.Underline), Underline)
        FontContentKreditor.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        FontContentKreditor.Color = New Global.MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        Dim FontGridBold As Global.MigraDoc.DocumentObjectModel.Font
        FontGridBold = New Global.MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        FontGridBold.Bold = True
        FontGridBold.Underline = CType(CInt(bPredlozakFaktura.FakturaFontM.Underline), Underline)
        FontGridBold.Italic = bPredlozakFaktura.FakturaFontM.Italic

        Dim FontGridUkupnoBold As Global.MigraDoc.DocumentObjectModel.Font
        ' The clone is taken before FontGridBold gets its colour below, so the total and statistic
        ' rows keep no explicit colour of their own. Only their bold flag follows
        ' FakturaUkupnoBold.
        FontGridUkupnoBold = FontGridBold.Clone

        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            FontGridUkupnoBold.Bold = False
        End If
        FontGridBold.Color = New Global.MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim fontNaslov As Global.MigraDoc.DocumentObjectModel.Font
        fontNaslov = New Global.MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        fontNaslov.Bold = True
        fontNaslov.Underline = CType(CInt(bPredlozakFaktura.FakturaFontNaslov.Underline), Underline)
        fontNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        fontNaslov.Color = New Global.MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim fontFooter As Global.MigraDoc.DocumentObjectModel.Font
        fontFooter = New Global.MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        fontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        fontFooter.Underline = CType(CInt(bPredlozakFaktura.FakturaFontF.Underline), Underline)
        fontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        fontFooter.Color = New Global.MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Styles are defined before any content is added, because the heading and table below
        ' refer to named styles.
        DefinirajStilove(doc, fontContent, fontGrid, fontFooter, _postavkePrintera)

        Dim pageWidth As Double

        ' In landscape the usable width comes from the height value, because width and height hold
        ' portrait-order dimensions. For A4 (210 × 297 mm) with 25 mm margins on each side,
        ' landscape gives 297 − 50 = 247 mm.
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            pageWidth = height.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            pageWidth = width.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        doc.Info.Title = "Odnos nabava-prodaja po danima"
        doc.Info.Subject = "Odnos nabava-prodaja po danima"
        doc.Info.Author = "inFarkturiranje"

        Dim measure As TextMeasurement = New TextMeasurement(fontGrid)

        ' The four table columns share the usable width equally; 247 mm gives four columns of
        ' 61.75 mm.
        Dim mjernaJedinica As Double = pageWidth / 4

        Dim sectionMaster As Section = doc.AddSection
        measure.Font = fontContent.Clone
        ' FakturaHeader builds the header with the content font already set on measure. The value
        ' it returns is used as the section's top margin in millimetres, so the body starts below
        ' the header.
        Dim topMargin As Double = FakturaHeader(sectionMaster, measure, pageWidth)

        sectionMaster.PageSetup.TopMargin = Unit.FromMillimeter(topMargin)

        'images

        measure.Font = fontNaslov.Clone

        ' The chart is written to a PNG in a fixed folder under the internet cache, and each
        ' export overwrites the same file. AddImage stores only the path, so the file has to stay
        ' on disk until rendering further down reads it.
        If imgGraf IsNot Nothing Then
            If Not Directory.Exists(DajInternetCache() & "/inFarkturiranje") Then
                Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
            End If

            imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", System.Drawing.Imaging.ImageFormat.Png)

            Dim imgFile As Shapes.Image

            imgFile = sectionMaster.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")

            ' With the aspect ratio locked, only the width is set, and the height scales with it.
            ' A 1200 × 600 px chart at 247 mm wide ends up about 123.5 mm tall.
            imgFile.LockAspectRatio = True
            imgFile.Width = Unit.FromMillimeter(pageWidth)
        End If

        ' The title carries the report period, with both dates formatted as day.month.year.
        Dim pCetvrtina As Paragraph = sectionMaster.AddParagraph("Odnos nabava-prodaja po danima" & vbNewLine & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))

        pCetvrtina.Format.Font = fontNaslov.Clone
        pCetvrtina.Format.Alignment = ParagraphAlignment.Center
        pCetvrtina.Style = StyleNames.Heading1
        pCetvrtina.Format.SpaceBefore = Unit.FromCentimeter(1)
        pCetvrtina.Format.SpaceAfter = Unit.FromCentimeter(1)

        Dim tableGrid As Tables.Table
        tableGrid = sectionMaster.AddTable()
        tableGrid.Style = "Table"

        Dim columns As Tables.Columns = tableGrid.Columns

        tableGrid.AddColumn(Unit.FromMillimeter(mjernaJedinica))
        ' Every column except the date column is right-aligned so the decimal amounts line up.
        tableGrid.AddColumn(Unit.FromMillimeter(mjernaJedinica)).Format.Alignment = ParagraphAlignment.Right
        tableGrid.AddColumn(Unit.FromMillimeter(mjernaJedinica)).Format.Alignment = ParagraphAlignment.Right
        tableGrid.AddColumn(Unit.FromMillimeter(mjernaJedinica)).Format.Alignment = ParagraphAlignment.Right
        '--------------------------------------------------------------------------------------------------------------------------------------------------------------

        Dim _rowGrid As Row
        _rowGrid = tableGrid.AddRow
        _rowGrid.Format.Font = fontGrid.Clone

        Dim index As Integer = 0

        _rowGrid.Cells(index).AddParagraph("Datum")

        index += 1
        _rowGrid.Cells(index).AddParagraph("Nabava")

        index += 1
        _rowGrid.Cells(index).AddParagraph("Prodaja")

        index += 1
        _rowGrid.Cells(index).AddParagraph("Razlika")


        ' At this point Rows.Count is 1, so the top and bottom single lines frame only the header
        ' row.
        tableGrid.SetEdge(0, 0, tableGrid.Columns.Count, tableGrid.Rows.Count, Edge.Top, BorderStyle.Single, 1)

        tableGrid.SetEdge(0, 0, tableGrid.Columns.Count, tableGrid.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

        Dim avgRazlika As Decimal

        ' Compute returns DBNull when no rows pass the filter, and converting that to Decimal
        ' throws. Each statistic therefore falls back to 0 when the table is empty or the filter
        ' matches nothing.
        Try
            avgRazlika = _TablaProdaja.Compute("AVG(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            avgRazlika = 0D
        End Try

        Dim maxRazlika As Decimal
        Try
            maxRazlika = _TablaProdaja.Compute("MAX(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            maxRazlika = 0D
        End Try

        Dim minRazlika As Decimal
        Try
            minRazlika = _TablaProdaja.Compute("MIN(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            minRazlika = 0D
        End Try

        Dim sumRazlika As Decimal
        Try
            sumRazlika = _TablaProdaja.Compute("SUM(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            sumRazlika = 0D
        End Try

        Dim avgProdaja As Decimal
        Try
            ' The sales average includes zero days, while MAX and MIN below skip them. For sales
            ' of 100, 0 and 200, AVG is 100, MAX 200 and MIN 100.
            avgProdaja = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            avgProdaja = 0D
        End Try

        Dim maxProdaja As Decimal
        Try
            maxProdaja = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            maxProdaja = 0D
        End Try

        Dim minProdaja As Decimal
        Try
            minProdaja = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            minProdaja = 0D
        End Try

        Dim sumProdaja As Decimal
        Try
            sumProdaja = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            sumProdaja = 0D
        End Try

        Dim avgNabava As Decimal
        Try
            ' Purchase figures are reported with their sign flipped, and zero rows are left out.
            ' For nabava values of −20 and −500, AVG is 260, MAX (0 − MIN) is 500, MIN (0 − MAX)
            ' is 20 and the total is 520.
            avgNabava = _TablaProdaja.Compute("0 - AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            avgNabava = 0D
        End Try

        Dim maxNabava As Decimal
        Try
            maxNabava = _TablaProdaja.Compute("0 - MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            maxNabava = 0D
        End Try

        Dim minNabava As Decimal

        Try
            minNabava = _TablaProdaja.Compute("0 - MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            minNabava = 0D
        End Try


        Dim sumNabava As Decimal
        Try
            sumNabava = _TablaProdaja.Compute("0- SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            sumNabava = 0D
        End Try

        ' An empty sort string keeps the rows in the table's own order. Sorting applies only when
        ' Sortiranje is set and IndexSortiranja is 0, 1 or 2.
        Dim order As String = String.Empty

        If Sortiranje Then
            Select Case IndexSortiranja
                Case 0
                    If SortAsc Then
                        order = "datum"
                    Else
                        order = "datum DESC"
                    End If
                Case 1
                    If SortAsc Then
                        order = "prodaja"
                    Else
                        order = "prodaja DESC"
                    End If
                ' For purchases the SortAsc flag maps to a descending raw sort. On sign-flipped
                ' values like −20 and −500, that lists the smaller reported amount first.
                Case 2
                    If SortAsc Then
                        order = "nabava DESC"
                    Else
                        order = "nabava"
                    End If

            End Select
        End If

        ' An empty filter selects every row; order then decides the sequence of the daily rows.
        Dim selectedRecords() As DataRow = _TablaProdaja.Select("", order)

        ' Each daily row repeats the header's column order (date, nabava, prodaja, razlika) and
        ' gets a bottom border. The daily rows print the raw column values, while the summary rows
        ' print the sign-flipped purchase statistics.
        For i As Integer = 0 To selectedRecords.Length - 1
            index = 0

            With selectedRecords(i)

                _rowGrid = tableGrid.AddRow
                _rowGrid.Format.Font = fontGrid.Clone

                _rowGrid.Cells.Item(index).AddParagraph(Format(.Item("datum"), "dd.MM.yyyy"))

                index += 1
                ' FormatNumber rounds to two decimals in the current culture's format, so 1234.567
                ' prints as 1,234.57 under an English culture.
                _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(.Item("nabava"), 2))

                index += 1
                _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(.Item("prodaja"), 2))

                index += 1
                _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(.Item("razlika"), 2))

                _rowGrid.Borders.Bottom.Visible = True

            End With

        Next

        ' Four summary rows follow the daily rows in the order total (UKUPNO), MAX, MIN, AVG. Each
        ' uses the statistics computed above and the same column layout.
        index = 0

        _rowGrid = tableGrid.AddRow
        _rowGrid.Format.Font = FontGridUkupnoBold.Clone

        _rowGrid.Cells.Item(index).AddParagraph("UKUPNO")

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(sumNabava, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(sumProdaja, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(sumRazlika, 2))

        index = 0

        _rowGrid = tableGrid.AddRow
        _rowGrid.Format.Font = FontGridUkupnoBold.Clone

        _rowGrid.Cells.Item(index).AddParagraph("MAX")

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(maxNabava, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(maxProdaja, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(maxRazlika, 2))

        index = 0

        _rowGrid = tableGrid.AddRow
        _rowGrid.Format.Font = FontGridUkupnoBold.Clone

        _rowGrid.Cells.Item(index).AddParagraph("MIN")

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(minNabava, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(minProdaja, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(minRazlika, 2))

        index = 0

        _rowGrid = tableGrid.AddRow
        _rowGrid.Format.Font = FontGridUkupnoBold.Clone

        _rowGrid.Cells.Item(index).AddParagraph("AVG")

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(avgNabava, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(avgProdaja, 2))

        index += 1
        _rowGrid.Cells.Item(index).AddParagraph(FormatNumber(avgRazlika, 2))

        index = 0

        ' An existing file is deleted before rendering. If deletion fails, the error is shown in a
        ' message box and the method exits without writing anything.
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try

        End If

        ' True asks the PDF renderer for Unicode text output. RenderDocument must run before Save,
        ' which writes the laid-out pages to the path.
        If file_format = 0 Then

            Dim renderer As PdfDocumentRenderer

            renderer = New PdfDocumentRenderer(True) With {.Document = doc}
            renderer.RenderDocument()
            renderer.Save(_filename)
        Else
            ' The RTF renderer writes straight to the path given; passing Nothing leaves the
            ' working directory for relative image paths unset.
            Dim renderer As RtfDocumentRenderer = New RtfDocumentRenderer()
            renderer.Render(doc, _filename, Nothing)
        End If

        ' The file is only handed on after both render branches have finished writing it.
        OtvoriDatoteku(_filename)
    End Function
#End Region


End Class
