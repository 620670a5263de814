' Builds a report of article purchase amounts as a MigraDoc document, writes it to a PDF or RTF
' file, and then passes the path to OtvoriDatoteku. Page orientation and paper format come from
' the printer settings. Fonts and colours come from bPredlozakFaktura, and shared styles from
' DefinirajStilove. FakturaHeader adds the header and returns its height, which becomes the
' section's top margin. An optional chart image goes first, then a title with the
' _DatumOd–_DatumDo period. Last comes a three-column table of _TablaProdaja rows, optionally
' sorted, followed by total, max, min and average rows.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.RtfRendering

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable '//potrebno za implementira

#Region "Export"
    ''' <summary>
    ''' file_format 0 produces PDF and any other value produces RTF. If an existing file at
    ''' _filename cannot be deleted, the error message is shown and the method exits without writing
    ''' anything.
    ''' </summary>
    Public Function ExportNabavaArtikliIznosPDF(ByVal _filename As String, ByVal file_format As Integer, ByVal _postavkePrintera As PrinterSettings, ByVal imgGraf As System.Drawing.Image) As Byte
        ' Column index shared by the header row, each data row and the summary rows. It starts at
        ' 0 because Integer defaults to zero, and the header row relies on that.
        Dim br As Integer

        Dim doc As New Document
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.product.example"


        '//provjera postavki printera
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            doc.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        Dim print_height As Unit
        Dim print_width As Unit

        Dim print_format As PaperKind

        print_format = _postavkePrintera.DefaultPageSettings.PaperSize.Kind

        ' Maps the printer's paper kind to a MigraDoc PageFormat. Rotated and transverse variants
        ' map to their base format because orientation was already set separately. Kinds with
        ' empty branches, and kinds not listed, leave the PageFormat the document already has.
        Select Case print_format
            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2
                doc.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A6


            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.B5


            Case PaperKind.Ledger
                doc.DefaultPageSetup.PageFormat = PageFormat.Ledger


            Case PaperKind.Legal, PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Legal


            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.Letter


            Case PaperKind.Standard11x17
                doc.DefaultPageSetup.PageFormat = PageFormat.P11x17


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

        ' Fills print_width and print_height with the size of the chosen format. They are then set
        ' explicitly on the default page setup and reused below to work out the usable width.
        PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, print_width, print_height)
        doc.DefaultPageSetup.PageHeight = print_height
        doc.DefaultPageSetup.PageWidth = print_width

        ' Each report font is built from the template font's name, size and style, with its colour
        ' taken from a separate template colour. Values use the header colour, and main text uses
        ' the content colour.
        Dim FakturaFontValues As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        FakturaFontValues.Bold = bPredlozakFaktura.FakturaFontV.Bold
        FakturaFontValues.Underline = bPredlozakFaktura.FakturaFontV.Underline
        FakturaFontValues.Italic = bPredlozakFaktura.FakturaFontV.Italic
        FakturaFontValues.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim FakturaFontMain As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        FakturaFontMain.Bold = bPredlozakFaktura.FakturaFontM.Bold
        FakturaFontMain.Underline = bPredlozakFaktura.FakturaFontM.Underline
        FakturaFontMain.Italic = bPredlozakFaktura.FakturaFontM.Italic
        FakturaFontMain.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim FakturaFontAdditional As New Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        FakturaFontAdditional.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        FakturaFontAdditional.Underline = bPredlozakFaktura.FakturaFontDodatno.Underline
        FakturaFontAdditional.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        FakturaFontAdditional.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        Dim FakturaFontUkupno As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        ' The summary font is always bold at this point. The template flag FakturaUkupnoBold can
        ' only switch bold off, on the copy made next.
        FakturaFontUkupno.Bold = True 'zadane postavke jer se ispisuju ukupi cijene
        FakturaFontUkupno.Underline = bPredlozakFaktura.FakturaFontM.Underline
        FakturaFontUkupno.Italic = bPredlozakFaktura.FakturaFontM.Italic

        ' The clone is taken before the content colour is assigned below. So the summary rows,
        ' which use this copy, do not receive that colour.
        Dim FakturaFontUkupnoBoldCopy As MigraDoc.DocumentObjectModel.Font = FakturaFontUkupno.Clone
        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            FakturaFontUkupnoBoldCopy.Bold = False
        End If

        FakturaFontUkupno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim FakturaFontNaslov As New Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        FakturaFontNaslov.Bold = True
        FakturaFontNaslov.Underline = bPredlozakFaktura.FakturaFontNaslov.Underline
        FakturaFontNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        FakturaFontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim FakturaFontFooter As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FakturaFontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FakturaFontFooter.Underline = bPredlozakFaktura.FakturaFontF.Underline
        FakturaFontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FakturaFontFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        'definiranje stilova
        Call DefinirajStilove(doc, FakturaFontValues, FakturaFontMain, FakturaFontFooter, _postavkePrintera)

        ' Despite its name, this holds the usable width in millimetres: the page side that runs
        ' horizontally, minus the left and right margins. For example, on A4 (210 x 297 mm) with
        ' margins totalling 50 mm, portrait gives 160 mm and landscape gives 247 mm.
        Dim iPrintHeight As Double
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            iPrintHeight = print_height.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            iPrintHeight = print_width.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        doc.Info.Title = "Pregled iznosa nabave artikala"
        doc.Info.Subject = "Pregled iznosa nabave artikala"
        doc.Info.Author = "inFarkturiranje"

        Dim tMesureString As New TextMeasurement(FakturaFontMain)
        ' Three equal columns share the full usable width; with 160 mm, each column is about 53.33
        ' mm.
        Dim iFakturaColumn As Double = iPrintHeight / 3

        Dim sct As Section = doc.AddSection()

        tMesureString.Font = FakturaFontValues.Clone
        ' FakturaHeader receives the measurer set to the values font and returns a height that is
        ' treated as millimetres. Using it as the top margin keeps the body from starting under
        ' the header.
        Dim iHeader As Double = FakturaHeader(sct, tMesureString, iPrintHeight)

        '//prilagodba margine prilikom ispisa
        sct.PageSetup.TopMargin = Unit.FromMillimeter(iHeader)

        tMesureString.Font = FakturaFontNaslov.Clone

        '//dodati graf na vrh documenta
        If imgGraf IsNot Nothing Then
            ' The chart is saved to one fixed tmp.png under the internet cache folder, so each
            ' export overwrites the previous image. MigraDoc reads the image by path when
            ' rendering, so the file must still exist at that point.
            If Not Directory.Exists(DajInternetCache() & "/inFarkturiranje") Then
                Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
            End If
            imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", System.Drawing.Imaging.ImageFormat.Png)
            Dim img As Image = sct.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")

            ' With the aspect ratio locked, setting only the width scales the height, and the
            ' chart spans the full usable width.
            img.LockAspectRatio = True
            img.Width = Unit.FromMillimeter(iPrintHeight)
        End If

        ' The report title and both period dates are formatted as dd.MM.yyyy.
        Dim p As Paragraph = sct.AddParagraph("Pregled iznosa nabave artikala" & vbNewLine & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
        '//naslov dokumenta
        p.Format.Font = FakturaFontNaslov.Clone
        p.Format.Alignment = ParagraphAlignment.Center
        p.Style = "Heading1"
        p.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1) ' "1cm"
        p.Format.SpaceAfter = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1) ' "1cm"

        Dim tbl As MigraDoc.DocumentObjectModel.Tables.Table = sct.AddTable()
        tbl.Style = "Table"
        Dim tCol5 As MigraDoc.DocumentObjectModel.Tables.Column = tbl.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(iFakturaColumn))
        Dim tCol6 As MigraDoc.DocumentObjectModel.Tables.Column = tbl.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(iFakturaColumn))
        Dim tCol7 As MigraDoc.DocumentObjectModel.Tables.Column = tbl.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(iFakturaColumn))

        '//poravnanje teksta u trećem stupcu
        tCol7.Format.Alignment = ParagraphAlignment.Right

        Dim rtable_row As MigraDoc.DocumentObjectModel.Tables.Row

        '//FONT STAVKE
        rtable_row = tbl.AddRow()
        rtable_row.Format.Font = FakturaFontMain.Clone

        rtable_row.Cells(br).AddParagraph("Šifra")
        br += 1
        rtable_row.Cells(br).AddParagraph("Naziv")
        br += 1
        rtable_row.Cells(br).AddParagraph("Iznos")


        ' At this point the table holds only the header row. These top and bottom borders
        ' therefore frame just the column headings.
        tbl.SetEdge(0, 0, tbl.Columns.Count, tbl.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
        tbl.SetEdge(0, 0, tbl.Columns.Count, tbl.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)

        Dim avg, max, min As Decimal
        Dim sum As Decimal
        ' Each aggregate ignores null and zero amounts. When no row matches, Compute returns
        ' DBNull, CDec throws, and the value falls back to 0. Excluding zeros changes the average:
        ' amounts 10, 0 and 20 give an average of 15, not 10.
        Try
            avg = CDec(_TablaProdaja.Compute("AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
        Catch ex As Exception
            avg = 0
        End Try

        Try
            max = CDec(_TablaProdaja.Compute("MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
        Catch ex As Exception
            max = 0
        End Try

        Try
            min = CDec(_TablaProdaja.Compute("MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
        Catch ex As Exception
            min = 0
        End Try

        Try
            sum = CDec(_TablaProdaja.Compute("SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
        Catch ex As Exception
            sum = 0
        End Try

        '//sortiranje
        Dim strSort As String = String.Empty

        ' Sort index 0, 1 and 2 select the sifra, naziv and nabava columns, with SortAsc choosing
        ' the direction. Any other index, or sorting switched off, leaves strSort empty, and the
        ' rows then come back in the table's own order.
        If Me.Sortiranje = True Then
            Select Case Me.IndexSortiranja
                Case 0
                    If Me.SortAsc = True Then
                        strSort = "sifra"
                    Else
                        strSort = "sifra DESC"
                    End If
                Case 1
                    If Me.SortAsc = True Then
                        strSort = "naziv"
                    Else
                        strSort = "naziv DESC"
                    End If
                Case 2
                    If Me.SortAsc = True Then
                        strSort = "nabava"
                    Else
                        strSort = "nabava DESC"
                    End If
            End Select
        End If

        ' The empty filter returns every row. This includes null and zero amounts, which the
        ' aggregates above leave out.
        Dim tbr() As DataRow = Me._TablaProdaja.Select(String.Empty, strSort)

        For i As Integer = 0 To tbr.Length - 1
            ' The column index must be reset for each data row because the previous row left it at
            ' 2.
            br = 0

            Dim t_row As DataRow = tbr(i)
            Dim row As MigraDoc.DocumentObjectModel.Tables.Row = tbl.AddRow()
            row.Format.Font = FakturaFontMain.Clone

            row.Cells(br).AddParagraph(tbr(i).Item("sifra").ToString)
            br += 1
            row.Cells(br).AddParagraph(tbr(i).Item("naziv").ToString)
            br += 1
            ' The amount is written with two decimal places and rendered right-aligned by the
            ' third column's format.
            row.Cells(br).AddParagraph(FormatNumber(tbr(i).Item("nabava"), 2))
            ' Each data row gets its own bottom border, which separates the rows visually.
            row.Borders.Bottom.Visible = True
        Next


        ' Summary rows start at column 1. This puts the label under Naziv and the value under the
        ' right-aligned Iznos column, leaving the Šifra column empty.
        br = 1
        Dim rtable_rowp1 As MigraDoc.DocumentObjectModel.Tables.Row = tbl.AddRow
        rtable_rowp1.Format.Font = FakturaFontUkupnoBoldCopy.Clone
        rtable_rowp1.Cells(br).AddParagraph("UKUPNO")
        br += 1
        rtable_rowp1.Cells(br).AddParagraph(FormatNumber(sum, 2))

        br = 1
        Dim rtable_row1_1 As MigraDoc.DocumentObjectModel.Tables.Row = tbl.AddRow
        rtable_row1_1.Format.Font = FakturaFontUkupnoBoldCopy.Clone
        rtable_row1_1.Cells(br).AddParagraph("MAX")
        br += 1
        rtable_row1_1.Cells(br).AddParagraph(FormatNumber(max, 2))

        br = 1
        Dim rtable_row1_2 As MigraDoc.DocumentObjectModel.Tables.Row = tbl.AddRow
        rtable_row1_2.Format.Font = FakturaFontUkupnoBoldCopy.Clone
        rtable_row1_2.Cells(br).AddParagraph("MIN")
        br += 1
        rtable_row1_2.Cells(br).AddParagraph(FormatNumber(min, 2))

        br = 1
        Dim rtable_row1_3 As MigraDoc.DocumentObjectModel.Tables.Row = tbl.AddRow
        rtable_row1_3.Format.Font = FakturaFontUkupnoBoldCopy.Clone
        rtable_row1_3.Cells(br).AddParagraph("AVG")
        br += 1
        rtable_row1_3.Cells(br).AddParagraph(FormatNumber(avg, 2))

        br = 1

        ' Deleting first means a locked or read-only file stops the export here, with a message,
        ' before any rendering takes place.
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
        End If

        If file_format = 0 Then
            ' Passing True to the PDF renderer makes it embed fonts with Unicode encoding, so
            ' characters such as Š in the headings render correctly.
            Dim renderer As New MigraDoc.Rendering.PdfDocumentRenderer(True)
            renderer.Document = doc
            renderer.RenderDocument()

            '/save the document
            renderer.Save(_filename)
        Else
            Dim renderer As New RtfDocumentRenderer
            ' The RTF renderer writes straight to _filename. Nothing is passed as the working
            ' directory, which is used to resolve relative image paths.
            renderer.Render(doc, _filename, Nothing)
        End If


        ' OtvoriDatoteku is reached only after the chosen renderer has written the file.
        OtvoriDatoteku(_filename)
    End Function
#End Region

End Class
