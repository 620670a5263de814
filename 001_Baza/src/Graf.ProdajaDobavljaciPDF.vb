' Builds a one-section report from the rows of _TablaProdaja and writes it as PDF or RTF. Page
' size and orientation come from the printer settings, and fonts and colors come from the
' bPredlozakFaktura template. The steps run in a fixed order: set up the page, build the fonts and
' styles, add the header, then an optional chart image, a title and a two-column table. The table
' has one row per data row, followed by total, maximum, minimum and average rows. Any existing
' output file is deleted before rendering, and the finished file is then passed to OtvoriDatoteku.
Imports System.ComponentModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' _filename is both the render target and the path that is opened afterwards. A file_format of
    ''' 0 selects PDF and any other value selects RTF. imgGraf may be Nothing, in which case no
    ''' chart is placed.
    ''' </summary>
    Public Function ExportProdajaDobavljaciPDF(ByVal _filename As String, ByVal file_format As Integer, ByVal _postavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal imgGraf As Image) As Byte
        Dim document As Document = New Document()
        document.Info.Author = "inFarkturiranje"
        document.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.product.example"

        ' Holds the cell index within the current row and is reset to 0 before each row is filled.
        Dim column As Integer '=> kolumna tablice
        ' Orientation follows the printer's default page settings, so the same data can come out
        ' wide or tall.
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            document.DefaultPageSetup().Orientation = Orientation.Landscape
        Else
            document.DefaultPageSetup().Orientation = Orientation.Portrait
        End If

        ' Only the listed A, B5, Ledger, Legal, Letter and 11x17 kinds change the format. The
        ' empty cases and any kind not listed leave the page setup's current format untouched.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Printing.PaperKind.A4Small, Printing.PaperKind.A4, Printing.PaperKind.A4Extra, Printing.PaperKind.A4Transverse, Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated
                document.DefaultPageSetup().PageFormat = PageFormat.A4
            Case Printing.PaperKind.A2
                document.DefaultPageSetup().PageFormat = PageFormat.A2
            Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra, Printing.PaperKind.A3Transverse, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated
                document.DefaultPageSetup().PageFormat = PageFormat.A3
            Case Printing.PaperKind.A5, Printing.PaperKind.A5Transverse, Printing.PaperKind.A5Extra, Printing.PaperKind.A5Rotated
                document.DefaultPageSetup().PageFormat = PageFormat.A5
            Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated
                document.DefaultPageSetup().PageFormat = PageFormat.A6
            Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Transverse, Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated
                document.DefaultPageSetup().PageFormat = PageFormat.B5
            Case Printing.PaperKind.Ledger
                document.DefaultPageSetup().PageFormat = PageFormat.Ledger
            Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra
                document.DefaultPageSetup().PageFormat = PageFormat.Legal
            Case Printing.PaperKind.Letter, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterExtra, Printing.PaperKind.LetterTransverse, Printing.PaperKind.LetterExtraTransverse, Printing.PaperKind.LetterPlus, Printing.PaperKind.LetterRotated
                document.DefaultPageSetup().PageFormat = PageFormat.Letter
            Case Printing.PaperKind.Standard11x17
                document.DefaultPageSetup().PageFormat = PageFormat.P11x17
            Case Printing.PaperKind.Tabloid
            Case Printing.PaperKind.Statement
            Case Printing.PaperKind.Executive
            Case Printing.PaperKind.B4
            Case Printing.PaperKind.Folio
            Case Printing.PaperKind.Quarto
            Case Printing.PaperKind.Standard10x14
            Case Printing.PaperKind.TabloidExtra
            Case Printing.PaperKind.APlus
            Case Printing.PaperKind.BPlus
            Case Printing.PaperKind.JapaneseDoublePostcard
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber2
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber3
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case Printing.PaperKind.B4JisRotated
            Case Printing.PaperKind.JapanesePostcardRotated
            Case Printing.PaperKind.JapaneseDoublePostcardRotated
        End Select

        Dim paperWidth As Unit, paperHeight As Unit
        ' The width and height for the chosen format are read back and written explicitly onto the
        ' page setup, because the margin-based width calculation below depends on them.
        PageSetup.GetPageSize(document.DefaultPageSetup.PageFormat, paperWidth, paperHeight)
        document.DefaultPageSetup.PageHeight = paperHeight
        document.DefaultPageSetup.PageWidth = paperWidth

        ' Each template font is copied into a MigraDoc Font field by field, and each color is
        ' built from the template's alpha, red, green and blue parts.
        Dim _FakturaFontNaslov As Font = New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        _FakturaFontNaslov.Bold = bPredlozakFaktura.FakturaFontV.Bold
        _FakturaFontNaslov.Underline = bPredlozakFaktura.FakturaFontV.Underline
        _FakturaFontNaslov.Italic = bPredlozakFaktura.FakturaFontV.Italic
        _FakturaFontNaslov.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)
        Dim _FakturaFont As Font = New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        _FakturaFont.Bold = bPredlozakFaktura.FakturaFontM.Bold
        _FakturaFont.Underline = bPredlozakFaktura.FakturaFontM.Underline
        _FakturaFont.Italic = bPredlozakFaktura.FakturaFontM.Italic
        _FakturaFont.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)
        Dim _FakturaFontDodatno As Font = New Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        _FakturaFontDodatno.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        _FakturaFontDodatno.Underline = bPredlozakFaktura.FakturaFontDodatno.Underline
        _FakturaFontDodatno.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        _FakturaFontDodatno.Color = New Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)
        Dim _FakturaFontBold As Font = New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        _FakturaFontBold.Bold = True
        _FakturaFontBold.Underline = bPredlozakFaktura.FakturaFontM.Underline
        _FakturaFontBold.Italic = bPredlozakFaktura.FakturaFontM.Italic
        Dim _FakturaFontUkupno As Font = Nothing
        _FakturaFontUkupno = _FakturaFontBold.Clone
        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            _FakturaFontUkupno.Bold = False
        End If
        _FakturaFontBold.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        ' The heading font is always bold, whatever the template says, and uses the template's
        ' title color.
        Dim _FakturaFontO As Font = New Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        _FakturaFontO.Bold = True
        _FakturaFontO.Underline = bPredlozakFaktura.FakturaFontNaslov.Underline
        _FakturaFontO.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        _FakturaFontO.Color = New Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)
        Dim _FakturaFontF As Font = New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        _FakturaFontF.Bold = bPredlozakFaktura.FakturaFontF.Bold
        _FakturaFontF.Underline = bPredlozakFaktura.FakturaFontF.Underline
        _FakturaFontF.Italic = bPredlozakFaktura.FakturaFontF.Italic
        _FakturaFontF.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        '################################### Definiranje stila
        DefinirajStilove(document, _FakturaFontNaslov, _FakturaFont, _FakturaFontF, _postavkePrintera)

        '########################################################### Prvo racunamo velicine

        Dim _TableYSize As Double
        ' The table width is the printable width across the page. In landscape the paper height
        ' runs across it, so the height is used minus the left and right margins. For example, 210
        ' mm paper with 20 mm margins on each side gives a width of 170 mm.
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            _TableYSize = paperHeight.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            _TableYSize = paperWidth.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
        End If
        document.Info.Title = "Pregled prodaje kupcima"
        document.Info.Subject = "Pregled prodaje kupcima"
        document.Info.Author = "inFarkturiranje"
        ' Text measurement starts with the body font, and its font is switched before each use
        ' further down.
        Dim Mjere As New TextMeasurement(_FakturaFont)

        ' The table is split into two equal columns. For example, a 170 mm printable width gives
        ' two columns of 85 mm.
        Dim _TableXSizeHalf As Double = _TableYSize / 2

        '###################################################### Pocinjemo kreirati pojedine stranice ###########################################
        Dim section As Section = document.AddSection
        column = 0
        ' FakturaHeader measures with the title font and returns a value that becomes the
        ' section's top margin in millimetres, so body content starts below the header.
        Mjere.Font = _FakturaFontNaslov.Clone
        Dim _newTopMargin As Double = FakturaHeader(section, Mjere, _TableYSize)
        section.PageSetup.TopMargin = Unit.FromMillimeter(_newTopMargin)

        Mjere.Font = _FakturaFontO.Clone
        If imgGraf IsNot Nothing Then
            ' The chart is saved as a PNG under a fixed name in the folder returned by
            ' DajInternetCache, because AddImage takes a file path. Each call overwrites the file
            ' from the previous call.
            If System.IO.Directory.Exists(DajInternetCache() & "/inFarkturiranje") = False Then System.IO.Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
            imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", System.Drawing.Imaging.ImageFormat.Png)
            Dim imgLogo As Shapes.Image = section.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")
            imgLogo.LockAspectRatio = True
            ' With the aspect ratio locked, setting the width to the full printable width lets the
            ' height scale to match.
            imgLogo.Width = Unit.FromMillimeter(_TableYSize)
        End If
        ' The title has two lines: a fixed caption and the date range from _DatumOd to _DatumDo,
        ' both formatted as day.month.year.
        Dim naslovParagraph As Paragraph = section.AddParagraph("Pregled prodaje kupcima" & vbNewLine & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
        naslovParagraph.Format.Font = _FakturaFontO.Clone
        naslovParagraph.Format.Alignment = ParagraphAlignment.Center
        ' The font, alignment and spacing set directly on this paragraph take precedence over the
        ' Heading1 style's values.
        naslovParagraph.Style = "Heading1"
        naslovParagraph.Format.SpaceBefore = Unit.FromCentimeter(1.0)
        naslovParagraph.Format.SpaceAfter = Unit.FromCentimeter(1.0)


        '######################################################### ZAGLAVLJE ############ TABLICA #############
        Dim table As Table = section.AddTable
        table.Style = "Table"

        column = 0
        Dim pColumns As Columns = table.Columns
        table.AddColumn(Unit.FromMillimeter(_TableXSizeHalf))
        ' The second column holds amounts, so its paragraphs are right-aligned.
        table.AddColumn(Unit.FromMillimeter(_TableXSizeHalf)).Format.Alignment = ParagraphAlignment.Right
        ' Prvi header
        Dim row0 As Row = table.AddRow
        row0.Format.Font = _FakturaFont.Clone
        row0.Cells(column).AddParagraph("Kupac")
        column += 1
        row0.Cells(column).AddParagraph("Prodaja")
        column += 1
        ' At this point the table contains only the header row, so these top and bottom single
        ' borders frame just that row.
        table.SetEdge(0, 0, pColumns.Count, table.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Top, BorderStyle.Single, 1)
        table.SetEdge(0, 0, pColumns.Count, table.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Bottom, BorderStyle.Single, 1)

        Dim _avgProdaja, _MaxProdaja, _MinProdaja, _UkupnoProdaja As Decimal
        Dim sort As String = String.Empty
        ' DataTable.Compute returns DBNull when no row matches the filter, and converting that to
        ' Decimal throws. Each Catch turns that case, and any other failure, into 0.
        Try

            _avgProdaja = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            _avgProdaja = 0
        End Try
        Try
            ' MAX and MIN skip zero values but AVG and SUM include them. For amounts 0, 50 and 100
            ' this gives MAX 100, MIN 50, SUM 150 and AVG 50.
            _MaxProdaja = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            _MaxProdaja = 0
        End Try
        Try
            _MinProdaja = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            _MinProdaja = 0
        End Try
        Try
            _UkupnoProdaja = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            _UkupnoProdaja = 0
        End Try
        ' Sorting applies only when Sortiranje is True. IndexSortiranja 0 sorts by name and 1
        ' sorts by amount. Any other index leaves sort empty, so rows keep the table's own order.
        If Sortiranje = True Then
            Select Case IndexSortiranja
                Case 0
                    If SortAsc = True Then
                        sort = "naziv"
                    Else
                        sort = "naziv DESC"
                    End If
                Case 1
                    If SortAsc = True Then
                        sort = "prodaja"
                    Else
                        sort = "prodaja DESC"
                    End If
            End Select
        End If
        ' An empty filter selects every row of _TablaProdaja, ordered by the sort expression built
        ' above.
        Dim _RowsTP() As DataRow = _TablaProdaja.Select(String.Empty, sort)
        For i As Integer = 0 To _RowsTP.Length - 1 Step 1
            column = 0
            Dim _drTP As DataRow = _RowsTP(i)
            Dim row0c As Row = table.AddRow
            row0c.Format.Font = _FakturaFont.Clone
            row0c.Cells(column).AddParagraph(_RowsTP(i).Item("naziv").ToString)
            column += 1
            ' Amounts are shown with two decimals, using the current culture's separators.
            row0c.Cells(column).AddParagraph(FormatNumber(_RowsTP(i).Item("prodaja"), 2))
            ' Each data row gets its own bottom border, so the rows are visually separated. The
            ' summary rows below get no border.
            row0c.Borders.Bottom.Visible = True
        Next
        column = 0
        ' Four summary rows follow the data rows in a fixed order: total, maximum, minimum and
        ' average. Each uses the totals font.
        Dim Row2 As Row = table.AddRow
        Row2.Format.Font = _FakturaFontUkupno.Clone
        Row2.Cells(column).AddParagraph("UKUPNO")
        column += 1
        Row2.Cells(column).AddParagraph(FormatNumber(_UkupnoProdaja, 2))

        column = 0
        Dim Row3 As Row = table.AddRow
        Row3.Format.Font = _FakturaFontUkupno.Clone
        Row3.Cells(column).AddParagraph("MAX")
        column += 1
        Row3.Cells(column).AddParagraph(FormatNumber(_MaxProdaja, 2))

        column = 0
        Dim Row4 As Row = table.AddRow
        Row4.Format.Font = _FakturaFontUkupno.Clone
        Row4.Cells(column).AddParagraph("MIN")
        column += 1
        Row4.Cells(column).AddParagraph(FormatNumber(_MinProdaja, 2))

        column = 0
        Dim Row5 As Row = table.AddRow
        Row5.Format.Font = _FakturaFontUkupno.Clone
        Row5.Cells(column).AddParagraph("AVG")
        column += 1
        Row5.Cells(column).AddParagraph(FormatNumber(_avgProdaja, 2))

        column = 0
        ' An existing file is deleted before writing. If the delete fails, the error text is shown
        ' and the function exits without rendering or opening anything.
        If System.IO.File.Exists(_filename) = True Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
        End If
        If file_format = 0 Then
            ' The True argument asks the PDF renderer for Unicode text. RenderDocument has to run
            ' before Save writes the file.
            Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True)
            renderer.Document = document
            renderer.RenderDocument()
            renderer.Save(_filename)
        Else
            Dim _RTF As RtfDocumentRenderer = New RtfDocumentRenderer()
            ' The RTF renderer writes straight to the path in a single call.
            _RTF.Render(document, _filename, Nothing)
        End If
        ' The file is opened only after one of the two renderers has written it.
        OtvoriDatoteku(_filename)
    End Function

End Class
