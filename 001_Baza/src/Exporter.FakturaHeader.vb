' Builds the invoice page header as a one-row, three-column MigraDoc table in the section's
' primary header, with the company details text in one outer cell and an optional logo in another.
' FakturaHeader collects the enabled company fields from bOpcijeTvrtka into newline-separated
' text, using mjerac to track the widest line and counting lines to estimate the text height.
' Column widths and the exact row height are then derived from that text size and from the logo
' size. The logo size comes either from template settings or from the image file, read once per
' instance and cached in _AutoImageWidth and _AutoImageHeight. The caller gets back the row height
' plus the page setup's header distance, in millimetres.
Option Strict Off
Option Explicit On

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports BarcodeWriter


Partial Public Class Exporter
    Implements IDisposable


    ''' <summary>
    ''' sirinamargine is the usable width in millimetres. The columns start at a third of it each
    ''' and are then resized so their widths add back up to sirinamargine. mjerac's font is switched
    ''' only when the company name is printed; otherwise every measurement uses whatever font mjerac
    ''' had on entry.
    ''' </summary>
    Private Function FakturaHeader(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double) As Double
        ' Widest measured line in millimetres; starts at 0 and only ever grows.
        Dim sirina As Double
        Dim pozicijaLogo As Integer
        Dim pozicijaTvrtka As Integer
        Dim paragraf As Paragraph
        Dim tablica As Table = sekcija.Headers.Primary.AddTable
        tablica.TopPadding = 0
        Dim sirinaColumna As Double = sirinamargine / 3
        tablica.AddColumn(Unit.FromMillimeter(sirinaColumna))
        tablica.AddColumn(Unit.FromMillimeter(sirinaColumna))
        tablica.AddColumn(Unit.FromMillimeter(sirinaColumna))
        Dim red As Row = tablica.AddRow()
        ' With Exactly, content taller than the row is cut off, which is why the height is later
        ' raised to at least the measured text height.
        red.HeightRule = RowHeightRule.Exactly
        red.Height = Unit.FromCentimeter(3)
        Dim stringHeader As New System.Text.StringBuilder
        Dim naslovFont As Font
        Dim fontV As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size) With {.Bold = bPredlozakFaktura.FakturaFontV.Bold, .Underline = bPredlozakFaktura.FakturaFontV.Underline, .Italic = bPredlozakFaktura.FakturaFontV.Italic, .Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)}
        Dim tvrtkaFont As Font
        ' Counts only the lines written into stringHeader. The company name is not among them, and
        ' its height is added separately.
        Dim brojRedova As Double
        naslovFont = fontV
        Dim tvrtkaFontNaziv As New Font(bPredlozakFaktura.FakturaFontVNaziv.Name, bPredlozakFaktura.FakturaFontVNaziv.Size) With {.Bold = bPredlozakFaktura.FakturaFontVNaziv.Bold, .Underline = bPredlozakFaktura.FakturaFontVNaziv.Underline, .Italic = bPredlozakFaktura.FakturaFontVNaziv.Italic, .Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)}
        tvrtkaFont = tvrtkaFontNaziv
        brojRedova = 0
        With stringHeader
            If bPredlozakFaktura.FakturaIspisNazivTvrtka Then
                ' The name is measured in its own font but never appended to stringHeader. It is
                ' added as separate formatted text further down, which keeps its font distinct
                ' from the other lines.
                mjerac.Font = tvrtkaFont.Clone
                If mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width > sirina Then
                    sirina = mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width
                End If
                mjerac.Font = naslovFont.Clone
                If bOpcijeTvrtka.Dodatno.Length > 0 Then
                    .Append(bOpcijeTvrtka.Dodatno)
                    brojRedova += 1
                    If mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width > sirina Then
                        sirina = mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width
                    End If
                End If
                If bOpcijeTvrtka.Dodatno1.Length > 0 Then
                    ' The separator is written only when Dodatno was already appended, so Dodatno1
                    ' starts its own line without a leading blank line.
                    If .ToString.Length > 0 Then .Append(vbNewLine)
                    .Append(bOpcijeTvrtka.Dodatno1)
                    brojRedova += 1
                    If mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width > sirina Then
                        sirina = mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width
                    End If
                End If
                ' Ends the extra-lines block so the address starts on a fresh line; nothing is
                ' added when both extras are empty.
                If .ToString.Length > 0 Then .Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisAdresaTvrtka Then
                .Append(bOpcijeTvrtka.DajPunuAdresu())
                brojRedova += 1
                ' Each later field follows the same pattern: append the text, count one line,
                ' widen sirina if this line is wider, then end the line.
                If mjerac.MeasureString(bOpcijeTvrtka.DajPunuAdresu(), UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bOpcijeTvrtka.DajPunuAdresu(), UnitType.Millimeter).Width
                .Append(vbNewLine)
            End If
            Dim grad As String
            If bPredlozakFaktura.FakturaIspisSjedisteTvrtka Then
                If bOpcijeTvrtka.Posta.Length > 0 Then
                    ' For example, Posta "21000", Sjediste "Split" and Drzava "Hrvatska" give
                    ' "21000 Split, Hrvatska"; with no postal code there is no leading space.
                    grad = bOpcijeTvrtka.Posta & " " & bOpcijeTvrtka.Sjediste
                Else
                    grad = bOpcijeTvrtka.Sjediste
                End If
                If bPredlozakFaktura.FakturaIspisSjedisteDrzava Then
                    If bOpcijeTvrtka.Drzava.Length > 0 Then
                        grad = grad & ", " & bOpcijeTvrtka.Drzava
                    End If
                End If

                .Append(grad)
                brojRedova += 1
                If mjerac.MeasureString(grad, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(grad, UnitType.Millimeter).Width
                .Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaHeaderOIB Then
                If bOpcijeTvrtka.OIB.Length > 0 Then
                    .Append(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB)
                    brojRedova += 1
                    If mjerac.MeasureString(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB, UnitType.Millimeter).Width
                    .Append(vbNewLine)
                End If
            End If
            If bPredlozakFaktura.FakturaHeaderPDV_ID Then
                If bOpcijeTvrtka.PDV_ID.Length > 0 Then
                    .Append(bTrenutniJezik.PDV_ID & bOpcijeTvrtka.PDV_ID)
                    brojRedova += 1
                    If mjerac.MeasureString(bTrenutniJezik.PDV_ID & bOpcijeTvrtka.PDV_ID, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bTrenutniJezik.PDV_ID & bOpcijeTvrtka.PDV_ID, UnitType.Millimeter).Width
                    .Append(vbNewLine)
                End If
            End If

            ' And evaluates both operands, so MB and IBAN are read even when their flag is off.
            If bPredlozakFaktura.FakturaIspisMBTvrtke And bOpcijeTvrtka.MB.Length > 0 Then
                .Append(bTrenutniJezik.MB & bOpcijeTvrtka.MB)
                brojRedova += 1
                If mjerac.MeasureString(bTrenutniJezik.MB & bOpcijeTvrtka.MB, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bTrenutniJezik.MB & bOpcijeTvrtka.MB, UnitType.Millimeter).Width
                .Append(vbNewLine)
            End If

            If bPredlozakFaktura.FakturaHeaderIBAN And bOpcijeTvrtka.IBAN.Length > 0 Then
                .Append(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN)
                brojRedova += 1
                If mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN, UnitType.Millimeter).Width
                .Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisZiroTvrtka And bOpcijeTvrtka.Ziro.Length > 0 Then
                .Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro)
                brojRedova += 1
                If mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width
                .Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisBanka Then
                If bOpcijeTvrtka.Banka.Length > 0 Then
                    .Append(bOpcijeTvrtka.Banka)
                    brojRedova += 1
                    If mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width
                    .Append(vbNewLine)
                End If
            End If

            ' The second account block repeats the first, under the same flags as IBAN, Ziro and
            ' Banka.
            If bPredlozakFaktura.FakturaHeaderIBAN And bOpcijeTvrtka.IBAN1.Length > 0 Then
                .Append(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1)
                brojRedova += 1
                If mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1, UnitType.Millimeter).Width
                .Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisZiroTvrtka And bOpcijeTvrtka.Ziro1.Length > 0 Then
                .Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1)
                brojRedova += 1
                If mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width
                .Append(vbNewLine)
            End If
            If bPredlozakFaktura.FakturaIspisBanka Then
                If bOpcijeTvrtka.Banka1.Length > 0 Then
                    .Append(bOpcijeTvrtka.Banka1)
                    brojRedova += 1
                    If mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width
                    .Append(vbNewLine)
                End If
            End If

            If bPredlozakFaktura.FakturaIspisKontaktTvrtka Then
                If bOpcijeTvrtka.Kontakt.Length > 0 Then
                    ' Here the newline is appended before measuring, which gives the same result
                    ' because only the field text is measured.
                    .Append(bOpcijeTvrtka.Kontakt)
                    .Append(vbNewLine)
                    brojRedova += 1
                    If mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width
                End If
            End If
            If bPredlozakFaktura.FakturaIspisMail Then
                If bOpcijeTvrtka.Mail.Length > 0 Then
                    .Append(bOpcijeTvrtka.Mail)
                    .Append(vbNewLine)
                    brojRedova += 1
                    If mjerac.MeasureString(bOpcijeTvrtka.Mail, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(bOpcijeTvrtka.Mail, UnitType.Millimeter).Width
                End If
            End If

            If bPredlozakFaktura.FakturaIspisTelefon Then
                If bOpcijeTvrtka.Telefon.Length > 0 Then
                    .Append("Tel : " & bOpcijeTvrtka.Telefon)
                    .Append(vbNewLine)
                    brojRedova += 1
                    If mjerac.MeasureString("Tel : " & bOpcijeTvrtka.Telefon, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString("Tel : " & bOpcijeTvrtka.Telefon, UnitType.Millimeter).Width
                End If
            End If
            If bPredlozakFaktura.FakturaIspisMobitel Then
                If bOpcijeTvrtka.Mobitel.Length > 0 Then
                    .Append("Mob : " & bOpcijeTvrtka.Mobitel)
                    .Append(vbNewLine)
                    brojRedova += 1
                    If mjerac.MeasureString("Mob : " & bOpcijeTvrtka.Mobitel, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString("Mob : " & bOpcijeTvrtka.Mobitel, UnitType.Millimeter).Width
                End If
            End If
            If bPredlozakFaktura.FakturaIspisFax Then
                If bOpcijeTvrtka.Fax.Length > 0 Then
                    .Append("Fax : " & bOpcijeTvrtka.Fax)
                    ' Fax is the last possible line and gets no trailing newline.
                    brojRedova += 1
                    If mjerac.MeasureString("Fax : " & bOpcijeTvrtka.Fax, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString("Fax : " & bOpcijeTvrtka.Fax, UnitType.Millimeter).Width
                End If
            End If
        End With

        ' Pads the widest line by the width of two "A" characters in the current font, e.g. 48 mm
        ' + 4 mm = 52 mm.
        sirina += mjerac.MeasureString("AA", UnitType.Millimeter).Width

        Dim textHEader As String = stringHeader.ToString

        ' Two spaces keep the height measurement meaningful when no line was added. The checks on
        ' length 2 further down rely on this value, with the company name off, to mean "no company text".
        If textHEader.Length = 0 Then textHEader = "  "
        ' Estimated text height is one "A" line height per counted line, never less than one line,
        ' e.g. 4.2 mm × 5 = 21 mm.
        Dim headerVisina As Double = mjerac.MeasureString("A", UnitType.Millimeter).Height * Math.Max(brojRedova, 1)
        If bPredlozakFaktura.FakturaIspisNazivTvrtka Then
            mjerac.Font = tvrtkaFont.Clone
            headerVisina += mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Height
            mjerac.Font = naslovFont.Clone
        End If
        ' FakturaZaglavljeTekst picks the outer column for the text, and the logo goes to the
        ' opposite outer column.
        Select Case bPredlozakFaktura.FakturaZaglavljeTekst
            Case 0, 1
                pozicijaTvrtka = 0
                pozicijaLogo = 2
            Case 2
                pozicijaTvrtka = 2
                pozicijaLogo = 0
        End Select
        ' The company name and the other lines share one paragraph. The name goes first, with its
        ' own font, and the rest takes the "Header" style.
        If textHEader.Length > 2 OrElse bPredlozakFaktura.FakturaIspisNazivTvrtka Then
            paragraf = red.Cells(pozicijaTvrtka).AddParagraph
            If bPredlozakFaktura.FakturaIspisNazivTvrtka Then
                paragraf.AddFormattedText(bOpcijeTvrtka.NazivTvrtke & vbNewLine, tvrtkaFont.Clone)
            End If
            paragraf.AddText(textHEader)
            paragraf.Style = "Header"
        End If
        red.Cells(pozicijaTvrtka).VerticalAlignment = VerticalAlignment.Center
        ' The text column is 10% wider than the padded widest line, e.g. 52 mm becomes 57.2 mm.
        tablica.Columns(pozicijaTvrtka).Width = Unit.FromMillimeter(sirina + (sirina * 0.1))

        If bPredlozakFaktura.FakturaLOGO Then
            ' With no company text, FakturaZaglavljeLogo alone places the logo, and value 1 puts
            ' it in the middle column.
            If textHEader.Length = 2 AndAlso Not bPredlozakFaktura.FakturaIspisNazivTvrtka Then
                Select Case bPredlozakFaktura.FakturaZaglavljeLogo
                    Case 0
                        pozicijaLogo = 2
                    Case 1
                        pozicijaLogo = 1
                    Case 2
                        pozicijaLogo = 0
                End Select
            End If
            ' When the file is absent no image is added, and the logo column keeps the width it
            ' had.
            If System.IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoPathString)) Then
                Dim SLIKA As MigraDoc.DocumentObjectModel.Shapes.Image = red.Cells(pozicijaLogo).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoPathString))
                If bPredlozakFaktura.FakturaAutoLogoSize Then
                    ' The template sizes are in centimetres and fix the image to exactly that box.
                    SLIKA.SetValue("Height", Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoVisina))
                    SLIKA.SetValue("Width", Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoSirina))


                    tablica.Columns(pozicijaLogo).Width = SLIKA.Width
                    ' Both sides are compared in millimetres, and the row only grows here, never
                    ' shrinks.
                    If Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoVisina).Millimeter > headerVisina Then
                        red.Height = Unit.FromCentimeter(bPredlozakFaktura.FakturaLogoVisina)
                    End If
                Else
                    ' The natural image size is read from the file only while the cache is still
                    ' zero, and later calls reuse it.
                    If _AutoImageWidth = 0 Then
                        Using xImage As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakFaktura.LogoPathString))

                        ' XImage reports its size in points, which are converted to millimetres
                        ' for the column width and the height check.
                        _AutoImageWidth = XUnit.FromPoint(xImage.Size.Width).Millimeter
                        _AutoImageHeight = XUnit.FromPoint(xImage.Size.Height).Millimeter
                        End Using
                    End If

                    tablica.Columns(pozicijaLogo).Width = Unit.FromMillimeter(_AutoImageWidth)


                    Select Case bPredlozakFaktura.FakturaZaglavljeLogo
                        Case 0, 1
                            tablica.Columns(pozicijaLogo).Format.Alignment = ParagraphAlignment.Left
                            ' Left and centre placements pin the image to the cell's left edge,
                            ' while placement 2 right-aligns it.
                            SLIKA.Left = Unit.FromMillimeter(0)
                        Case 2
                            tablica.Columns(pozicijaLogo).Format.Alignment = ParagraphAlignment.Right
                    End Select

                    If _AutoImageHeight > headerVisina Then
                        red.Height = Unit.FromMillimeter(_AutoImageHeight)
                    End If
                End If
            End If
        End If
        ' Makes sure the company text is not clipped by the exact row height when the logo is
        ' shorter than the text.
        If red.Height.Millimeter < headerVisina Then
            red.Height = Unit.FromMillimeter(headerVisina)
        End If
        If textHEader.Length > 2 OrElse bPredlozakFaktura.FakturaIspisNazivTvrtka Then
            ' The middle column takes what the two outer columns leave, e.g. 180 − (40 + 57.2) =
            ' 82.8 mm, so the three widths sum to sirinamargine.
            tablica.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (tablica.Columns(pozicijaLogo).Width.Millimeter + tablica.Columns(pozicijaTvrtka).Width.Millimeter))
        Else
            ' This branch handles a header that holds only a logo, which is vertically centred in
            ' its cell.
            red.Cells(pozicijaLogo).VerticalAlignment = VerticalAlignment.Center
            If bPredlozakFaktura.FakturaAutoLogoSize Then
                ' The logo height is converted from centimetres to millimetres and 0.2 mm is
                ' added. This replaces any height set earlier, since there is no text to fit.
                ' _AutoImageHeight is zero until an image has been measured.
                red.Height = Unit.FromMillimeter((bPredlozakFaktura.FakturaLogoVisina * 10) + 0.2)
            Else
                red.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
            End If

            Select Case bPredlozakFaktura.FakturaZaglavljeLogo
                Case 1
                    ' Centres the logo: with 180 mm and a 40 mm logo, column 0 is 90 − 20 = 70 mm
                    ' and column 2 is 180 − 40 − 70 = 70 mm.
                    tablica.Columns(0).Width = Unit.FromMillimeter((sirinamargine / 2) - ((tablica.Columns(pozicijaLogo).Width.Millimeter / 2)))
                    tablica.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(pozicijaLogo).Width.Millimeter - tablica.Columns(0).Width.Millimeter)
                Case 0
                    ' Placement 0 puts the logo in column 2, so column 0 collapses and column 1
                    ' takes the rest of the width.
                    tablica.Columns(0).Width = Unit.FromMillimeter(0)
                    tablica.Columns(1).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(pozicijaLogo).Width.Millimeter)
                Case 2
                    ' Placement 2 puts the logo in column 0, so column 1 collapses and column 2
                    ' fills the remainder.
                    tablica.Columns(1).Width = Unit.FromMillimeter(0)
                    tablica.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(pozicijaLogo).Width.Millimeter)
            End Select
        End If
        ' Draws a bottom border across all three columns of the single row, using the template's
        ' width in points and its ARGB colour.
        If bPredlozakFaktura.FakturaHeaderLinijaIspod Then tablica.SetEdge(0, 0, 3, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(bPredlozakFaktura.FakturaHeaderLinijaIspodWidth), New Color(bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.A, bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.R, bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.G, bPredlozakFaktura.FakturaHeaderLinijaIspodBoja.B))
        ' The header occupies HeaderDistance from the page top plus the row height, giving the
        ' offset below which body content can start.
        Return red.Height.Millimeter + sekcija.Document.DefaultPageSetup.HeaderDistance.Millimeter
    End Function

End Class
