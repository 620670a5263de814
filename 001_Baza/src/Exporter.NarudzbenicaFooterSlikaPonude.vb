' Builds two parts of the PDF export with MigraDoc: the order footer and the item pictures for a
' quote. NarudzbenicaFooter lays out a one-row, three-column table inside a frame fixed to the
' page bottom. It puts footer text in one outer column and a logo in another, then returns how
' much height the footer takes. DodajSlikuUCelijuPonuda decodes an item picture, can shrink it
' onto a square canvas, saves it as a PNG and places it in a table cell. Both read layout settings
' from the template objects and bOpcijeLokalno. The footer caches the logo's natural size in
' _AutoImageWidth and _AutoImageHeight across calls.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports PdfSharp.Drawing
Imports System.Drawing.Printing
Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns, in millimetres, the footer frame height plus the section's footer distance.
    ''' sirinamargine is the usable width in millimetres, and every column width below is a share of
    ''' it.
    ''' </summary>
    Private Function NarudzbenicaFooter(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double, PDFFontF As Font) As Double
        Dim msgFooterValjaNe As String
        Dim FontHeightMM, FontHeightMM1, FontHeightMM2 As Double
        Dim pp As Paragraph
        ' The frame is pinned to the bottom of the page and starts at the left margin.
        ' WrapStyle.None keeps body text from flowing around it.
        Dim pdfokvirFooter As Shapes.TextFrame = sekcija.Footers.Primary.AddTextFrame
        pdfokvirFooter.RelativeVertical = Shapes.RelativeVertical.Page
        pdfokvirFooter.RelativeHorizontal = Shapes.RelativeHorizontal.Margin
        pdfokvirFooter.Top = Shapes.ShapePosition.Bottom
        pdfokvirFooter.Left = Shapes.ShapePosition.Left
        pdfokvirFooter.WrapFormat.Style = Shapes.WrapStyle.None
        pdfokvirFooter.Width = Unit.FromMillimeter(sirinamargine)

        ' The measurer must use the footer font, or the text heights that size the row will not
        ' match the printed text.
        mjerac.Font = PDFFontF.Clone
        pdfokvirFooter.MarginTop = Unit.FromCentimeter(0)

        ' The optional page counter is a paragraph above the table, in the form "<word> n/m". Its
        ' extra line height is added to the frame height at the end.
        If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
            pp = pdfokvirFooter.AddParagraph()
            pp.AddText($"{bTrenutniJezik.Stranica} ")
            pp.AddPageField()
            pp.AddText("/")
            pp.AddSectionPagesField()
            pp.Format.Font = PDFFontF.Clone
        End If

        ' Zero padding makes a cell's height equal to the measured text height, with no extra
        ' space.
        Dim tab = pdfokvirFooter.AddTable()
        tab.TopPadding = Unit.FromPoint(0)
        tab.BottomPadding = Unit.FromPoint(0)
        tab.RightPadding = Unit.FromPoint(0)
        tab.LeftPadding = Unit.FromPoint(0)
        mjerac.Font = PDFFontF.Clone
        tab.Format.Font = PDFFontF.Clone

        ' Each column starts at one third of the width, and the final widths are set once the logo
        ' is known.
        Dim tabSirinaStupca As Double = sirinamargine / 3
        tab.AddColumn(Unit.FromMillimeter(tabSirinaStupca))
        tab.AddColumn(Unit.FromMillimeter(tabSirinaStupca))
        tab.AddColumn(Unit.FromMillimeter(tabSirinaStupca))
        Dim row = tab.AddRow
        ' With an Exactly height rule the row is never sized by its content, so every height below
        ' has to be set by hand.
        row.HeightRule = RowHeightRule.Exactly
        msgFooterValjaNe = DajFooterStringNarudzbenica()
        ' An empty footer becomes two spaces so it still measures one line of height. imaTekst
        ' tells real text from this placeholder.
        Dim imaTekst As Boolean = msgFooterValjaNe.Length > 0
        If msgFooterValjaNe.Length = 0 Then
            msgFooterValjaNe = "  "
        End If
        Dim liV, liL As Integer
        FontHeightMM = mjerac.MeasureString(msgFooterValjaNe, UnitType.Millimeter).Height
        ' liV is the text column and liL the logo column. Alignment 0 or 1 puts the text in column
        ' 0 and the logo in column 2, and 2 swaps them. Any other value leaves both at column 0.
        Select Case bPredlozakNarudzbenica.NarudzbenicaFooterAlajn
            Case 0, 1
                liV = 0
                liL = 2
            Case 2
                liV = 2
                liL = 0
        End Select


        ' The placeholder adds no paragraph, but its measured height still sets the smallest row
        ' height.
        If imaTekst Then
            pp = row.Cells(liV).AddParagraph(msgFooterValjaNe)
            Select Case bPredlozakNarudzbenica.NarudzbenicaFooterAlajn
                Case 0
                    pp.Format.Alignment = ParagraphAlignment.Left
                Case 1
                    pp.Format.Alignment = ParagraphAlignment.Center
                Case 2
                    pp.Format.Alignment = ParagraphAlignment.Right
            End Select
            ' The extra text goes in the same cell under the footer text, so its height is added
            ' to FontHeightMM.
            If bPredlozakNarudzbenica.NarudzbenicaFooterDodatniTekst.Length > 0 Then
                FontHeightMM1 = mjerac.MeasureString(bPredlozakNarudzbenica.NarudzbenicaFooterDodatniTekst, UnitType.Millimeter).Height
                FontHeightMM += FontHeightMM1
                pp = row.Cells(liV).AddParagraph(bPredlozakNarudzbenica.NarudzbenicaFooterDodatniTekst)
                Select Case bPredlozakNarudzbenica.NarudzbenicaFooterDodatniTekstAlajn
                    Case 0
                        pp.Format.Alignment = ParagraphAlignment.Left
                    Case 1
                        pp.Format.Alignment = ParagraphAlignment.Center
                    Case 2
                        pp.Format.Alignment = ParagraphAlignment.Right
                End Select
            End If
        End If
        tab.Columns(liV).Width = Unit.FromMillimeter(FontHeightMM2 + FontHeightMM2 * 0.1)
        ' When the logo shares the row with text it keeps the column opposite the text. With no
        ' text, NarudzbenicaFooterLogo picks the column: 0 gives column 2, 1 the middle column and
        ' 2 column 0.
        If bPredlozakNarudzbenica.NarudzbenicaLOGO_DOLE Then
            'Logo footer na narudzbenici
            If Not imaTekst Then
                Select Case bPredlozakNarudzbenica.NarudzbenicaFooterLogo
                    Case 0
                        liL = 2
                    Case 1
                        liL = 1
                    Case 2
                        liL = 0
                End Select
            End If

            ' A missing logo file leaves the logo column at zero width, so the text column takes
            ' the full width.
            If IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.LogoDolePathString)) Then
                Dim l = row.Cells(liL).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.LogoDolePathString))
                ' With the template size, the logo column takes the logo's width. The row grows
                ' only when the logo, converted from cm to mm, is taller than the text.
                If bPredlozakNarudzbenica.NarudzbenicaDoleAutoLogoSize Then
                    l.SetValue("Height", Unit.FromCentimeter(CDbl(bPredlozakNarudzbenica.NarudzbenicaLogoDoleVisina)))
                    l.SetValue("Width", Unit.FromCentimeter(CDbl(bPredlozakNarudzbenica.NarudzbenicaLogoDoleSirina)))
                    tab.Columns(liL).Width = l.Width
                    If Unit.FromCentimeter(bPredlozakNarudzbenica.NarudzbenicaLogoDoleVisina).Millimeter > FontHeightMM Then
                        row.Height = Unit.FromCentimeter(CDbl(bPredlozakNarudzbenica.NarudzbenicaLogoDoleVisina))
                    End If

                Else

                    ' The natural size is read from the file only while the cached width is 0.
                    ' Later calls reuse it, even if the logo file changes. PDFsharp gives the size
                    ' in points, which is converted to millimetres.
                    If _AutoImageWidth = 0 Then
                        Dim img = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.LogoDolePathString))
                        _AutoImageWidth = XUnit.FromPoint(img.Size.Width).Millimeter
                        _AutoImageHeight = XUnit.FromPoint(img.Size.Height).Millimeter
                        img.Dispose()
                    End If
                    tab.Columns(liL).Width = Unit.FromMillimeter(_AutoImageWidth)
                    Select Case bPredlozakNarudzbenica.NarudzbenicaFooterLogo
                        Case 0, 1
                            tab.Columns(liL).Format.Alignment = ParagraphAlignment.Left
                            l.Left = Unit.FromMillimeter(0)
                        Case 2
                            tab.Columns(liL).Format.Alignment = ParagraphAlignment.Right
                    End Select
                    ' The row is raised to the logo's natural height when that is taller than the
                    ' text.
                    If _AutoImageHeight > FontHeightMM Then row.Height = Unit.FromMillimeter(_AutoImageHeight)
                End If
            Else
                tab.Columns(liL).Width = Unit.FromMillimeter(0)
            End If
        Else
            tab.Columns(liL).Width = Unit.FromMillimeter(0)
        End If
        ' The text column takes whatever the logo leaves. For example, a 170 mm width with a 40 mm
        ' logo gives 130 mm.
        tab.Columns(liV).Width = Unit.FromMillimeter(sirinamargine - tab.Columns(liL).Width.Millimeter)
        If row.Height.Millimeter < FontHeightMM Then
            row.Height = Unit.FromMillimeter(FontHeightMM)
        End If
        ' After the step above, the text and logo columns fill the width, so the middle column
        ' gets the remainder: 170 − (40 + 130) = 0.
        If imaTekst Then
            tab.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (tab.Columns(liL).Width.Millimeter + tab.Columns(liV).Width.Millimeter))
        Else

            ' Without text, the row height is taken from the logo alone, plus 0.2 mm. The template
            ' height is in cm, hence × 10.
            If bPredlozakNarudzbenica.NarudzbenicaLOGO_DOLE Then
                row.Cells(liL).VerticalAlignment = VerticalAlignment.Center
                If bPredlozakNarudzbenica.NarudzbenicaDoleAutoLogoSize Then
                    row.Height = Unit.FromMillimeter(CDbl(bPredlozakNarudzbenica.NarudzbenicaLogoDoleVisina * 10) + 0.2)
                Else
                    row.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
                End If

                ' Case 1 centres the logo in the middle column by splitting the rest evenly. With
                ' 170 mm and a 40 mm logo, columns 0 and 2 each get 85 − 20 = 65 mm. Cases 0 and 2
                ' give all the free width to one neighbour of the logo column.
                Select Case bPredlozakNarudzbenica.NarudzbenicaFooterLogo

                    Case 1
                        tab.Columns(0).Width = Unit.FromMillimeter(sirinamargine / 2 - (tab.Columns(liL).Width.Millimeter / 2))
                        tab.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tab.Columns(liL).Width.Millimeter - tab.Columns(0).Width.Millimeter)
                    Case 0
                        tab.Columns(0).Width = Unit.FromMillimeter(0)
                        tab.Columns(1).Width = Unit.FromMillimeter(sirinamargine - tab.Columns(liL).Width.Millimeter)
                    Case 2
                        tab.Columns(1).Width = Unit.FromMillimeter(0)
                        tab.Columns(2).Width = Unit.FromMillimeter(sirinamargine - (tab.Columns(liL).Width.Millimeter))
                End Select
            End If
        End If

        ' Draws a top border over all three columns of the single row, using the template's line
        ' width in points and its ARGB colour.
        If bPredlozakNarudzbenica.NarudzbenicaFooterLinijaIznad Then
            tab.SetEdge(0, 0, 3, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(bPredlozakNarudzbenica.NarudzbenicaFooterLinijaIznadWidth), New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaFooterLinijaIznadBoja.A, bPredlozakNarudzbenica.NarudzbenicaFooterLinijaIznadBoja.R, bPredlozakNarudzbenica.NarudzbenicaFooterLinijaIznadBoja.G, bPredlozakNarudzbenica.NarudzbenicaFooterLinijaIznadBoja.B))
        End If
        ' When the page counter is on, the frame also needs one line of the footer font, measured
        ' with "A".
        If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
            pdfokvirFooter.Height = Unit.FromMillimeter(row.Height.Millimeter + mjerac.MeasureString("A", UnitType.Millimeter).Height)
        Else
            pdfokvirFooter.Height = Unit.FromMillimeter(row.Height.Millimeter)
        End If
        ' Adding FooterDistance gives the full distance the footer takes up from the bottom edge
        ' of the page.
        Return pdfokvirFooter.Height.Millimeter + sekcija.Document.DefaultPageSetup.FooterDistance.Millimeter
    End Function
    ''' <summary>
    ''' Returns the default Byte value, 0, because the function name is never assigned. The cell
    ''' keeps only the PNG's path, so the file must still exist when the document is rendered.
    ''' </summary>
    Private Function DodajSlikuUCelijuPonuda(cell As Cell, redak As DataRow) As Byte
        ' The picture comes base64-encoded in the row's "Slika" column.
        Dim slik As System.Drawing.Image = System.Drawing.Image.FromStream(New IO.MemoryStream(Convert.FromBase64String(redak("Slika").ToString)))
        Dim rectSize As Rectangle = PrinterUnitConvert.Convert(New Rectangle(0, 0, slik.Width, slik.Height), _
                                           PrinterUnit.Display, _
                                           PrinterUnit.TenthsOfAMillimeter)
        ' Display units are hundredths of an inch, so rectSize.Width / 10 is the width in mm if
        ' each pixel counts as 0.01 in. odnos is then pixels per mm. For example, 400 px becomes
        ' 1016 tenths, which is 101.6 mm, so odnos ≈ 3.94.
        Dim odnos As Double = slik.Width / (rectSize.Width / 10)
        ' An existing file for the article is deleted so the picture can be rewritten. Otherwise
        ' the Slike folder is created if needed.
        If IO.File.Exists($"{bOpcijeLokalno.DatabaseTvrtkaDirectory}/Slike/{redak("IDArtikal").ToString}.png") Then
            IO.File.Delete($"{bOpcijeLokalno.DatabaseTvrtkaDirectory}/Slike/{redak("IDArtikal").ToString}.png")
        Else
            If Not IO.Directory.Exists($"{bOpcijeLokalno.DatabaseTvrtkaDirectory}/Slike") Then
                IO.Directory.CreateDirectory($"{bOpcijeLokalno.DatabaseTvrtkaDirectory}/Slike")
            End If
        End If
        ' Mode 0 bakes the size into the bitmap itself. Modes 1 and 2 save the picture as it is
        ' and size it on the MigraDoc image instead.
        If bPredlozakPonuda.PonudaArtikliSlikaAutoSize = 0 Then
            slik.Dispose()
            slik = System.Drawing.Image.FromStream(New IO.MemoryStream(Convert.FromBase64String(redak("Slika").ToString)))

            'NOVI SMALL
            Dim imageheightInPixel As Single
            Dim imageWidthInPix As Single
            ' Converts the pixel size using the image's DPI over odnos × 10. CInt rounds each
            ' result to a whole number.
            imageheightInPixel = CInt(slik.Height * slik.VerticalResolution / (odnos * 10))
            imageWidthInPix = CInt(slik.Width * slik.HorizontalResolution / (odnos * 10))

            ' Each step takes off 1/1000 of the starting size from both sides, which keeps the
            ' aspect ratio. The height is fitted first, then the width if it is still too wide.
            Dim OneMMsmanjivanje As Single = (imageheightInPixel / 1000)
            Dim OneMMsmanjivanje1 As Single = (imageWidthInPix / 1000)
            While imageheightInPixel > CSng(bPredlozakPonuda.PonudaArtikliSlikaVisina * 10 * odnos)
                imageheightInPixel -= OneMMsmanjivanje
                imageWidthInPix -= OneMMsmanjivanje1
            End While
            If imageWidthInPix > CSng(bPredlozakPonuda.PonudaArtikliSlikaVisina * 10 * odnos) Then
                While imageWidthInPix > CSng(bPredlozakPonuda.PonudaArtikliSlikaVisina * 10 * odnos)
                    imageheightInPixel -= OneMMsmanjivanje
                    imageWidthInPix -= OneMMsmanjivanje1
                End While
            End If

            ' Square canvas whose side is PonudaArtikliSlikaVisina × 10 × odnos pixels. For
            ' example, 3 cm with an odnos of 3.94 gives 118 px. The picture is drawn at the
            ' top-left corner, scaled to the computed width and height.
            Dim bm As New Bitmap(CInt(bPredlozakPonuda.PonudaArtikliSlikaVisina * 10 * odnos), CInt(bPredlozakPonuda.PonudaArtikliSlikaVisina * 10 * odnos))

            Dim g As Graphics = Graphics.FromImage(bm)

            g.DrawImage(slik, 0.0F, 0.0F, imageWidthInPix, imageheightInPixel)
            g.Dispose()

            slik.Dispose()
            slik = bm
            'NOVI SMALL
        End If

        ' The PNG is saved under the article's ID, so the same article always maps to the same
        ' file.
        slik.Save($"{bOpcijeLokalno.DatabaseTvrtkaDirectory}/Slike/{redak("IDArtikal").ToString}.png", System.Drawing.Imaging.ImageFormat.Png)
        Dim slikica As MigraDoc.DocumentObjectModel.Shapes.Image = cell.AddImage($"{bOpcijeLokalno.DatabaseTvrtkaDirectory}/Slike/{redak("IDArtikal").ToString}.png")

        ' For mode 1, slik is still the original decoded picture. Its longer side is set to
        ' PonudaArtikliSlikaVisina cm, and the locked aspect ratio scales the other side.
        Select Case bPredlozakPonuda.PonudaArtikliSlikaAutoSize
            Case 1
                slikica.LockAspectRatio = True
                If slik.Height > slik.Width Then
                    slikica.Height = Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliSlikaVisina)
                Else
                    slikica.Width = Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliSlikaVisina)
                End If

            Case 2
                ' Mode 2 forces a square of the template size whatever the picture's shape.
                slikica.Height = Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliSlikaVisina)
                slikica.Width = Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliSlikaVisina)

            Case 0

        End Select

        ' The image is placed relative to the cell's column and paragraph. WrapStyle.Through lets
        ' cell text run over it.
        slikica.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Column
        slikica.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
        slikica.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.Through

        slik.Dispose()
        ' Returns 0, because the function name is never assigned a value.
        Return DodajSlikuUCelijuPonuda
    End Function
End Class
