' Builds a PDF page footer in a MigraDoc section and returns how many millimetres it takes up from
' the bottom of the page. A text frame is pinned to the page bottom. It can hold a page-number
' paragraph and then a one-row, three-column table with the footer text, an extra text and an
' optional logo. Column widths and the exact row height are worked out from measured text heights
' and the logo size. The logo's natural size is cached in _AutoImageWidth and _AutoImageHeight, so
' later calls reuse it while the width is non-zero.
Imports Baza.Module1
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.DocumentObjectModel.Tables
Imports PdfSharp.Drawing
Imports Color = MigraDoc.DocumentObjectModel.Color
Imports Font = MigraDoc.DocumentObjectModel.Font
Imports BorderStyle = MigraDoc.DocumentObjectModel.BorderStyle
Imports ParagraphAlignment = MigraDoc.DocumentObjectModel.ParagraphAlignment
Imports VerticalAlignment = MigraDoc.DocumentObjectModel.Tables.VerticalAlignment

Partial Public Class Exporter : Implements IDisposable

   ''' <summary>
   ''' sirinamargine is the usable width between margins in millimetres, and every column width is
   ''' derived from it. PDFFontF is cloned before each use, so the footer never shares or changes
   ''' the caller's Font object.
   ''' </summary>
   Private Function OtpremnicaFooter(ByVal sekcija As Section, ByVal mjerac As TextMeasurement, ByVal sirinamargine As Double, ByVal PDFFontF As Font) As Double

      Dim ljevkut As Integer
      Dim desnikut As Integer
      ' The frame is placed relative to the page bottom and the left margin with no wrapping, so
      ' it sits over the page rather than pushing body content.
      Dim footer As TextFrame = sekcija.Footers.Primary.AddTextFrame
      footer.RelativeVertical = RelativeVertical.Page
      footer.RelativeHorizontal = RelativeHorizontal.Margin
      footer.Top = ShapePosition.Bottom
      footer.Left = ShapePosition.Left
      footer.WrapFormat.Style = WrapStyle.None
      footer.Width = Unit.FromMillimeter(sirinamargine)
      ' The measurer gets the footer font so that measured heights match what MigraDoc will
      ' render.
      mjerac.Font = PDFFontF.Clone()
      footer.MarginTop = Unit.FromCentimeter(0)
      Dim par As Paragraph

      ' Prints the localized page word, then the current page over the page count of this section;
      ' its line height is added to the frame height further down.
      If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
         par = footer.AddParagraph
         par.AddText(bTrenutniJezik.Stranica & " ")
         par.AddPageField()
         par.AddText("/")
         par.AddSectionPagesField()

         par.Format.Font = PDFFontF.Clone()
      End If

      ' Zero padding makes a column's width equal its content width, which the width arithmetic
      ' below relies on.
      Dim tablica As Table = footer.AddTable
      tablica.TopPadding = 0
      tablica.BottomPadding = 0
      tablica.RightPadding = 0
      tablica.LeftPadding = 0

      mjerac.Font = PDFFontF.Clone()
      tablica.Format.Font = PDFFontF.Clone()

      ' Equal thirds are only a starting point, e.g. 180 mm gives 60 mm each. Later steps
      ' overwrite them.
      Dim PoStupcu As Double = sirinamargine / 3
      tablica.AddColumn(Unit.FromMillimeter(PoStupcu))
      tablica.AddColumn(Unit.FromMillimeter(PoStupcu))
      tablica.AddColumn(Unit.FromMillimeter(PoStupcu))

      Dim red_ft As Row = tablica.AddRow()
      ' An exact row height does not grow with content, so the height must be set explicitly from
      ' vis_hr_txt or the logo height.
      red_ft.HeightRule = RowHeightRule.Exactly

      Dim tekst As String = DajFooterStringOtpremnica()
      ' Two spaces stand in for an empty footer text so the measured height is still one line;
      ' from here on, imaTekst tells whether there is footer text.
      Dim imaTekst As Boolean = tekst.Length > 0
      If tekst.Length = 0 Then tekst = "  "
      Dim vis_hr_txt As Double
      vis_hr_txt = mjerac.MeasureString(tekst, UnitType.Millimeter).Height


      ' ljevkut is the text column and desnikut the logo column. Alignment 0 or 1 gives text in
      ' column 0 and logo in column 2; 2 swaps them. Any other value leaves both at 0.
      Select Case bPredlozakOtpremnica.OtpremnicaFooterAlajn
         Case 0, 1
            ljevkut = 0
            desnikut = 2
         Case 2
            ljevkut = 2
            desnikut = 0
      End Select

      If imaTekst Then
         par = red_ft.Cells(ljevkut).AddParagraph(tekst)
         Select Case bPredlozakOtpremnica.OtpremnicaFooterAlajn
            Case 0
               par.Format.Alignment = ParagraphAlignment.Left
            Case 1
               par.Format.Alignment = ParagraphAlignment.Center
            Case 2
               par.Format.Alignment = ParagraphAlignment.Right
         End Select
      End If

      ' The extra text goes under the main text in the same cell, so its measured height is added
      ' to the row's required height.
      If bPredlozakOtpremnica.OtpremnicaFooterDodatniTekst.Length > 0 Then
         vis_hr_txt += mjerac.MeasureString(bPredlozakOtpremnica.OtpremnicaFooterDodatniTekst, UnitType.Millimeter).Height
         par = red_ft.Cells(ljevkut).AddParagraph(bPredlozakOtpremnica.OtpremnicaFooterDodatniTekst)
         Select Case bPredlozakOtpremnica.OtpremnicaFooterDodatniTekstAlajn
            Case 0
               par.Format.Alignment = ParagraphAlignment.Left
            Case 1
               par.Format.Alignment = ParagraphAlignment.Center
            Case 2
               par.Format.Alignment = ParagraphAlignment.Right
         End Select

      End If

      If bPredlozakOtpremnica.OtpremnicaLOGO_DOLE = True Then

         ' With no footer text, the logo column follows OtpremnicaFooterLogo: 0 gives column 2,
         ' 1 gives column 1, 2 gives column 0.
         If Not imaTekst Then
            Select Case bPredlozakOtpremnica.OtpremnicaFooterLogo
               Case 0
                  desnikut = 2
               Case 1
                  desnikut = 1
               Case 2
                  desnikut = 0
            End Select

         End If

         ' If the logo file is missing, the logo column collapses to 0 mm and the text column
         ' takes the full width.
         If System.IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.LogoDolePathString)) = True Then
            Dim LOGO As Shapes.Image = red_ft.Cells(desnikut).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.LogoDolePathString))

            If bPredlozakOtpremnica.OtpremnicaDoleAutoLogoSize = False Then

               ' The image file is read only while the cached width is still 0.
               If _AutoImageWidth = 0 Then
                  Using image As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.LogoDolePathString))
                     ' Converts point size to millimetres, e.g. 72 pt becomes 25.4 mm.
                     _AutoImageWidth = XUnit.FromPoint(image.Size.Width).Millimeter
                     _AutoImageHeight = XUnit.FromPoint(image.Size.Height).Millimeter
                  End Using
               End If

               tablica.Columns(desnikut).Width = Unit.FromMillimeter(_AutoImageWidth)

               Select Case bPredlozakOtpremnica.OtpremnicaFooterLogo
                  Case 0, 1
                     tablica.Columns(desnikut).Format.Alignment = ParagraphAlignment.Left
                     LOGO.Left = Unit.FromMillimeter(0)
                  Case 2
                     tablica.Columns(desnikut).Format.Alignment = ParagraphAlignment.Right
               End Select

               ' The row grows to the logo height only when the logo is taller than the text.
               If _AutoImageHeight > vis_hr_txt Then
                  red_ft.Height = Unit.FromMillimeter(_AutoImageHeight)
               End If

            Else
               ' The configured sizes are in centimetres, e.g. 1.5 gives 15 mm. The column takes
               ' the logo width, and the height is compared in millimetres against vis_hr_txt.
               LOGO.SetValue("Height", Unit.FromCentimeter(Convert.ToDouble(bPredlozakOtpremnica.OtpremnicaLogoDoleVisina)))
               LOGO.SetValue("Width", Unit.FromCentimeter(Convert.ToDouble(bPredlozakOtpremnica.OtpremnicaLogoDoleSirina)))
               tablica.Columns(desnikut).Width = LOGO.Width
               If Unit.FromCentimeter(Convert.ToDouble(bPredlozakOtpremnica.OtpremnicaLogoDoleVisina)).Millimeter > vis_hr_txt Then
                  red_ft.Height = Unit.FromCentimeter(Convert.ToDouble(bPredlozakOtpremnica.OtpremnicaLogoDoleVisina))
               End If
            End If
         Else
            tablica.Columns(desnikut).Width = Unit.FromMillimeter(0)
         End If

      Else
         tablica.Columns(desnikut).Width = Unit.FromMillimeter(0)

      End If

      ' The text column gets what the logo leaves, e.g. 180 mm minus a 40 mm logo gives 140 mm.
      tablica.Columns(ljevkut).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(desnikut).Width.Millimeter)
      ' Whatever the logo did, the row is never lower than the measured text.
      If red_ft.Height.Millimeter < vis_hr_txt Then red_ft.Height = Unit.FromMillimeter(vis_hr_txt)

      If imaTekst OrElse bPredlozakOtpremnica.OtpremnicaFooterDodatniTekst.Length > 0 Then
         ' The middle column gets the remainder. With text in column 0 and logo in column 2 this
         ' is 180 − (40 + 140) = 0 mm.
         tablica.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (tablica.Columns(desnikut).Width.Millimeter + tablica.Columns(ljevkut).Width.Millimeter))
      Else

         ' Logo-only layout: the logo is centred vertically, and the row height comes from the
         ' logo size plus 0.2 mm.
         If bPredlozakOtpremnica.OtpremnicaLOGO_DOLE = True Then

            red_ft.Cells(desnikut).VerticalAlignment = VerticalAlignment.Center
            If bPredlozakOtpremnica.OtpremnicaDoleAutoLogoSize = True Then
               ' OtpremnicaLogoDoleVisina is in centimetres, so multiplying by 10 gives
               ' millimetres.
               red_ft.Height = Unit.FromMillimeter(Convert.ToDouble(bPredlozakOtpremnica.OtpremnicaLogoDoleVisina * 10) + 0.2)
            Else
               red_ft.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
            End If

            ' Case 1 centres the logo in column 1. For 180 mm and a 40 mm logo, column 0 gets 70
            ' mm and column 2 gets 180 − 40 − 70 = 70 mm.
            Select Case bPredlozakOtpremnica.OtpremnicaFooterLogo
               Case 1
                  tablica.Columns(0).Width = Unit.FromMillimeter(sirinamargine / 2 - tablica.Columns(desnikut).Width.Millimeter / 2)
                  tablica.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(desnikut).Width.Millimeter - tablica.Columns(0).Width.Millimeter)
               Case 0
                  tablica.Columns(0).Width = Unit.FromMillimeter(0)
                  tablica.Columns(1).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(desnikut).Width.Millimeter)
               Case 2
                  tablica.Columns(1).Width = Unit.FromMillimeter(0)
                  tablica.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(desnikut).Width.Millimeter)
            End Select

         End If

      End If

      If bPredlozakOtpremnica.OtpremnicaFooterLinijaIznad = True Then
         ' The top border runs from column 0 across all three columns of the single row. Its width
         ' is in points and its colour is copied channel by channel from the ARGB setting.
         tablica.SetEdge(0, 0, 3, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakOtpremnica.OtpremnicaFooterLinijaIznadWidth)), New Color(bPredlozakOtpremnica.OtpremnicaFooterLinijaIznadBoja.A, bPredlozakOtpremnica.OtpremnicaFooterLinijaIznadBoja.R, bPredlozakOtpremnica.OtpremnicaFooterLinijaIznadBoja.G, bPredlozakOtpremnica.OtpremnicaFooterLinijaIznadBoja.B))
      End If

      ' Adds the height of one line, measured with "A", for the page-number paragraph above the
      ' table.
      If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
         ' AKO IMA NUMERACIJU STRANICA
         footer.Height = Unit.FromMillimeter(red_ft.Height.Millimeter + mjerac.MeasureString("A", UnitType.Millimeter).Height)
      Else
         footer.Height = Unit.FromMillimeter(red_ft.Height.Millimeter)
      End If
      ' The total space is the frame height plus the document's default footer distance, in
      ' millimetres.
      Return footer.Height.Millimeter + sekcija.Document.DefaultPageSetup.FooterDistance.Millimeter
   End Function

End Class
