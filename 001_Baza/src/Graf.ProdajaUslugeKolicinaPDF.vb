' Builds a service sales quantity report as a MigraDoc document and saves it as PDF or RTF. Page
' orientation and size come from the printer settings. Fonts and colours come from the
' bPredlozakFaktura template, and DefinirajStilove turns them into document styles. The page
' starts with a header from FakturaHeader, an optional chart image and a centred title with the
' date range. Below these is a three-column table of the _TablaProdaja rows, optionally sorted,
' followed by total, max, min and average rows. The finished file is written to _filename and then
' passed to OtvoriDatoteku.
Imports System.ComponentModel
Imports MigraDoc.DocumentObjectModel
Imports ExcelLib
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports Baza.Module1
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel.Tables

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Builds the report from the _TablaProdaja, _DatumOd/_DatumDo and sort fields already set on
    ''' this instance. file_format 0 gives PDF and any other value gives RTF. If an existing file at
    ''' _filename cannot be deleted, the method shows the error and returns before anything is
    ''' rendered.
    ''' </summary>
    Public Function ExportProdajaUslugeKolicinaPDF(ByVal _filename As String, ByVal file_format As Integer, ByVal _postavkePrintera As PrinterSettings, ByVal imgGraf As System.Drawing.Image) As Byte
        Dim doc As Document = New Document()

        doc.Info.Author = "inFarkturiranje"

        doc.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.invoice-app.example"

        ' Only the orientation is copied from the printer here; the page dimensions are set after
        ' the paper kind is mapped below.
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            doc.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Groups of printer paper kinds map onto one MigraDoc PageFormat, so every A4 variant
        ' becomes A4. Paper kinds listed with an empty body, and any kind not listed, leave
        ' PageFormat at the value the new Document already had.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Is = PaperKind.A4, PaperKind.A4Extra, PaperKind.A4Plus, PaperKind.A4Rotated, PaperKind.A4Small, PaperKind.A4Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A4

            Case Is = PaperKind.A2
                doc.DefaultPageSetup.PageFormat = PageFormat.A2

            Case Is = PaperKind.A3, PaperKind.A3Extra, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated, PaperKind.A3Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A3

            Case Is = PaperKind.A5, PaperKind.A5Extra, PaperKind.A5Rotated, PaperKind.A5Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A5

            Case Is = PaperKind.A6, PaperKind.A6Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A6

            Case Is = PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Extra, PaperKind.B5JisRotated, PaperKind.B5Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.B5

            Case Is = PaperKind.Ledger
                doc.DefaultPageSetup.PageFormat = PageFormat.Ledger

            Case Is = PaperKind.Legal, PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Legal

            Case Is = PaperKind.Letter, PaperKind.LetterExtra,
                      PaperKind.LetterExtraTransverse, PaperKind.LetterPlus,
                      PaperKind.LetterRotated, PaperKind.LetterSmall,
                      PaperKind.LetterTransverse
                doc.DefaultPageSetup.PageFormat = PageFormat.Letter

            Case Is = PaperKind.Standard11x17
                doc.DefaultPageSetup.PageFormat = PageFormat.P11x17

            Case Is = PaperKind.Tabloid

            Case Is = PaperKind.Statement

            Case Is = PaperKind.Executive

            Case Is = PaperKind.B4

            Case Is = PaperKind.Folio

            Case Is = PaperKind.Quarto

            Case Is = PaperKind.Standard10x14

            Case Is = PaperKind.TabloidExtra

            Case Is = PaperKind.APlus

            Case Is = PaperKind.BPlus

            Case Is = PaperKind.JapaneseDoublePostcard

            Case Is = PaperKind.JapaneseEnvelopeKakuNumber2

            Case Is = PaperKind.JapaneseEnvelopeKakuNumber3

            Case Is = PaperKind.JapaneseEnvelopeChouNumber3

            Case Is = PaperKind.JapaneseEnvelopeChouNumber4

            Case Is = PaperKind.B4JisRotated

            Case Is = PaperKind.JapanesePostcardRotated

            Case Is = PaperKind.JapaneseDoublePostcardRotated

        End Select

        Dim visina, sirina As Unit
        ' GetPageSize returns the width and height of the chosen format as two Units. They are
        ' written back explicitly so that PageWidth and PageHeight match PageFormat, and the width
        ' calculation below reads them.
        PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, sirina, visina)

        doc.DefaultPageSetup.PageHeight = visina

        doc.DefaultPageSetup.PageWidth = sirina

        ' Each template font is rebuilt as a MigraDoc Font, carrying over name, size, bold,
        ' underline and italic. Its colour comes from the matching template colour, which is
        ' passed to the Color constructor in A, R, G, B order.
        Dim fontZag = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        fontZag.Bold = bPredlozakFaktura.FakturaFontV.Bold
        fontZag.Underline = CInt(bPredlozakFaktura.FakturaFontV.Underline)
        fontZag.Italic = bPredlozakFaktura.FakturaFontV.Italic

        fontZag.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim fmt = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        fmt.Bold = bPredlozakFaktura.FakturaFontM.Bold
        fmt.Underline = CInt(bPredlozakFaktura.FakturaFontM.Underline)
        fmt.Italic = bPredlozakFaktura.FakturaFontM.Italic

        fmt.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim ss As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        ss.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        ss.Underline = CInt(bPredlozakFaktura.FakturaFontDodatno.Underline)
        ss.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic

        ss.Color = New Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        ' Bold is forced on here, but the copy made below drops it again unless FakturaUkupnoBold
        ' is set. The summary rows use only that copy.
        Dim fmtUkupno = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {
            .Bold = True,
            .Underline = CInt(bPredlozakFaktura.FakturaFontM.Underline),
            .Italic = bPredlozakFaktura.FakturaFontM.Italic
        }

        Dim fmtUkupnoBeBold As MigraDoc.DocumentObjectModel.Font = fmtUkupno.Clone
        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            fmtUkupnoBeBold.Bold = False
        End If

        fmtUkupno.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim fmtZagNaslov As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        fmtZagNaslov.Bold = True
        fmtZagNaslov.Underline = CInt(bPredlozakFaktura.FakturaFontNaslov.Underline)
        fmtZagNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic

        fmtZagNaslov.Color = New Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim fmtFooter = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        fmtFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        fmtFooter.Underline = CInt(bPredlozakFaktura.FakturaFontF.Underline)
        fmtFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic

        fmtFooter.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Must run before the width calculation, because the margins read there come from the page
        ' setup this call prepares.
        DefinirajStilove(doc, fontZag, fmt, fmtFooter, _postavkePrintera)

        Dim _sirinaStranice As Double

        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            ' In landscape the long side (visina) becomes the usable width, so the left and right
            ' margins are taken off it. This uses the margins in doc.DefaultPageSetup after
            ' DefinirajStilove has run. For example, A4 at 210 x 297 mm with 20 mm margins gives
            ' 297 - 40 = 257 mm.
            _sirinaStranice = visina.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            ' In portrait the short side is the usable width. For example, A4 with 20 mm margins
            ' gives 210 - 40 = 170 mm.
            _sirinaStranice = sirina.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        doc.Info.Title = "Pregled količina prodaje usluga"
        doc.Info.Subject = "Pregled količina prodaje usluga"

        doc.Info.Author = "inFarkturiranje"

        Dim tm As New TextMeasurement(fmt)

        ' Splits the usable width into three equal table columns. For example, 170 mm gives about
        ' 56.67 mm each and 257 mm about 85.67 mm.
        Dim fs As Double = _sirinaStranice / 3
        Dim sektija = doc.AddSection
        tm.Font = fontZag.Clone
        ' FakturaHeader draws the header into the section using the measurer set to the header
        ' font. It returns a top margin in millimetres, which is applied so the body starts below
        ' the header.
        Dim topMargina As Double = FakturaHeader(sektija, tm, _sirinaStranice)
        sektija.PageSetup.TopMargin = Unit.FromMillimeter(topMargina)

        tm.Font = fmtZagNaslov.Clone

        'addImgZ
        If imgGraf IsNot Nothing Then
            ' The chart is written to a fixed PNG path under the cache folder, and that file is
            ' overwritten on each export. AddImage keeps only the path, so the file has to stay
            ' there until the document is rendered at the end of this method.
            Dim _direktorij As String = DajInternetCache()
            If Not System.IO.Directory.Exists(_direktorij & "/inFarkturiranje") Then
                System.IO.Directory.CreateDirectory(_direktorij & "/inFarkturiranje")
            End If
            imgGraf.Save(_direktorij & "/inFarkturiranje/tmp.png", System.Drawing.Imaging.ImageFormat.Png)

            Dim img As MigraDoc.DocumentObjectModel.Shapes.Image = sektija.AddImage(_direktorij & "/inFarkturiranje/tmp.png")
            img.LockAspectRatio = True
            ' With the aspect ratio locked, setting the width to the full usable width scales the
            ' height to match.
            img.Width = Unit.FromMillimeter(_sirinaStranice)
        End If

        ' The title has two lines: the report name, then the period with both dates in dd.MM.yyyy
        ' form.
        Dim parNaslov As MigraDoc.DocumentObjectModel.Paragraph = sektija.AddParagraph("Pregled količina prodaje usluga" & vbNewLine & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
        parNaslov.Format.Font = fmtZagNaslov.Clone
        parNaslov.Format.Alignment = ParagraphAlignment.Center
        parNaslov.Style = StyleNames.Heading1
        parNaslov.Format.SpaceBefore = Unit.FromCentimeter(1.0)
        parNaslov.Format.SpaceAfter = Unit.FromCentimeter(1.0)

        Dim tablica = sektija.AddTable()
        tablica.Style = StyleNames.Table
        Dim stup1 As Columns = tablica.Columns

        tablica.AddColumn(Unit.FromMillimeter(fs))
        tablica.AddColumn(Unit.FromMillimeter(fs))
        tablica.AddColumn(Unit.FromMillimeter(fs)).Format.Alignment = ParagraphAlignment.Right

        Dim _i As Integer
        ' Header row. _i starts at 0 and walks the three cells in column order.
        Dim _zagladlje As MigraDoc.DocumentObjectModel.Tables.Row = tablica.AddRow()
        _zagladlje.Format.Font = fmt.Clone
        _zagladlje.Cells(_i).AddParagraph("Šifra")
        _i += 1
        _zagladlje.Cells(_i).AddParagraph("Naziv")
        _i += 1
        _zagladlje.Cells(_i).AddParagraph("Količina")

        ' At this point the table holds only the header row, so these calls draw a single line
        ' above and below the header and nowhere else.
        tablica.SetEdge(0, 0, tablica.Columns.Count, tablica.Rows.Count, Edge.Top, BorderStyle.Single, 1)
        tablica.SetEdge(0, 0, tablica.Columns.Count, tablica.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

        Dim _ukupnoKol, _ukupnoMax, _ukupnoMin, _avg As Decimal

        Try
            ' Each statistic is computed with DataTable.Compute. If the call fails, or returns
            ' DBNull because no row matches and the value then cannot be converted, the statistic
            ' falls back to 0. SUM and AVG include zero quantities, but MAX and MIN skip them. For
            ' example, quantities 0, 2 and 5 give a sum of 7, an average of 2.33, a max of 5 and a
            ' min of 2.
            _avg = _TablaProdaja.Compute("AVG(kolicina)", "kolicina IS NOT NULL")
        Catch ex As Exception
            _avg = 0
        End Try

        Try
            _ukupnoMax = _TablaProdaja.Compute("MAX(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0")
        Catch ex As Exception
            _ukupnoMax = 0
        End Try

        Try
            _ukupnoMin = _TablaProdaja.Compute("MIN(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0")
        Catch ex As Exception
            _ukupnoMin = 0
        End Try

        Try
            _ukupnoKol = _TablaProdaja.Compute("SUM(kolicina)", "kolicina IS NOT NULL")
        Catch ex As Exception
            _ukupnoKol = 0
        End Try

        '*********optional sort
        Dim sortString As String = String.Empty

        ' Sorting applies only when Sortiranje is set. IndexSortiranja 0, 1 and 2 choose sifra,
        ' naziv or kolicina, and SortAsc chooses the direction. Any other index leaves sortString
        ' empty, so rows come back in the table's own order.
        If Sortiranje = True Then
            Select Case IndexSortiranja
                Case 0
                    If SortAsc = True Then
                        sortString = "sifra"
                    Else
                        sortString = "sifra DESC"
                    End If
                Case 1
                    If SortAsc = True Then
                        sortString = "naziv"
                    Else
                        sortString = "naziv DESC"
                    End If
                Case 2
                    If SortAsc = True Then
                        sortString = "kolicina"
                    Else
                        sortString = "kolicina DESC"
                    End If
            End Select
        End If

        ' An empty filter selects every row, so the table lists all of _TablaProdaja, including
        ' rows whose kolicina the statistics skipped.
        Dim dr() As DataRow = _TablaProdaja.Select(String.Empty, sortString)

        For j As Integer = 0 To dr.Length - 1 Step 1
            ' _i is reset for each row so that cells 0, 1 and 2 get code, name and quantity.
            _i = 0

            Dim dr1 As DataRow = dr(j)
            Dim _row As MigraDoc.DocumentObjectModel.Tables.Row = tablica.AddRow()

            _row.Format.Font = fmt.Clone
            _row.Cells(_i).AddParagraph(dr(j)("sifra").ToString)
            _i += 1
            _row.Cells(_i).AddParagraph(dr(j)("naziv").ToString)
            _i += 1
            ' The quantity is shown with two decimal places.
            _row.Cells(_i).AddParagraph(FormatNumber(dr(j)("kolicina"), 2))

            ' Each data row gets a bottom border, which separates the rows.
            _row.Borders.Bottom.Visible = True
        Next

        ' The summary rows start at cell 1, so the first column stays empty and each label sits
        ' under Naziv, with its value in the right-aligned quantity column.
        _i = 1

        Dim _zagladlje1 As MigraDoc.DocumentObjectModel.Tables.Row = tablica.AddRow()
        _zagladlje1.Format.Font = fmtUkupnoBeBold.Clone
        _zagladlje1.Cells(_i).AddParagraph("UKUPNO")
        _i = _i + 1
        _zagladlje1.Cells(_i).AddParagraph(FormatNumber(_ukupnoKol, 2))

        _i = 1
        Dim _zagladlje2 As MigraDoc.DocumentObjectModel.Tables.Row = tablica.AddRow()
        _zagladlje2.Format.Font = fmtUkupnoBeBold.Clone
        _zagladlje2.Cells(_i).AddParagraph("MAX")
        _i = _i + 1
        _zagladlje2.Cells(_i).AddParagraph(FormatNumber(_ukupnoMax, 2))

        _i = 1
        Dim _zagladlje3 As MigraDoc.DocumentObjectModel.Tables.Row = tablica.AddRow()
        _zagladlje3.Format.Font = fmtUkupnoBeBold.Clone
        _zagladlje3.Cells(_i).AddParagraph("MIN")
        _i = _i + 1
        _zagladlje3.Cells(_i).AddParagraph(FormatNumber(_ukupnoMin, 2))

        _i = 1
        Dim _zagladlje4 As MigraDoc.DocumentObjectModel.Tables.Row = tablica.AddRow()
        _zagladlje4.Format.Font = fmtUkupnoBeBold.Clone
        _zagladlje4.Cells(_i).AddParagraph("AVG")
        _i = _i + 1
        _zagladlje4.Cells(_i).AddParagraph(FormatNumber(_avg, 2))

        _i = 1

        ' An old file is removed before rendering. If the delete fails, the message is shown and
        ' the method leaves without writing or opening anything.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
        End If

        If file_format = 0 Then
            ' Passing True to the PDF renderer requests Unicode text output, so characters such as
            ' č and Š in the titles and labels render correctly.
            Dim renderer As New PdfDocumentRenderer(True)
            renderer.Document = doc
            renderer.RenderDocument()

            renderer.Save(_filename)
        Else
            ' The RTF renderer writes straight to _filename. The Nothing argument is the working
            ' directory, which the renderer uses for resolving relative paths.
            Dim rtfRenderer = New MigraDoc.RtfRendering.RtfDocumentRenderer()
            rtfRenderer.Render(doc, _filename, Nothing)
        End If

        ' Runs only after the file has been written, because both render branches complete before
        ' this call.
        OtvoriDatoteku(_filename)
    End Function

End Class
