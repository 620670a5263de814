' Builds a daily sales report as a PDF or RTF file. Page format and orientation come from the
' supplied printer settings, fonts and colors from the bPredlozakFaktura template, and the data
' from _TablaProdaja. The steps run in a fixed order: styles are defined, FakturaHeader's result
' sets the section's top margin, an optional chart image goes under the header, and then come a
' title with the _DatumOd to _DatumDo range and a two-column date and sales table ending in total,
' MAX, MIN and AVG rows. Sortiranje, IndexSortiranja and SortAsc choose the row order, and any
' existing target file is deleted before rendering.
Imports System.ComponentModel
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' A file_format of 0 renders a PDF and any other value renders RTF. If an existing file at
    ''' _filename cannot be deleted, the error is shown and the function returns Nothing, which for
    ''' Byte is 0, before anything is rendered.
    ''' </summary>
    Public Function ExportProdajaDaniPDF(_filename As String, file_format As Integer, ByVal _postavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal imgGraf As Drawing.Image) As Byte

        ' Column cursor for the row being filled. It starts at 0 as the Integer default and is set
        ' back to 0 before each detail and summary row.
        Dim index_red As Integer

        Dim oDoc As New MigraDoc.DocumentObjectModel.Document
        oDoc.Info.Author = "inFarkturiranje"
        oDoc.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.vendor.example"


        ' Only the orientation flag is set here. The page dimensions are assigned separately below
        ' from the chosen format.
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            oDoc.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            oDoc.DefaultPageSetup.Orientation = Orientation.Portrait
        End If
        Dim Width_page As MigraDoc.DocumentObjectModel.Unit
        Dim Height_page As MigraDoc.DocumentObjectModel.Unit
        ' Maps the printer's paper kind to a MigraDoc page format. Kinds with an empty arm, and
        ' kinds not listed at all, leave PageFormat at whatever DefaultPageSetup already holds, so
        ' both behave the same.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Extra, Drawing.Printing.PaperKind.A4Transverse, Drawing.Printing.PaperKind.A4Plus, Drawing.Printing.PaperKind.A4Rotated
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4
            Case Drawing.Printing.PaperKind.A2
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2
            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3Transverse, Drawing.Printing.PaperKind.A3ExtraTransverse, Drawing.Printing.PaperKind.A3Rotated
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3
            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Transverse, Drawing.Printing.PaperKind.A5Extra, Drawing.Printing.PaperKind.A5Rotated
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5
            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6
            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Transverse, Drawing.Printing.PaperKind.B5Extra, Drawing.Printing.PaperKind.B5JisRotated
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterExtra, Drawing.Printing.PaperKind.LetterTransverse, Drawing.Printing.PaperKind.LetterExtraTransverse, Drawing.Printing.PaperKind.LetterPlus, Drawing.Printing.PaperKind.LetterRotated
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17
                oDoc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.P11x17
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
        ' Fills both Units with the format's portrait size, for example 210 by 297 mm for A4. They
        ' are then assigned explicitly so PageWidth and PageHeight match the format picked above.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(oDoc.DefaultPageSetup.PageFormat, Width_page, Height_page)

        oDoc.DefaultPageSetup.PageHeight = Height_page
        oDoc.DefaultPageSetup.PageWidth = Width_page
        ' Each template System.Drawing font is turned into a MigraDoc font by copying name, size
        ' and style flags one at a time. The color comes from a separate template color, passed
        ' with alpha first.
        Dim FontNormalDodatno As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        FontNormalDodatno.Bold = bPredlozakFaktura.FakturaFontV.Bold
        FontNormalDodatno.Underline = bPredlozakFaktura.FakturaFontV.Underline
        FontNormalDodatno.Italic = bPredlozakFaktura.FakturaFontV.Italic
        FontNormalDodatno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim FontNormal As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        FontNormal.Bold = bPredlozakFaktura.FakturaFontM.Bold
        FontNormal.Underline = bPredlozakFaktura.FakturaFontM.Underline
        FontNormal.Italic = bPredlozakFaktura.FakturaFontM.Italic
        FontNormal.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim FontDodatno As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        FontDodatno.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        FontDodatno.Underline = bPredlozakFaktura.FakturaFontDodatno.Underline
        FontDodatno.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        FontDodatno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        ' Bold variant of the FakturaFontM font, used as the base for the summary-row font.
        Dim FontBoldBase As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        FontBoldBase.Bold = True
        FontBoldBase.Underline = bPredlozakFaktura.FakturaFontM.Underline
        FontBoldBase.Italic = bPredlozakFaktura.FakturaFontM.Italic


        Dim FontBoldUkupno As MigraDoc.DocumentObjectModel.Font = FontBoldBase.Clone()

        ' The summary rows keep bold only when the template's FakturaUkupnoBold flag is set.
        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            FontBoldUkupno.Bold = False
        End If
        FontBoldBase.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)


        ' The title font is always bold, whatever the template's FakturaFontNaslov says about
        ' bold.
        Dim FontNaslov As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        FontNaslov.Bold = True
        FontNaslov.Underline = bPredlozakFaktura.FakturaFontNaslov.Underline
        FontNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        FontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)


        Dim FontFuter As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FontFuter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FontFuter.Underline = bPredlozakFaktura.FakturaFontF.Underline
        FontFuter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FontFuter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)
        ' Receives the header, content and footer fonts plus the printer settings, and runs before
        ' any section is added to the document.
        DefinirajStilove(oDoc, FontNormalDodatno, FontNormal, FontFuter, _postavkePrintera)
        Dim SirinaTable As Double
        ' In landscape the printed width runs along Height_page, so the width comes from the
        ' height minus the left and right margins. For example, a 210 mm portrait width with 25 mm
        ' margins leaves 160 mm, giving two 80 mm columns.
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            SirinaTable = Height_page.Millimeter - (oDoc.DefaultPageSetup.RightMargin.Millimeter + oDoc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            SirinaTable = Width_page.Millimeter - (oDoc.DefaultPageSetup.RightMargin.Millimeter + oDoc.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        oDoc.Info.Title = "Pregled prodaje po danima"
        oDoc.Info.Subject = "Pregled prodaje po danima"
        oDoc.Info.Author = "inFarkturiranje"

        ' Created with the content font, but switched to the header font before it is handed to
        ' FakturaHeader.
        Dim oMeasure As New TextMeasurement(FontNormal)
        ' Each of the two columns gets half the printable width.
        Dim SirinaTableColumn As Double = SirinaTable / 2
        Dim oSection As MigraDoc.DocumentObjectModel.Section = oDoc.AddSection

        With oMeasure
            .Font = FontNormalDodatno.Clone

            ' FakturaHeader gets the section, the measurer and the full width. Its returned value
            ' is read as millimetres and becomes the section's top margin, so body content starts
            ' that far down each page.
            Dim height As Double = FakturaHeader(oSection, oMeasure, SirinaTable)

            oSection.PageSetup.TopMargin = Unit.FromMillimeter(height)
            .Font = FontNaslov.Clone

            ' The chart is written to one fixed tmp.png under the internet cache folder, which is
            ' created first if it does not exist. Each export overwrites the previous image.
            If imgGraf Is Nothing = False Then
                If System.IO.Directory.Exists(DajInternetCache() & "/inFarkturiranje") = False Then
                    System.IO.Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
                End If
                imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", Imaging.ImageFormat.Png)
                Dim imageLOGO As MigraDoc.DocumentObjectModel.Shapes.Image
                ' MigraDoc keeps only the file path and reads the image when the document is
                ' rendered. The file must therefore stay in place until the renderer below has
                ' run.
                imageLOGO = oSection.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")
                imageLOGO.LockAspectRatio = True
                ' The width spans the whole table width, and the locked aspect ratio scales the
                ' height to match.
                imageLOGO.Width = Unit.FromMillimeter(SirinaTable)
            End If


            ' A two-line title whose second line shows the period with both dates as dd.MM.yyyy.
            Dim oParagraphNaziv As MigraDoc.DocumentObjectModel.Paragraph = oSection.AddParagraph("Pregled prodaje po danima" & vbNewLine & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
            oParagraphNaziv.Format.Font = FontNaslov.Clone
            oParagraphNaziv.Format.Alignment = ParagraphAlignment.Center
            oParagraphNaziv.Style = "Heading1"
            oParagraphNaziv.Format.SpaceBefore = Unit.FromCentimeter(1)
            oParagraphNaziv.Format.SpaceAfter = Unit.FromCentimeter(1)

            Dim oTabFaktura As MigraDoc.DocumentObjectModel.Tables.Table = oSection.AddTable
            oTabFaktura.Style = "Table"

            Dim oColumns As Columns = oTabFaktura.Columns
            With oTabFaktura
                Dim LastColumn As MigraDoc.DocumentObjectModel.Tables.Column
                ' LastColumn ends up referring to the second column, so only the sales column is
                ' right-aligned.
                LastColumn = oTabFaktura.AddColumn(Unit.FromMillimeter(SirinaTableColumn))
                LastColumn = oTabFaktura.AddColumn(Unit.FromMillimeter(SirinaTableColumn))
                LastColumn.Format.Alignment = ParagraphAlignment.Right
            End With
            Dim oRow As MigraDoc.DocumentObjectModel.Tables.Row = oTabFaktura.AddRow()
            oRow.Format.Font = FontNormal.Clone

            ' Header row: cell 0 holds the date caption and cell 1 the sales caption.
            oRow.Cells(index_red).AddParagraph("Datum")

            index_red += 1
            oRow.Cells(index_red).AddParagraph("Prodaja")
            index_red += 1

            ' At this point the table has 2 columns and 1 row, so both calls frame only the header
            ' row, above and below. Detail rows get their own bottom border inside the loop.
            oTabFaktura.SetEdge(0, 0, oTabFaktura.Columns.Count, oTabFaktura.Rows.Count, Edge.Top, BorderStyle.Single, Unit.FromPoint(1))
            oTabFaktura.SetEdge(0, 0, oTabFaktura.Columns.Count, oTabFaktura.Rows.Count, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(1))

            Dim _avg As Decimal
            Dim _max As Decimal
            Dim _min As Decimal
            Dim _suma As Decimal

            ' If no row passes the filter, Compute returns DBNull. Converting that to Decimal
            ' throws, so each catch leaves the value at 0.
            Try
                ' AVG counts zero sales but skips nulls. For sales of 0, 50 and 100 it gives 50,
                ' while MIN below gives 50, MAX 100 and SUM 150.
                _avg = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                _avg = 0
            End Try

            Try
                ' Zero sales are excluded from MAX and MIN, so a day with no sales never becomes
                ' the minimum.
                _max = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                _max = 0
            End Try

            Try
                _min = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                _min = 0
            End Try

            Try
                _suma = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                _suma = 0
            End Try

            ' Sorting applies only when Sortiranje is on. Index 0 sorts by date and 1 by sales,
            ' and any other index leaves _sort empty, giving the table's default order.
            Dim _sort As String = String.Empty
            If Me.Sortiranje Then
                Select Case Me.IndexSortiranja
                    Case 0
                        If Me.SortAsc Then
                            _sort = "datum"
                        Else
                            _sort = "datum DESC"
                        End If
                    Case 1
                        If Me.SortAsc Then
                            _sort = "prodaja"
                        Else
                            _sort = "prodaja DESC"
                        End If

                End Select
            End If

            ' The empty filter selects every row, ordered by _sort.
            Dim _row_tabele() As DataRow = _TablaProdaja.Select(String.Empty, _sort)


            For _b As Integer = 0 To _row_tabele.Length - 1
                index_red = 0
                Dim dr_rekl As DataRow = _row_tabele(_b)

                Dim oRowDetail As MigraDoc.DocumentObjectModel.Tables.Row = oTabFaktura.AddRow
                oRowDetail.Format.Font = FontNormal.Clone

                ' Each detail row shows the date as dd.MM.yyyy in the first cell.
                oRowDetail.Cells(index_red).AddParagraph(Format(_row_tabele(_b).Item("datum"), "dd.MM.yyyy"))
                index_red += 1

                ' A null sales value leaves the cell empty. Any other value is formatted with two
                ' decimals.
                oRowDetail.Cells(index_red).AddParagraph(If(IsDBNull(_row_tabele(_b).Item("prodaja")), String.Empty, FormatNumber(_row_tabele(_b).Item("prodaja"), 2)))
                ' Each detail row gets a bottom border, separating the days from each other.
                oRowDetail.Borders.Bottom.Visible = True
            Next

            'ispis totala

            index_red = 0
            ' The four summary rows use the aggregates computed over the whole table before the
            ' loop, not values gathered while writing rows. They share the summary font and get no
            ' borders of their own.
            Dim oRowUkupno As MigraDoc.DocumentObjectModel.Tables.Row = oTabFaktura.AddRow
            oRowUkupno.Format.Font = FontBoldUkupno.Clone

            oRowUkupno.Cells(index_red).AddParagraph("UKUPNO")
            index_red += 1

            oRowUkupno.Cells(index_red).AddParagraph(FormatNumber(_suma, 2))


            index_red = 0
            Dim oRowUkupnoMAX As MigraDoc.DocumentObjectModel.Tables.Row = oTabFaktura.AddRow
            oRowUkupnoMAX.Format.Font = FontBoldUkupno.Clone

            oRowUkupnoMAX.Cells(index_red).AddParagraph("MAX")
            index_red += 1

            oRowUkupnoMAX.Cells(index_red).AddParagraph(FormatNumber(_max, 2))


            index_red = 0
            Dim oRowUkupnoMIN As MigraDoc.DocumentObjectModel.Tables.Row = oTabFaktura.AddRow
            oRowUkupnoMIN.Format.Font = FontBoldUkupno.Clone

            oRowUkupnoMIN.Cells(index_red).AddParagraph("MIN")
            index_red += 1

            oRowUkupnoMIN.Cells(index_red).AddParagraph(FormatNumber(_min, 2))

            index_red = 0
            Dim oRowUkupnoAVG As MigraDoc.DocumentObjectModel.Tables.Row = oTabFaktura.AddRow
            oRowUkupnoAVG.Format.Font = FontBoldUkupno.Clone

            oRowUkupnoAVG.Cells(index_red).AddParagraph("AVG")
            index_red += 1

            oRowUkupnoAVG.Cells(index_red).AddParagraph(FormatNumber(_avg, 2))


        End With

        index_red = 0

        ' An existing file is removed first. If deletion fails, the message is shown and nothing
        ' is rendered or opened.
        If System.IO.File.Exists(_filename) = True Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Return Nothing
            End Try
        End If
        If file_format = 0 Then

            ' The true argument makes the PDF renderer use Unicode text encoding. RenderDocument
            ' lays out the document before Save writes it.
            Dim oPdfRdr As MigraDoc.Rendering.PdfDocumentRenderer = New MigraDoc.Rendering.PdfDocumentRenderer(True)
            oPdfRdr.Document = oDoc
            oPdfRdr.RenderDocument()
            oPdfRdr.Save(_filename)
        Else
            Dim _rtf As New MigraDoc.RtfRendering.RtfDocumentRenderer
            ' The RTF renderer writes straight to _filename in a single call.
            _rtf.Render(oDoc, _filename, Nothing)
        End If

        ' OtvoriDatoteku is handed the path only after either renderer has written the file.
        OtvoriDatoteku(_filename)

    End Function

End Class
