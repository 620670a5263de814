' Builds a one-section report listing service sales amounts and writes it to disk as PDF or RTF.
' Printer settings set the page size and orientation, and the template fonts in bPredlozakFaktura
' style each part of the report. An optional chart image goes above a centred title and a
' three-column table. Each row comes from _TablaProdaja in the chosen sort order, followed by
' total, maximum, minimum and average rows. Any existing output file is deleted first, then the
' document is rendered and the result is opened.
Imports System.ComponentModel
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' file_format 0 gives PDF and any other value gives RTF. _postavkePrintera must not be
    ''' Nothing, because its page settings are read without a check. imgGraf may be Nothing, in
    ''' which case no image is placed.
    ''' </summary>
    Public Function ExportProdajaUslugeIznosPDF(_filename As String, file_format As Integer, _postavkePrintera As Drawing.Printing.PrinterSettings, imgGraf As Image) As Byte

        ' rowIndex is the cell position within the row being filled; it starts at 0 and is reset
        ' before each data row and each summary row.
        Dim row As Integer, rowIndex As Integer

        Dim builder As Document = New Document

        builder.Info.Author = "inFarkturiranje"
        builder.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.product.example"

        ' Only the orientation flag is copied here; the paper size is mapped separately below.
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            builder.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            builder.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Paper kinds listed here with no body, and any kind not listed, leave PageFormat at the
        ' document's default, so GetPageSize below still gets a defined format.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Extra, Drawing.Printing.PaperKind.A4Transverse, Drawing.Printing.PaperKind.A4Plus, Drawing.Printing.PaperKind.A4Rotated
                builder.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Drawing.Printing.PaperKind.A2
                builder.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3Transverse, Drawing.Printing.PaperKind.A3ExtraTransverse, Drawing.Printing.PaperKind.A3Rotated
                builder.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Transverse, Drawing.Printing.PaperKind.A5Extra, Drawing.Printing.PaperKind.A5Rotated
                builder.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated
                builder.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Transverse, Drawing.Printing.PaperKind.B5Extra, Drawing.Printing.PaperKind.B5JisRotated
                builder.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger
                builder.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra
                builder.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterExtra, Drawing.Printing.PaperKind.LetterTransverse, Drawing.Printing.PaperKind.LetterExtraTransverse, Drawing.Printing.PaperKind.LetterPlus, Drawing.Printing.PaperKind.LetterRotated
                builder.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17
                builder.DefaultPageSetup.PageFormat = PageFormat.P11x17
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

        Dim pageWidth As MigraDoc.DocumentObjectModel.Unit
        Dim pageHeight As MigraDoc.DocumentObjectModel.Unit

        ' Fills pageWidth and pageHeight with the dimensions of the chosen format; they are then
        ' set explicitly so the width calculation below has concrete values.
        Call MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(builder.DefaultPageSetup.PageFormat, pageWidth, pageHeight)

        builder.DefaultPageSetup.PageHeight = pageHeight
        builder.DefaultPageSetup.PageWidth = pageWidth

        ' Each template font is copied into a MigraDoc Font, and the colour comes from a separate
        ' template colour using its alpha, red, green and blue channels.
        Dim fntF1 As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)

        fntF1.Bold = bPredlozakFaktura.FakturaFontV.Bold
        fntF1.Underline = CInt(bPredlozakFaktura.FakturaFontV.Underline)
        fntF1.Italic = bPredlozakFaktura.FakturaFontV.Italic
        fntF1.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim fntF2 As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)

        fntF2.Bold = bPredlozakFaktura.FakturaFontM.Bold
        fntF2.Underline = CInt(bPredlozakFaktura.FakturaFontM.Underline)
        fntF2.Italic = bPredlozakFaktura.FakturaFontM.Italic
        fntF2.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim fl As New Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)

        fl.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        fl.Underline = CInt(bPredlozakFaktura.FakturaFontDodatno.Underline)
        fl.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        fl.Color = New Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        ' A bold variant of the content font for the summary rows, whatever the template's own
        ' bold setting.
        Dim fntF2_2 As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {
            .Bold = True,
            .Underline = CInt(bPredlozakFaktura.FakturaFontM.Underline),
            .Italic = bPredlozakFaktura.FakturaFontM.Italic
        }

        ' The copy is made before fntF2_2 gets its colour, so fntF2_3 and the summary rows that
        ' use it take no colour from FakturaBojaContent.
        Dim fntF2_3 As Font = fntF2_2.Clone()

        ' When the template turns off bold totals, only the summary-row font loses bold; fntF2_2
        ' stays bold.
        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            fntF2_3.Bold = False
        End If

        fntF2_2.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim fn As New Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)

        fn.Bold = True
        fn.Underline = CInt(bPredlozakFaktura.FakturaFontNaslov.Underline)
        fn.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        fn.Color = New Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim fnt As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)

        fnt.Bold = bPredlozakFaktura.FakturaFontF.Bold
        fnt.Underline = CInt(bPredlozakFaktura.FakturaFontF.Underline)
        fnt.Italic = bPredlozakFaktura.FakturaFontF.Italic
        fnt.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Style setup gets the header, content and footer fonts and the printer settings before
        ' any section is added to the document.
        Call DefinirajStilove(builder, fntF1, fntF2, fnt, _postavkePrintera)

        Dim pageContentWidth As Double

        Dim dashedColumn As Double

        If _postavkePrintera.DefaultPageSettings.Landscape Then
            ' In landscape the long side runs across the page, so the usable width is taken from
            ' the page height minus the left and right margins. For example, a 297 mm side with 25
            ' mm margins leaves 247 mm.
            pageContentWidth = pageHeight.Millimeter - (builder.DefaultPageSetup.RightMargin.Millimeter + builder.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            pageContentWidth = pageWidth.Millimeter - (builder.DefaultPageSetup.RightMargin.Millimeter + builder.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        builder.Info.Title = "Pregled iznosa prodaje usluga"
        builder.Info.Subject = "Pregled iznosa prodaje usluga"

        builder.Info.Author = "inFarkturiranje"

        ' The measurement object is reused: its font is swapped before header layout and again
        ' afterwards, so each use measures with the intended font.
        Dim mTm As TextMeasurement = New TextMeasurement(fntF2)

        ' The three table columns share the content width equally. For example, 247 mm gives three
        ' columns of about 82.33 mm each.
        dashedColumn = pageContentWidth / 3

        Dim s As Section = builder.AddSection

        mTm.Font = fntF1.Clone()

        'dodaj header

        Dim dTop As Double = FakturaHeader(s, mTm, pageContentWidth)

        ' The header routine returns a height in millimetres, and it becomes the section's top
        ' margin so body content starts below the header.
        s.PageSetup.TopMargin = Unit.FromMillimeter(dTop)

        'odredi tip font za artikle

        mTm.Font = fn.Clone

        ' The chart is saved as a PNG in a subfolder of the cache directory, which is created on
        ' first use. The same file name is overwritten on every call.
        If Not imgGraf Is Nothing Then
            If Not IO.Directory.Exists(DajInternetCache() & "/inFarkturiranje") Then
                IO.Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
            End If

            imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", Drawing.Imaging.ImageFormat.Png)

            ' The image is added by file path, so the PNG must still exist when the document is
            ' rendered further down.
            Dim Slika As MigraDoc.DocumentObjectModel.Shapes.Image = s.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")

            ' Locking the aspect ratio and setting only the width scales the height in proportion,
            ' so the chart spans the full content width.
            With Slika
                .LockAspectRatio = True
                .Width = Unit.FromMillimeter(pageContentWidth)
            End With
        End If

        ' The two lines of the title are one paragraph split by a newline, with the period bounds
        ' shown as day.month.year.
        Dim para As Paragraph = s.AddParagraph("Pregled iznosa prodaje usluga" & vbNewLine & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))

        para.Format.Font = fn.Clone
        para.Format.Alignment = ParagraphAlignment.Center
        ' The style is assigned after the font and alignment are set directly on the paragraph;
        ' those direct settings take precedence over the style's values.
        para.Style = "Heading1"

        ' One centimetre of space above and below separates the title from the chart and from the
        ' table.
        para.Format.SpaceBefore = Unit.FromCentimeter(1)
        para.Format.SpaceAfter = Unit.FromCentimeter(1)

        ' tablica s artiklima
        Dim table As Table = s.AddTable
        table.Style = "Table"

        With table.Columns

        End With

        table.AddColumn(Unit.FromMillimeter(dashedColumn))
        table.AddColumn(Unit.FromMillimeter(dashedColumn))
        ' Only the third column is right-aligned, so amounts line up on their decimal places.
        table.AddColumn(Unit.FromMillimeter(dashedColumn)).Format.Alignment = ParagraphAlignment.Right

        Dim rowHeader As Row = table.AddRow

        rowHeader.Format.Font = fntF2.Clone
        ' Header cells are filled by advancing rowIndex from 0 to 2, which matches the three
        ' columns added above.
        rowHeader.Cells(rowIndex).AddParagraph("Šifra")
        rowIndex = rowIndex + 1
        rowHeader.Cells(rowIndex).AddParagraph("Naziv")
        rowIndex = rowIndex + 1
        rowHeader.Cells(rowIndex).AddParagraph("Iznos")

        ' The edges are set while the header is the only row, so Rows.Count is 1 and only the
        ' header gets a top and bottom line.
        table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Top, BorderStyle.Single, 1)
        table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

        ' Each aggregate sits in its own Try because Compute returns DBNull when no row matches,
        ' for example on an empty table. Converting that to Decimal throws, and the value falls
        ' back to 0.
        Dim avgProdaja As Decimal

        Try
            ' AVG and SUM include zero amounts, while MAX and MIN below skip them. For amounts 0,
            ' 10 and 20, AVG is 10, SUM is 30, MAX is 20 and MIN is 10.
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
            ' Excluding zeros makes MIN the smallest non-zero amount, so a zero amount never
            ' appears as the minimum.
            minProdaja = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            minProdaja = 0D
        End Try

        Dim ukProdaja As Decimal

        Try
            ukProdaja = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            ukProdaja = 0D
        End Try

        ' An empty sort string, when sorting is off or IndexSortiranja is not 0, 1 or 2, leaves
        ' the rows in the table's own order.
        Dim StringSortiranja As String = String.Empty

        ' IndexSortiranja picks the column: 0 is sifra, 1 is naziv and 2 is prodaja. SortAsc
        ' chooses ascending, or DESC otherwise.
        If Sortiranje = True Then
            Select Case IndexSortiranja
                Case 0
                    If SortAsc = True Then
                        StringSortiranja = "sifra"
                    Else
                        StringSortiranja = "sifra DESC"
                    End If
                Case 1
                    If SortAsc = True Then
                        StringSortiranja = "naziv"
                    Else
                        StringSortiranja = "naziv DESC"
                    End If
                Case 2
                    If SortAsc = True Then
                        StringSortiranja = "prodaja"
                    Else
                        StringSortiranja = "prodaja DESC"
                    End If
            End Select
        End If

        'dodaj linije

        Dim drr As DataRow() = _TablaProdaja.Select(String.Empty, StringSortiranja)

        ' The empty filter passed to Select returns every row, so each table row becomes one data
        ' row, including rows whose amount is zero or null.
        For row = 0 To drr.Length - 1
            rowIndex = 0

            Dim dr As DataRow = drr(row)

            Dim rowArtikl As Row = table.AddRow

            rowArtikl.Format.Font = fntF2.Clone
            rowArtikl.Cells(rowIndex).AddParagraph(drr(row).Item("sifra").ToString)
            rowIndex = rowIndex + 1
            rowArtikl.Cells(rowIndex).AddParagraph(drr(row).Item("naziv").ToString)
            rowIndex = rowIndex + 1
            ' FormatNumber gives two decimal places with the current culture's grouping, for
            ' example 1234.5 becomes "1,234.50" under en-US.
            rowArtikl.Cells(rowIndex).AddParagraph(FormatNumber(drr(row).Item("prodaja"), 2))
            ' Each data row gets a visible bottom border, which separates items in the listing.
            rowArtikl.Borders.Bottom.Visible = True
        Next

        'dodaj ukupno

        rowIndex = 1

        Dim rowUkupnoPDV As Row = table.AddRow

        ' The summary rows start at cell 1, so the label sits under Naziv and the value in the
        ' right-aligned Iznos column, with the first column left empty.
        rowUkupnoPDV.Format.Font = fntF2_3.Clone

        rowUkupnoPDV.Cells(rowIndex).AddParagraph("UKUPNO")
        rowIndex = rowIndex + 1
        rowUkupnoPDV.Cells(rowIndex).AddParagraph(FormatNumber(ukProdaja, 2))

        'dodaj max

        rowIndex = 1

        ' The MAX and MIN rows show 0.00 when every amount is zero or null, because of the
        ' fallbacks above.
        Dim rowMax As Row = table.AddRow

        rowMax.Format.Font = fntF2_3.Clone

        rowMax.Cells(rowIndex).AddParagraph("MAX")
        rowIndex = rowIndex + 1
        rowMax.Cells(rowIndex).AddParagraph(FormatNumber(maxProdaja, 2))

        'dodaj min

        rowIndex = 1

        Dim rowMin As Row = table.AddRow

        rowMin.Format.Font = fntF2_3.Clone

        rowMin.Cells(rowIndex).AddParagraph("MIN")
        rowIndex = rowIndex + 1
        rowMin.Cells(rowIndex).AddParagraph(FormatNumber(minProdaja, 2))

        'dodaj avg

        rowIndex = 1

        Dim rowAvg As Row = table.AddRow

        rowAvg.Format.Font = fntF2_3.Clone

        rowAvg.Cells(rowIndex).AddParagraph("AVG")
        rowIndex = rowIndex + 1
        rowAvg.Cells(rowIndex).AddParagraph(FormatNumber(avgProdaja, 2))

        rowIndex = 1

        ' If an existing output file cannot be deleted, for example because it is open elsewhere,
        ' the error is shown and the method leaves without rendering or opening anything.
        If IO.File.Exists(_filename) Then
            Try
                IO.File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
        End If

        ' The PDF renderer is created with Unicode enabled, so Croatian letters in labels such as
        ' "Šifra" are embedded correctly.
        If file_format = 0 Then
            'create a renderer for the MigraDoc document.
            Dim pdfRenderer As New PdfDocumentRenderer(True) With {.Document = builder}

            ' Layout and render document to PDF
            pdfRenderer.RenderDocument()

            ' Save the document...
            pdfRenderer.Save(_filename)
        Else
            ' RTF rendering writes straight to _filename; the third argument, the working
            ' directory, is left as Nothing.
            Dim rtfRenderer As New RtfDocumentRenderer

            rtfRenderer.Render(builder, _filename, Nothing)
        End If

        ' Runs only after a successful render, because failures above either exit the method or
        ' throw.
        OtvoriDatoteku(_filename)

    End Function

End Class
