' Builds a purchases-by-supplier report from the rows of _TablaProdaja and writes it to disk as a
' PDF or RTF file. ExportNabavaDobavljaciPDF maps the printer's paper size and orientation onto a
' MigraDoc document and derives its fonts from bPredlozakFaktura. It then calls DefinirajStilove
' and FakturaHeader to prepare styles and the page header. After that it adds an optional chart
' image, a title with the _DatumOd to _DatumDo period, and a two-column table of supplier name and
' purchase amount. The row order comes from Sortiranje, IndexSortiranja and SortAsc, and four
' summary rows are computed from the same data table.
Imports System.ComponentModel
Imports System.IO
Imports System.Data.SqlClient
Imports Tipovi.Dokument

Partial Public Class Graf
    Implements INotifyPropertyChanged
    Implements IDisposable

#Region "Razno"

#Region "Export"

    ''' <summary>
    ''' Renders the report to _filename and then passes that path to OtvoriDatoteku. file_format 0
    ''' selects PDF and any other value selects RTF. Paper size and orientation come only from the
    ''' printer's DefaultPageSettings, and the chart image may be Nothing. If an existing file at
    ''' the path cannot be deleted, the function shows the error and returns before anything is
    ''' rendered.
    ''' </summary>
    Public Function ExportNabavaDobavljaciPDF(ByVal _filename As String,
                                      ByVal file_format As Integer,
                                      ByVal _postavkePrintera As Printing.PrinterSettings,
                                      ByVal imgGraf As Image) As Byte

        ' Column cursor shared by every table row. It starts at 0 as an Integer default, and it is
        ' reset to 0 before each data and summary row so that column 0 holds the label and column
        ' 1 the amount.
        Dim idx As Integer

        'PDF Export Plugin 
        Dim oc_PdfExport As MigraDoc.DocumentObjectModel.Document = New MigraDoc.DocumentObjectModel.Document
        oc_PdfExport.Info.Author = "inFarkturiranje"
        oc_PdfExport.Info.Comment = "inFarkturiranje 1.0" &
                                     vbNewLine & "http://www.software.example"

        ' Only the orientation flag is copied here. Page width and height are set below from the
        ' paper format in portrait terms.
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            oc_PdfExport.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            oc_PdfExport.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        ' Each family of System.Drawing paper kinds, such as A4 with its Small, Extra, Transverse,
        ' Plus and Rotated variants, collapses to one MigraDoc PageFormat. The kinds with empty
        ' Case bodies, and any kind not listed, leave PageFormat as the document already had it.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Extra, _
                Drawing.Printing.PaperKind.A4Transverse, Drawing.Printing.PaperKind.A4Plus, Drawing.Printing.PaperKind.A4Rotated
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4
            Case Drawing.Printing.PaperKind.A2
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2
            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3Transverse, _
                Drawing.Printing.PaperKind.A3ExtraTransverse, Drawing.Printing.PaperKind.A3Rotated
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3
            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Transverse, Drawing.Printing.PaperKind.A5Extra, _
                Drawing.Printing.PaperKind.A5Rotated
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5
            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6
            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Transverse, _
                Drawing.Printing.PaperKind.B5Extra, Drawing.Printing.PaperKind.B5JisRotated
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterExtra, _
                Drawing.Printing.PaperKind.LetterTransverse, Drawing.Printing.PaperKind.LetterExtraTransverse, Drawing.Printing.PaperKind.LetterPlus, _
                Drawing.Printing.PaperKind.LetterRotated
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17
                oc_PdfExport.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.P11x17
            Case Drawing.Printing.PaperKind.Tabloid
            Case Drawing.Printing.PaperKind.Statement
            Case Drawing.Printing.PaperKind.Executive
            Case Drawing.Printing.PaperKind.B4
            Case Drawing.Printing.PaperKind.Folio
            Case Drawing.Printing.PaperKind.Quarto
            Case Drawing.Printing.PaperKind.Standard10x14
            Case Drawing.Printing.PaperKind.TabloidExtra
            Case Drawing.Printing.PaperKind.APlus
            Case Drawing.Printing.PaperKind.BPlus
            Case Drawing.Printing.PaperKind.JapaneseDoublePostcard
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber2
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber3
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case Drawing.Printing.PaperKind.B4JisRotated
            Case Drawing.Printing.PaperKind.JapanesePostcardRotated
            Case Drawing.Printing.PaperKind.JapaneseDoublePostcardRotated
        End Select

        'pageWidth,pageHeight
        Dim _pageWidth As MigraDoc.DocumentObjectModel.Unit
        Dim _pageHeight As MigraDoc.DocumentObjectModel.Unit
        ' GetPageSize fills both Unit variables by reference from the chosen format. The same
        ' values are reused below to compute the usable content width, so both must be read after
        ' the paper format is settled.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(oc_PdfExport.DefaultPageSetup.PageFormat, _pageWidth, _pageHeight)
        oc_PdfExport.DefaultPageSetup.PageHeight = _pageHeight
        oc_PdfExport.DefaultPageSetup.PageWidth = _pageWidth

        'Font Style
        Dim BasicFont As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        BasicFont.Bold = bPredlozakFaktura.FakturaFontV.Bold
        BasicFont.Underline = bPredlozakFaktura.FakturaFontV.Underline
        BasicFont.Italic = bPredlozakFaktura.FakturaFontV.Italic
        BasicFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R,
                                                                 bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)


        Dim FontM As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        FontM.Bold = bPredlozakFaktura.FakturaFontM.Bold
        FontM.Underline = bPredlozakFaktura.FakturaFontM.Underline
        FontM.Italic = bPredlozakFaktura.FakturaFontM.Italic
        FontM.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R,
                                                             bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim FontDodatno As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        FontDodatno.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        FontDodatno.Underline = bPredlozakFaktura.FakturaFontDodatno.Underline
        FontDodatno.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        FontDodatno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R,
                                                           bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)


        ' FontU starts out bold no matter what the template says. FontMerged is cloned from it
        ' before the colour assignment below, so FontMerged does not get the content colour.
        ' FakturaUkupnoBold = False turns bold off only on the clone.
        Dim FontU As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {.Bold = True, .Underline = bPredlozakFaktura.FakturaFontM.Underline, .Italic = bPredlozakFaktura.FakturaFontM.Italic}
        ' FontMerged is the font for the UKUPNO, MAX, MIN and AVG summary rows.
        Dim FontMerged As MigraDoc.DocumentObjectModel.Font = FontU.Clone()
        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            FontMerged.Bold = False
        End If
        FontU.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R,
                                                             bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim FontNaslov As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        ' The title font is always bold, whatever the template's bold setting is.
        FontNaslov.Bold = True 'ovim se kontrolira bold svaka linja
        FontNaslov.Underline = bPredlozakFaktura.FakturaFontNaslov.Underline
        FontNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        FontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R,
                                                           bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim FontF As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FontF.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FontF.Underline = bPredlozakFaktura.FakturaFontF.Underline
        FontF.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FontF.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R,
                                                         bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        'stilovi
        DefinirajStilove(oc_PdfExport, BasicFont, FontM, FontF, _postavkePrintera)

        Dim _contentW As Double
        ' Page width and height come from the paper format in portrait terms. In landscape the
        ' usable width therefore runs along the page height, less the left and right margins. For
        ' example, A4 landscape with 20 mm left and right margins gives 297 - 40 = 257 mm, so each
        ' column is 128.5 mm wide.
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            _contentW = _pageHeight.Millimeter - (oc_PdfExport.DefaultPageSetup.RightMargin.Millimeter +
                                                  oc_PdfExport.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            _contentW = _pageWidth.Millimeter - (oc_PdfExport.DefaultPageSetup.RightMargin.Millimeter +
                                                 oc_PdfExport.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        'pdf info
        oc_PdfExport.Info.Title = "Pregled nabave po dobavljačima"
        oc_PdfExport.Info.Subject = "Pregled nabave po dobavljačima"
        oc_PdfExport.Info.Author = "inFarkturiranje"

        Dim tm As MigraDoc.DocumentObjectModel.TextMeasurement = New MigraDoc.DocumentObjectModel.TextMeasurement(FontM)

        ' The table has two equal columns that together fill the content width. With portrait A4
        ' and 20 mm side margins, for example, 210 - 40 = 170 mm gives two 85 mm columns.
        Dim STupacS As Double = _contentW / 2

        Dim section As MigraDoc.DocumentObjectModel.Section = oc_PdfExport.AddSection()

        ' The measurement object is switched to the header font before FakturaHeader uses it.
        ' FakturaHeader's return value is taken as a top margin in millimetres for this section
        ' only.
        tm.Font = BasicFont.Clone
        Dim _topMargin As Double = FakturaHeader(section, tm, _contentW)
        section.PageSetup.TopMargin = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_topMargin)

        tm.Font = FontNaslov.Clone()

        'graf - slika
        If imgGraf IsNot Nothing Then
            If Directory.Exists(DajInternetCache() & "/inFarkturiranje") = False Then
                Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
            End If
            imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png",
                         Drawing.Imaging.ImageFormat.Png)

            ' MigraDoc stores only the path here. The PNG has to stay in place until the renderer
            ' below reads it.
            Dim imgFaktura As MigraDoc.DocumentObjectModel.Shapes.Image = section.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")
            imgFaktura.LockAspectRatio = True
            ' Because the aspect ratio is locked, fixing the width scales the height to match. For
            ' example, an 800 x 400 pixel chart placed 170 mm wide comes out about 85 mm tall.
            imgFaktura.Width = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_contentW)
        End If

        ' The period is printed from _DatumOd and _DatumDo in dd.MM.yyyy form on a second line of
        ' the centred title.
        Dim paragraph As MigraDoc.DocumentObjectModel.Paragraph = section.AddParagraph("Pregled nabave po dobavljačima" & vbNewLine &
                                                                                       "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
        paragraph.Format.Font = FontNaslov.Clone()
        paragraph.Format.Alignment = MigraDoc.DocumentObjectModel.ParagraphAlignment.Center
        paragraph.Style = "Heading1"
        paragraph.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1)
        paragraph.Format.SpaceAfter = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1)


        'Items table
        Dim table As MigraDoc.DocumentObjectModel.Tables.Table = section.AddTable
        table.Style = "Table"

        Dim columns = table.Columns

        table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(STupacS))
        ' AddColumn returns the new column, so the right alignment applies only to the amount
        ' column.
        table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(STupacS)).Format.Alignment = MigraDoc.DocumentObjectModel.ParagraphAlignment.Right

        'Header
        Dim _r1 As MigraDoc.DocumentObjectModel.Tables.Row = table.AddRow
        _r1.Format.Font = FontM.Clone()
        _r1.Cells(idx).AddParagraph("Dobavljač")
        idx += 1
        _r1.Cells(idx).AddParagraph("Nabava")
        idx += 1

        ' Only the header row exists at this point, so these two edges draw a single rule above
        ' and below the header and not around the whole table.
        table.SetEdge(0, 0, columns.Count, table.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
        table.SetEdge(0, 0, columns.Count, table.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)

        'Sumarni SQL
        Dim _avgNabava As Decimal

        Dim _maxNabava As Decimal
        Dim _minNabava As Decimal
        Dim _sumNabava As Decimal

        Dim _sqlSortiranje As String


        ' Every statistic ignores null and zero amounts. For amounts 100, 0 and 300, this gives
        ' SUM 400, MIN 100, MAX 300 and AVG 200, while the zero row still appears in the table. If
        ' no row matches, Compute returns DBNull, the conversion to Decimal throws, and Nothing
        ' leaves the value at 0, which prints as 0.00.
        Try
            _avgNabava = _TablaProdaja.Compute("AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _avgNabava = Nothing
        End Try
        Try
            _maxNabava = _TablaProdaja.Compute("MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _maxNabava = Nothing
        End Try
        Try
            _minNabava = _TablaProdaja.Compute("MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _minNabava = Nothing
        End Try
        Try
            _sumNabava = _TablaProdaja.Compute("SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            _sumNabava = Nothing
        End Try

        ' An empty sort string makes DataTable.Select keep the table's own row order. That happens
        ' when Sortiranje is False or IndexSortiranja is neither 0 nor 1.
        _sqlSortiranje = String.Empty
        If Sortiranje = True Then
            ' With index 1, SortAsc lists the smallest purchases first. Any other index leaves the
            ' rows unsorted.
            Select Case IndexSortiranja
                Case 0
                    ' Index 0 orders by supplier name, ascending or descending according to
                    ' SortAsc.
                    If SortAsc Then
                        _sqlSortiranje = "naziv"
                    Else
                        _sqlSortiranje = "naziv DESC"
                    End If
                Case 1
                    If SortAsc Then
                        _sqlSortiranje = "nabava"
                    Else
                        _sqlSortiranje = "nabava DESC"
                    End If
            End Select
        End If

        Dim _dr As DataRow()

        ' An empty filter selects every row, including rows with a zero amount. Only the sort
        ' expression affects the result.
        _dr = _TablaProdaja.Select(String.Empty, _sqlSortiranje)

        ' Each DataRow adds one table row: supplier name in column 0 and the amount formatted to
        ' two decimals in column 1. Each row gets its own bottom border.
        For r = 0 To _dr.Length - 1
            idx = 0
            Dim _row As DataRow = _dr(r)

            Dim row As MigraDoc.DocumentObjectModel.Tables.Row = table.AddRow
            row.Format.Font = FontM.Clone()

            'Row data

            row.Cells(idx).AddParagraph(_dr(r)("naziv").ToString)
            idx += 1
            row.Cells(idx).AddParagraph(FormatNumber(_dr(r)("nabava"), 2))

            row.Borders.Bottom.Visible = True

        Next

        idx = 0

        ' The summary rows follow the data in a fixed order: total, maximum, minimum, average.
        ' Each row uses a clone of FontMerged, so changing one row's font does not affect the
        ' others.
        Dim rowUkupno As MigraDoc.DocumentObjectModel.Tables.Row = table.AddRow
        rowUkupno.Format.Font = FontMerged.Clone()

        rowUkupno.Cells(idx).AddParagraph("UKUPNO")
        idx += 1
        rowUkupno.Cells(idx).AddParagraph(FormatNumber(_sumNabava, 2))

        idx = 0

        Dim rowMAX As MigraDoc.DocumentObjectModel.Tables.Row = table.AddRow
        rowMAX.Format.Font = FontMerged.Clone()

        rowMAX.Cells(idx).AddParagraph("MAX")
        idx += 1
        rowMAX.Cells(idx).AddParagraph(FormatNumber(_maxNabava, 2))

        idx = 0

        Dim rowMIN As MigraDoc.DocumentObjectModel.Tables.Row = table.AddRow
        rowMIN.Format.Font = FontMerged.Clone()

        rowMIN.Cells(idx).AddParagraph("MIN")
        idx += 1
        rowMIN.Cells(idx).AddParagraph(FormatNumber(_minNabava, 2))

        idx = 0

        Dim rowAVG As MigraDoc.DocumentObjectModel.Tables.Row = table.AddRow
        rowAVG.Format.Font = FontMerged.Clone()

        rowAVG.Cells(idx).AddParagraph("AVG")
        idx += 1
        rowAVG.Cells(idx).AddParagraph(FormatNumber(_avgNabava, 2))

        idx = 0

        ' The old file is removed before rendering. If deletion fails, for example because another
        ' program has the file open, the user sees the exception message and nothing new is
        ' written.
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch oExcp As Exception
                MsgBox(oExcp.Message)
                Exit Function
            End Try
        End If

        If file_format = 0 Then
            ' The True argument asks the renderer for Unicode text, so characters such as č in the
            ' title and in supplier names are kept. RenderDocument lays out the pages, and Save
            ' then writes them.
            Dim renderer As New MigraDoc.Rendering.PdfDocumentRenderer(True) With {
                                                       .Document = oc_PdfExport
                                                   }
            renderer.RenderDocument()
            renderer.Save(_filename)
        Else
            Dim render As New MigraDoc.RtfRendering.RtfDocumentRenderer
            ' The RTF renderer writes straight to _filename in a single call. The third argument,
            ' which sets the working directory, is passed as Nothing.
            render.Render(oc_PdfExport, _filename, Nothing)
        End If

        OtvoriDatoteku(_filename)

    End Function


#End Region


#End Region

End Class
