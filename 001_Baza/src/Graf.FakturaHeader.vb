' Builds the page header of an invoice section with MigraDoc and returns how much vertical space
' it takes. A small text frame at the top right of the page holds a light gray superscript web
' link. A one-row, three-column table in the primary header holds the company text block on one
' side and an optional logo on the other. Company lines are chosen by the flags in
' bPredlozakFaktura, filled from bOpcijeTvrtka, and measured with the given TextMeasurement so the
' text column fits its widest line. The middle column takes whatever is left of sirinamargine.
Imports System.IO
Imports System.Text
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Fields
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports System.ComponentModel
Imports Tipovi
Imports Serilog


Partial Public Class Graf
    Implements IDisposable, INotifyPropertyChanged


    ''' <summary>
    ''' All widths and heights come from mjerac measurements in millimetres, so its font decides
    ''' column and row sizes. The result is the final row height plus the page setup's header
    ''' distance, both in millimetres.
    ''' </summary>
    Private Function FakturaHeader(ByVal sekcija As Section, ByVal mjerac As MigraDoc.DocumentObjectModel.TextMeasurement, ByVal sirinamargine As Double) As Double
        Dim fw, fh As Double
        Dim pocetni As Integer
        Dim krajnji As Integer
        ' Widest company line so far in millimetres. It starts at 0, so an empty block leaves the
        ' text column only as wide as the padding added later.
        Dim MAXSirinaKolone2 As Double = 0
        Dim tf As TextFrame = sekcija.AddTextFrame
        Dim tablicaheader As Table
        ' The frame is placed against the page top and the right edge of the margin.
        ' WrapStyle.Through lets it overlap the header table instead of pushing it down.
        tf.RelativeVertical = RelativeVertical.Page
        tf.RelativeHorizontal = RelativeHorizontal.Margin
        tf.Top = ShapePosition.Top
        tf.Left = ShapePosition.Right
        tf.WrapFormat.Style = WrapStyle.Through
        ' The frame is one line of the measuring font high, enough for the single link paragraph.
        Dim visina As SizeF = mjerac.MeasureString("A", UnitType.Millimeter)
        tf.Height = Unit.FromMillimeter(visina.Height)
        Dim p As Paragraph = tf.AddParagraph
        p.Format.Font.Color = Colors.LightGray
        p.Format.Alignment = ParagraphAlignment.Right
        Dim hl As Hyperlink
        hl = p.AddHyperlink("http://www.invoicing-app.example", HyperlinkType.Web)
        hl.AddText("www.invoicing-app.example")
        hl.Font.Superscript = True
        tablicaheader = sekcija.Headers.Primary.AddTable
        tablicaheader.TopPadding = 0
        ' Columns start as equal thirds. The text and logo columns are resized below, and column 1
        ' absorbs the remainder.
        Dim sirinakolone As Double = sirinamargine / 3
        tablicaheader.AddColumn(Unit.FromMillimeter(sirinakolone))
        tablicaheader.AddColumn(Unit.FromMillimeter(sirinakolone))
        tablicaheader.AddColumn(Unit.FromMillimeter(sirinakolone))
        Dim rredhead As Row = tablicaheader.AddRow
        ' The row starts at exactly 3 cm. The logo branch may replace that with the image height,
        ' and the text check afterwards only ever raises it.
        rredhead.HeightRule = RowHeightRule.Exactly
        rredhead.Height = Unit.FromCentimeter(3)
        Dim SB As New StringBuilder
        ' Counts appended lines, which drives the text height estimate.
        Dim BrojLinija As Double = 0
        Dim ostalo2 As String
        Dim ostalo As String
        Dim visinastringa As Double

        ' Each enabled field adds one line, increments BrojLinija and may raise MAXSirinaKolone2
        ' to its measured width. Optional fields holding an empty string are skipped. Every line
        ' except the contact line ends with vbNewLine.
        With SB
            If bPredlozakFaktura.FakturaIspisNazivTvrtka = True Then
                SB.Append(bOpcijeTvrtka.NazivTvrtke)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width
                ' Dodatno and Dodatno1 are printed only together with the company name, and only
                ' when non-empty.
                If bOpcijeTvrtka.Dodatno.Length > 0 Then
                    SB.Append(vbNewLine)
                    SB.Append(bOpcijeTvrtka.Dodatno)
                    BrojLinija += 1
                    If MAXSirinaKolone2 < mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width
                End If
                If bOpcijeTvrtka.Dodatno1.Length > 0 Then
                    SB.Append(vbNewLine)
                    SB.Append(bOpcijeTvrtka.Dodatno1)
                    BrojLinija += 1
                    If MAXSirinaKolone2 < mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width
                End If
                SB.Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisAdresaTvrtka = True Then
                SB.Append(bOpcijeTvrtka.Adresa)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString(bOpcijeTvrtka.Adresa, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bOpcijeTvrtka.Adresa, UnitType.Millimeter).Width
                SB.Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisSjedisteTvrtka = True Then
                ' Posta and its separating space are used only when Posta is non-empty, so the
                ' line never starts with a stray space.
                If bOpcijeTvrtka.Posta.Length > 0 Then
                    ostalo2 = bOpcijeTvrtka.Posta & " " & bOpcijeTvrtka.Sjediste
                Else
                    ostalo2 = bOpcijeTvrtka.Sjediste
                End If
                SB.Append(ostalo2)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString(ostalo2, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(ostalo2, UnitType.Millimeter).Width
                SB.Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisMBTvrtke = True Then
                SB.Append("MB :" & bOpcijeTvrtka.MB)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString("MB :" & bOpcijeTvrtka.MB, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString("MB :" & bOpcijeTvrtka.MB, UnitType.Millimeter).Width
                SB.Append(vbNewLine)
            End If
            ' This account line is printed whenever the flag is set, even if Ziro is empty. Ziro1
            ' below also needs non-empty text. Both use the same language-dependent label from
            ' bTrenutniJezik.
            If bPredlozakFaktura.FakturaIspisZiroTvrtka = True Then
                SB.Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width
                SB.Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisBanka = True AndAlso bOpcijeTvrtka.Banka.Length > 0 Then
                SB.Append(bOpcijeTvrtka.Banka)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width
                SB.Append(vbNewLine)
            End If

            If bPredlozakFaktura.FakturaIspisZiroTvrtka = True AndAlso bOpcijeTvrtka.Ziro1.Length > 0 Then
                SB.Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width
                SB.Append(vbNewLine)
            End If

            If bPredlozakFaktura.FakturaIspisBanka = True AndAlso bOpcijeTvrtka.Banka1.Length > 0 Then
                SB.Append(bOpcijeTvrtka.Banka1)
                BrojLinija += 1
                If MAXSirinaKolone2 < mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width
                SB.Append(vbNewLine)
            End If

            If bPredlozakFaktura.FakturaIspisKontaktTvrtka = True AndAlso bOpcijeTvrtka.Kontakt.Length > 0 Then SB.Append(bOpcijeTvrtka.Kontakt) : BrojLinija += 1 : If MAXSirinaKolone2 < mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width Then MAXSirinaKolone2 = mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width
        End With
        ' Two 'A' widths are added as padding, and the column width below adds another 10 percent.
        ' For example, a 50 mm widest line plus a 4 mm pad becomes 54 * 1.1 = 59.4 mm.
        MAXSirinaKolone2 += mjerac.MeasureString("AA", UnitType.Millimeter).Width
        ostalo = SB.ToString
        ' The estimate multiplies the measured height by the line count plus 0.1, so 6 lines give
        ' 6.1 times that height. The extra tenth leaves a little room under the last line.
        visinastringa = mjerac.MeasureString(ostalo, UnitType.Millimeter).Height * (BrojLinija + 0.1)
        ' FakturaZaglavljeTekst picks the sides: 0 or 1 puts text in column 0 and the logo in
        ' column 2, and 2 swaps them. pocetni and krajnji then index the text and logo cells for
        ' the rest of the method.
        Select Case bPredlozakFaktura.FakturaZaglavljeTekst
            Case 0, 1
                pocetni = 0
                krajnji = 2
            Case 2
                pocetni = 2
                krajnji = 0
        End Select
        rredhead.Cells(pocetni).AddParagraph(ostalo).Style = "Header"
        rredhead(pocetni).VerticalAlignment = VerticalAlignment.Center
        tablicaheader.Columns(pocetni).Width = Unit.FromMillimeter(MAXSirinaKolone2 + (MAXSirinaKolone2 * 0.1))
        If bPredlozakFaktura.FakturaLOGO = True Then
            Dim slika As MigraDoc.DocumentObjectModel.Shapes.Image
            ' The logo is placed only when the resolved path exists. Otherwise the logo column
            ' keeps its one-third width.
            If File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoPathString)) Then
                slika = rredhead.Cells(krajnji).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoPathString))
                ' The template's centimetre height and width are forced onto the image, and the
                ' logo column takes that width. The row height is not changed in this branch.
                If bPredlozakFaktura.FakturaAutoLogoSize = True Then
                    slika.SetValue("Height", Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoVisina))
                    slika.SetValue("Width", Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoSirina))
                    tablicaheader.Columns(krajnji).Width = slika.Width
                Else
                    ' fw is a fresh local still at 0 here, so the file is opened with PdfSharp to
                    ' read its natural size in points, converted to millimetres. The XImage is
                    ' disposed once the size is read.
                    If fw = Nothing Then
                        Dim xImage1 As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoPathString))
                        fw = PdfSharp.Drawing.XUnit.FromPoint(xImage1.Size.Width).Millimeter
                        fh = PdfSharp.Drawing.XUnit.FromPoint(xImage1.Size.Height).Millimeter
                        xImage1.Dispose()
                    End If

                    tablicaheader.Columns(krajnji).Width = Unit.FromMillimeter(fw)

                    ' Left alignment also pins the image to the cell's left edge; value 2
                    ' right-aligns the column instead.
                    Select Case bPredlozakFaktura.FakturaZaglavljeLogo
                        Case 0, 1
                            tablicaheader.Columns(krajnji).Format.Alignment = ParagraphAlignment.Left
                            slika.Left = Unit.FromMillimeter(0)
                        Case 2
                            tablicaheader.Columns(krajnji).Format.Alignment = ParagraphAlignment.Right
                    End Select
                    ' The row takes the logo height only when it exceeds the text estimate, which
                    ' can leave it lower than the initial 3 cm.
                    If fh > visinastringa Then
                        rredhead.Height = Unit.FromMillimeter(fh)
                    End If
                End If
            End If
        End If
        ' Whatever the logo branch did, the row is never left lower than the text estimate.
        If rredhead.Height.Millimeter < visinastringa Then
            rredhead.Height = Unit.FromMillimeter(visinastringa)
        End If
        ' The middle column gets the remainder. For example, 180 mm with a 60 mm text column and a
        ' 40 mm logo column leaves 80 mm. Without a logo, the logo column stays at 180 / 3 = 60
        ' mm.
        tablicaheader.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (tablicaheader.Columns(krajnji).Width.Millimeter + tablicaheader.Columns(pocetni).Width.Millimeter))
        If bPredlozakFaktura.FakturaHeaderLinijaIspod = True Then
            ' The edge range starts at column 0, row 0 and spans 3 columns and 1 row, so the line
            ' runs under the whole header row. It uses the template's width in points and its ARGB
            ' colour.
            tablicaheader.SetEdge(0, 0, 3, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaHeaderLinijaIspodWidth), New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.A, bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.R, bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.G, bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.B))
        End If
        ' The final row height is read here, so every resize above must happen before this return.
        Return rredhead.Height.Millimeter + sekcija.Document.DefaultPageSetup.HeaderDistance.Millimeter
    End Function

End Class
