' Builds the invoice page footer for a MigraDoc section and returns how much vertical space it
' takes, in millimetres. FakturaFooter anchors a text frame to the bottom of the margin area and
' can add a page-number line. It then lays out a one-row, three-column table holding the footer
' text, an extra text and an optional bottom logo. Column widths and row height come from the
' measured text and the logo size. The logo size read from file is cached in _AutoImageWidth and
' _AutoImageHeight on the instance, so later calls reuse the first measured size.
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.RtfRendering

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' sirinamargine is the usable width in millimetres. The result is the frame height plus the
    ''' page setup's footer distance.
    ''' </summary>
    Private Function FakturaFooter(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double, PDFFontF As Font) As Double
        ' TL is the column index that takes the text and TLL the one that takes the logo. Both
        ' start at 0, so an alignment value outside 0 to 2 leaves text and logo sharing column 0.
        Dim TL As Integer
        Dim TLL As Integer
        Dim TF = sekcija.Footers.Primary.AddTextFrame
        TF.RelativeVertical = RelativeVertical.Margin
        TF.RelativeHorizontal = RelativeHorizontal.Margin
        ' Top set to Bottom with a margin-relative position makes the frame sit on the bottom edge
        ' of the margin area rather than at the top of the footer.
        TF.Top = ShapePosition.Bottom
        TF.Left = ShapePosition.Left
        TF.WrapFormat.Style = WrapStyle.None
        TF.Width = Unit.FromMillimeter(sirinamargine)

        mjerac.Font = PDFFontF.Clone
        TF.MarginTop = Unit.FromCentimeter(0)
        Dim PF As Paragraph
        ' The page-number line is added only when this option equals 1. It sits above the table,
        ' and its height is added to the frame at the end.
        If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
            PF = TF.AddParagraph()
            PF.AddText(bTrenutniJezik.Stranica & " ")
            PF.AddPageField()
            PF.AddText("/")
            PF.AddSectionPagesField()
            PF.Format.Font = PDFFontF.Clone
        End If

        Dim T = TF.AddTable
        T.TopPadding = Unit.FromPoint(0)
        T.BottomPadding = Unit.FromPoint(0)
        T.RightPadding = Unit.FromPoint(0)
        T.LeftPadding = Unit.FromPoint(0)
        mjerac.Font = PDFFontF.Clone
        T.Format.Font = PDFFontF.Clone
        Dim SS As Double
        ' The three equal widths are only a start; each column is resized below once the text and
        ' logo sizes are known.
        SS = sirinamargine / 3
        T.AddColumn(Unit.FromMillimeter(SS))
        T.AddColumn(Unit.FromMillimeter(SS))
        T.AddColumn(Unit.FromMillimeter(SS))
        Dim R = T.AddRow
        ' An Exactly row does not grow with its content, so its height has to be set by hand
        ' further down.
        R.HeightRule = RowHeightRule.Exactly

        Dim FS As String = DajFooterStringFaktura()
        ' An empty footer becomes two spaces so the measurement still returns one line height;
        ' imaTekst tells whether there is footer text.
        Dim imaTekst As Boolean = FS.Length > 0
        If FS.Length = 0 Then
            FS = "  "
        End If
        Dim iVisinaFootera As Double
        Dim MS = mjerac.MeasureString(FS, UnitType.Millimeter)
        iVisinaFootera = MS.Height
        ' Alignment 0 or 1 puts the text in the first column and the logo in the last; 2 swaps
        ' them.
        Select Case bPredlozakFaktura.FakturaFooterAlajn
            Case 0, 1
                TL = 0
                TLL = 2
            Case 2
                TL = 2
                TLL = 0
        End Select


        If imaTekst Then
            PF = R.Cells(TL).AddParagraph(FS)
            Select Case bPredlozakFaktura.FakturaFooterAlajn
                Case 0
                    PF.Format.Alignment = ParagraphAlignment.Left
                Case 1
                    PF.Format.Alignment = ParagraphAlignment.Center
                Case 2
                    PF.Format.Alignment = ParagraphAlignment.Right
            End Select


        End If
        ' The extra text goes into the same cell as the footer text. Its measured height is added
        ' so the row can hold both.
        If bPredlozakFaktura.FakturaFooterDodatniTekst.Length > 0 Then
            MS = mjerac.MeasureString(bPredlozakFaktura.FakturaFooterDodatniTekst, UnitType.Millimeter)
            Dim iDodatniVisinaFootera As Double
            iDodatniVisinaFootera = MS.Height
            iVisinaFootera = iVisinaFootera + iDodatniVisinaFootera
            PF = R.Cells(TL).AddParagraph(bPredlozakFaktura.FakturaFooterDodatniTekst)
            Select Case bPredlozakFaktura.FakturaFooterDodatniTekstAlajn
                Case 0
                    PF.Format.Alignment = ParagraphAlignment.Left
                Case 1
                    PF.Format.Alignment = ParagraphAlignment.Center
                Case 2
                    PF.Format.Alignment = ParagraphAlignment.Right
            End Select
        End If
        If bPredlozakFaktura.FakturaLOGO_DOLE Then
            ' With no footer text, the logo column follows FakturaFooterLogo instead of the
            ' text alignment.
            If Not imaTekst Then
                ' Logo setting 0 puts the logo in column 2, 1 in the middle column and 2 in column
                ' 0.
                Select Case bPredlozakFaktura.FakturaFooterLogo
                    Case 0
                        TLL = 2
                    Case 1
                        TLL = 1
                    Case 2
                        TLL = 0
                End Select
            End If

            If System.IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoDolePathString)) Then
                Dim SLI As XImage
                Dim I = R.Cells(TLL).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoDolePathString))
                ' With the template size, the stored values are in centimetres. The logo column is
                ' narrowed to exactly the image width.
                If bPredlozakFaktura.FakturaDoleAutoLogoSize Then
                    I.SetValue("Height", (Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoDoleVisina)))
                    I.SetValue("Width", (Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoDoleSirina)))
                    T.Columns(TLL).Width = I.Width
                    If Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoDoleVisina).Millimeter > iVisinaFootera Then
                        R.Height = Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoDoleVisina)
                    End If
                Else
                    ' The file is opened only while _AutoImageWidth is still 0. The size is taken
                    ' as points and converted to millimetres, then reused on every later call.
                    If _AutoImageWidth = 0 Then
                        SLI = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoDolePathString))
                        _AutoImageWidth = XUnit.FromPoint(SLI.Size.Width).Millimeter
                        _AutoImageHeight = XUnit.FromPoint(SLI.Size.Height).Millimeter
                        SLI.Dispose()
                    End If
                    T.Columns(TLL).Width = Unit.FromMillimeter(_AutoImageWidth)
                    Select Case bPredlozakFaktura.FakturaFooterLogo
                        Case 0, 1
                            T.Columns(TLL).Format.Alignment = ParagraphAlignment.Left
                            I.Left = Unit.FromMillimeter(0)
                        Case 2
                            T.Columns(TLL).Format.Alignment = ParagraphAlignment.Right
                    End Select
                    If _AutoImageHeight > iVisinaFootera Then
                        R.Height = Unit.FromMillimeter(_AutoImageHeight)
                    End If
                End If
            Else
                ' With no logo file the logo column gets zero width, so the text column can take
                ' the whole width.
                T.Columns(TLL).Width = Unit.FromMillimeter(0)
            End If
        Else
            T.Columns(TLL).Width = Unit.FromMillimeter(0)
        End If
        ' For example, with 180 mm and a 40 mm logo the text column becomes 140 mm.
        T.Columns(TL).Width = Unit.FromMillimeter(sirinamargine - T.Columns(TLL).Width.Millimeter)
        If R.Height.Millimeter < iVisinaFootera Then
            R.Height = Unit.FromMillimeter(iVisinaFootera)
        End If
        If imaTekst OrElse bPredlozakFaktura.FakturaFooterDodatniTekst.Length > 0 Then
            ' The middle column gets whatever is left. In the 180/140/40 mm case this is 0, so it
            ' collapses.
            T.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (T.Columns(TLL).Width.Millimeter + T.Columns(TL).Width.Millimeter))
        ElseIf bPredlozakFaktura.FakturaLOGO_DOLE Then
            R(TLL).VerticalAlignment = VerticalAlignment.Center
            If bPredlozakFaktura.FakturaDoleAutoLogoSize Then
                ' The height is converted from centimetres to millimetres (times 10), with 0.2 mm
                ' of extra room so the logo fits inside the exact-height row.
                R.Height = Unit.FromMillimeter(bPredlozakFaktura.FakturaLogoDoleVisina * 10 + 0.2)
            Else
                R.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
            End If
            Select Case bPredlozakFaktura.FakturaFooterLogo
                Case 1
                    ' Centring the logo: with 180 mm and a 40 mm logo, column 0 gets 90 − 20 = 70
                    ' mm and column 2 gets the remaining 70 mm.
                    T.Columns(0).Width = Unit.FromMillimeter(sirinamargine / 2 - (T.Columns(TLL).Width.Millimeter / 2))
                    T.Columns(2).Width = Unit.FromMillimeter(sirinamargine - T.Columns(TLL).Width.Millimeter - T.Columns(0).Width.Millimeter)
                Case 0
                    T.Columns(0).Width = Unit.FromMillimeter(0)
                    T.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (T.Columns(TLL).Width.Millimeter))
                Case 2
                    T.Columns(1).Width = Unit.FromMillimeter(0)
                    T.Columns(2).Width = Unit.FromMillimeter(sirinamargine - (T.Columns(TLL).Width.Millimeter))
            End Select
        End If
        If bPredlozakFaktura.FakturaFooterLinijaIznad Then
            ' The range starts at column 0, row 0 and spans 3 columns and 1 row, drawing one top
            ' line across the whole table. The colour is copied channel by channel from the
            ' template's ARGB value.
            T.SetEdge(0, 0, 3, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaFooterLinijaIznadWidth), New Color(bPredlozakFaktura.FakturaFooterLinijaIznadBoja.A, bPredlozakFaktura.FakturaFooterLinijaIznadBoja.R, bPredlozakFaktura.FakturaFooterLinijaIznadBoja.G, bPredlozakFaktura.FakturaFooterLinijaIznadBoja.B))
        End If
        If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
            ' The height of one line of "A" in the footer font reserves room for the page-number
            ' paragraph above the table.
            TF.Height = Unit.FromMillimeter(R.Height.Millimeter + mjerac.MeasureString("A", UnitType.Millimeter).Height)
        Else
            TF.Height = Unit.FromMillimeter(R.Height.Millimeter)
        End If
        Return TF.Height.Millimeter + sekcija.Document.DefaultPageSetup.FooterDistance.Millimeter
    End Function

End Class
