' Builds the page header for this document type as a single-row, three-column table in the
' section's primary header. One outer column holds the company text block and the other holds an
' optional logo. The text block is assembled from template flags (bPredlozakOtpremnica), company
' data (bOpcijeTvrtka) and language strings (bTrenutniJezik). Its lines are measured with the
' caller's TextMeasurement to size the text column and to estimate the row height. Logo dimensions
' read from the image file are cached in _AutoImageWidth/_AutoImageHeight and reused by later
' calls on the same Exporter. The method returns the space the header takes in millimetres.
Imports System.IO

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Shapes
Imports System.Text
Imports PdfSharp.Drawing
Imports NPOI.SS.UserModel

Partial Public Class Exporter
    Implements IDisposable

#Region "Otpremnica"

    ''' <summary>
    ''' sirinamargine is the usable width in millimetres, and every column width is derived from it.
    ''' The return value is the row height plus the default header distance, in millimetres. The
    ''' method changes mjerac.Font and leaves it set to a clone of FontV.
    ''' </summary>
    Private Function OtpremnicaHeader(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double) As Double
        Dim ispis_lijevo As Integer
        Dim ispis_desno As Integer

        ' FontV is used for every text line except the company name, and FontVNaziv only for the
        ' name. Both take the template's header colour, so the whole block shares one colour.
        Dim FontV As Font = New Font(bPredlozakOtpremnica.OtpremnicaFontV.Name, bPredlozakOtpremnica.OtpremnicaFontV.Size)
        FontV.Bold = bPredlozakOtpremnica.OtpremnicaFontV.Bold
        FontV.Underline = bPredlozakOtpremnica.OtpremnicaFontV.Underline
        FontV.Italic = bPredlozakOtpremnica.OtpremnicaFontV.Italic
        FontV.Color = New Color(bPredlozakOtpremnica.OtpremnicaBojaHeader.A, bPredlozakOtpremnica.OtpremnicaBojaHeader.R, bPredlozakOtpremnica.OtpremnicaBojaHeader.G, bPredlozakOtpremnica.OtpremnicaBojaHeader.B)

        Dim FontVNaziv As Font = New Font(bPredlozakOtpremnica.OtpremnicaFontVNaziv.Name, bPredlozakOtpremnica.OtpremnicaFontVNaziv.Size)
        FontVNaziv.Bold = bPredlozakOtpremnica.OtpremnicaFontVNaziv.Bold
        FontVNaziv.Underline = bPredlozakOtpremnica.OtpremnicaFontVNaziv.Underline
        FontVNaziv.Italic = bPredlozakOtpremnica.OtpremnicaFontVNaziv.Italic
        FontVNaziv.Color = New Color(bPredlozakOtpremnica.OtpremnicaBojaHeader.A, bPredlozakOtpremnica.OtpremnicaBojaHeader.R, bPredlozakOtpremnica.OtpremnicaBojaHeader.G, bPredlozakOtpremnica.OtpremnicaBojaHeader.B)

        ' The three equal columns are only a starting point: the text, logo and middle columns are
        ' all resized further down.
        Dim Tabela As MigraDoc.DocumentObjectModel.Tables.Table = sekcija.Headers.Primary.AddTable
        Tabela.TopPadding = 0
        Dim SirinaPola As Double
        SirinaPola = sirinamargine / 3
        Tabela.AddColumn(Unit.FromMillimeter(SirinaPola))
        Tabela.AddColumn(Unit.FromMillimeter(SirinaPola))
        Tabela.AddColumn(Unit.FromMillimeter(SirinaPola))
        ' The row starts at exactly 3 cm and is later raised to fit the estimated text height or
        ' the logo height. In the logo-only layout it is overwritten outright.
        Dim red = Tabela.AddRow
        red.HeightRule = RowHeightRule.Exactly
        red.Height = Unit.FromCentimeter(3)

        ' VL_tekst collects the lines separated by vbCrLf and vatl_broj counts them for the height
        ' estimate. std_sirinaheadera keeps the widest measured line in millimetres, which later
        ' sets the text column width.
        Dim VL_tekst As New StringBuilder
        Dim vatl_broj As Double = 0
        Dim std_sirinaheadera As Double = 0
        With VL_tekst
            If bPredlozakOtpremnica.OtpremnicaIspisNazivTvrtka Then
                ' The name is only measured here, in its own font, and is not appended to
                ' VL_tekst. It is added later as a separate formatted run, so it counts toward
                ' width but not toward vatl_broj.
                mjerac.Font = FontVNaziv.Clone
                If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width
                mjerac.Font = FontV.Clone

                If bOpcijeTvrtka.Dodatno.Length > 0 Then
                    .Append(bOpcijeTvrtka.Dodatno)
                    vatl_broj += 1
                    If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width
                End If

                If bOpcijeTvrtka.Dodatno1.Length > 0 Then
                    ' The break is added only when Dodatno already produced text, so Dodatno1
                    ' alone does not start with an empty line.
                    If .ToString.Length > 0 Then .Append(vbCrLf)
                    .Append(bOpcijeTvrtka.Dodatno1)
                    vatl_broj += 1
                    If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width
                End If

                ' Closes the extra lines so the address or later lines start on a new line. When
                ' neither extra line exists, nothing is added.
                If .ToString.Length > 0 Then .Append(vbCrLf)
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisAdresaTvrtka Then
                .Append(bOpcijeTvrtka.DajPunuAdresu)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.DajPunuAdresu, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.DajPunuAdresu, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisSjedisteTvrtka Then
                Dim posta As String
                If bOpcijeTvrtka.Posta.Length > 0 Then
                    posta = bOpcijeTvrtka.Posta & " " & bOpcijeTvrtka.Sjediste
                Else
                    posta = bOpcijeTvrtka.Sjediste
                End If

                If bPredlozakOtpremnica.OtpremnicaIspisSjedisteDrzava AndAlso bOpcijeTvrtka.Drzava.Length > 0 Then posta = posta & ", " & bOpcijeTvrtka.Drzava

                .Append(posta)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(posta, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(posta, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If

            If bPredlozakOtpremnica.OtpremnicaHeaderOIB AndAlso bOpcijeTvrtka.OIB.Length > 0 Then
                .Append(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If
            If bPredlozakOtpremnica.OtpremnicaIspisMBTvrtke And bOpcijeTvrtka.MB.Length > 0 Then
                .Append(bTrenutniJezik.MB & bOpcijeTvrtka.MB)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bTrenutniJezik.MB & bOpcijeTvrtka.MB, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bTrenutniJezik.MB & bOpcijeTvrtka.MB, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If

            If bPredlozakOtpremnica.OtpremnicaHeaderIBAN And bOpcijeTvrtka.IBAN.Length > 0 Then
                .Append(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisZiroTvrtka And bOpcijeTvrtka.Ziro.Length > 0 Then
                .Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If
            If bPredlozakOtpremnica.OtpremnicaIspisBanka AndAlso bOpcijeTvrtka.Banka.Length > 0 Then
                .Append(bOpcijeTvrtka.Banka)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If

            ' The second IBAN, Ziro and Banka entries reuse the same template flags as the first
            ' ones, so each flag turns both accounts on or off together.
            If bPredlozakOtpremnica.OtpremnicaHeaderIBAN And bOpcijeTvrtka.IBAN1.Length > 0 Then
                .Append(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisZiroTvrtka And bOpcijeTvrtka.Ziro1.Length > 0 Then
                .Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If
            If bPredlozakOtpremnica.OtpremnicaIspisBanka AndAlso bOpcijeTvrtka.Banka1.Length > 0 Then
                .Append(bOpcijeTvrtka.Banka1)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width
                .Append(vbCrLf)
            End If
            ' Contact, mail, phone and mobile lines end with a break. The fax line, last in the
            ' block, has none, so the text does not end in an empty line when fax is printed.
            If bPredlozakOtpremnica.OtpremnicaIspisKontaktTvrtka AndAlso bOpcijeTvrtka.Kontakt.Length > 0 Then
                .Append(bOpcijeTvrtka.Kontakt)
                .Append(vbCrLf)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisMail AndAlso bOpcijeTvrtka.Mail.Length > 0 Then
                .Append(bOpcijeTvrtka.Mail)
                .Append(vbCrLf)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString(bOpcijeTvrtka.Mail, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString(bOpcijeTvrtka.Mail, UnitType.Millimeter).Width
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisTelefon AndAlso bOpcijeTvrtka.Telefon.Length > 0 Then
                .Append("Tel : " & bOpcijeTvrtka.Telefon)
                .Append(vbCrLf)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString("Tel : " & bOpcijeTvrtka.Telefon, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString("Tel : " & bOpcijeTvrtka.Telefon, UnitType.Millimeter).Width
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisMobitel AndAlso bOpcijeTvrtka.Mobitel.Length > 0 Then
                .Append("Mob : " & bOpcijeTvrtka.Mobitel)
                .Append(vbCrLf)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString("Mob : " & bOpcijeTvrtka.Mobitel, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString("Mob : " & bOpcijeTvrtka.Mobitel, UnitType.Millimeter).Width
            End If

            If bPredlozakOtpremnica.OtpremnicaIspisFax AndAlso bOpcijeTvrtka.Fax.Length > 0 Then
                .Append("Fax : " & bOpcijeTvrtka.Fax)
                vatl_broj += 1
                If std_sirinaheadera < mjerac.MeasureString("Fax : " & bOpcijeTvrtka.Fax, UnitType.Millimeter).Width Then std_sirinaheadera = mjerac.MeasureString("Fax : " & bOpcijeTvrtka.Fax, UnitType.Millimeter).Width
            End If
        End With
        ' Adds the width of "AA" in FontV as padding, so the widest line does not touch the cell
        ' edge.
        std_sirinaheadera += mjerac.MeasureString("AA", UnitType.Millimeter).Width

        Dim VL_tekst1 As String = VL_tekst.ToString
        ' An empty block becomes two spaces. Below, Length > 2 means there is real text and Length
        ' = 2 selects the logo-only layout.
        If VL_tekst1.Length = 0 Then VL_tekst1 = "  "
        Dim VL_H As Double
        ' Height estimate is one FontV line height per counted line (at least one), plus the
        ' name's height in its own font. For example, 5 lines at 4 mm plus a 5 mm name gives 25
        ' mm.
        VL_H = mjerac.MeasureString("A", UnitType.Millimeter).Height * Math.Max(vatl_broj, 1)
        If bPredlozakOtpremnica.OtpremnicaIspisNazivTvrtka Then
            mjerac.Font = FontVNaziv.Clone
            VL_H += mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Height
            mjerac.Font = FontV.Clone
        End If


        ' Values 0 and 1 put the text in column 0 and the logo in column 2, and 2 swaps them. Any
        ' other value leaves both indices at 0.
        Dim odabir_textpoz = bPredlozakOtpremnica.OtpremnicaZaglavljeTekst
        Select Case odabir_textpoz

            Case 0, 1
                ispis_lijevo = 0
                ispis_desno = 2
            Case 2
                ispis_lijevo = 2
                ispis_desno = 0
        End Select


        ' The cell gets the name as a formatted run in FontVNaziv followed by the plain block,
        ' with the "Header" style on the paragraph.
        If VL_tekst1.Length > 2 OrElse bPredlozakOtpremnica.OtpremnicaIspisNazivTvrtka Then
            Dim VL As Paragraph = red.Cells(ispis_lijevo).AddParagraph
            If bPredlozakOtpremnica.OtpremnicaIspisNazivTvrtka Then VL.AddFormattedText(bOpcijeTvrtka.NazivTvrtke & vbCrLf, FontVNaziv.Clone)
            VL.AddText(VL_tekst1)
            VL.Style = "Header"

        End If

        red(ispis_lijevo).VerticalAlignment = MigraDoc.DocumentObjectModel.Tables.VerticalAlignment.Center
        ' The text column is the widest line plus 10%: a 60 mm line gives 66 mm. With no text this
        ' is still based on the "AA" padding alone.
        Tabela.Columns(ispis_lijevo).Width = Unit.FromMillimeter(std_sirinaheadera + (std_sirinaheadera * 0.1))

        ' With no text and no name, the logo position comes from OtpremnicaZaglavljeLogo instead:
        ' 0 puts it in column 2, 1 in column 1, 2 in column 0.
        If bPredlozakOtpremnica.OtpremnicaLOGO Then
            If VL_tekst1.Length = 2 AndAlso Not bPredlozakOtpremnica.OtpremnicaIspisNazivTvrtka Then
                Select Case bPredlozakOtpremnica.OtpremnicaZaglavljeLogo
                    Case 0
                        ispis_desno = 2
                    Case 1
                        ispis_desno = 1

                    Case 2
                        ispis_desno = 0


                End Select
            End If

            ' No image is added when the resolved logo file is missing, and the logo column then
            ' keeps the width it already had.
            If File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.LogoPathString)) Then
                Dim Logo As Image
                Logo = red.Cells(ispis_desno).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.LogoPathString))
                ' Fixed size: template height and width, in centimetres, are set on the image, and
                ' the logo column takes the image width. The row grows only if the logo is taller
                ' than the text estimate.
                If bPredlozakOtpremnica.OtpremnicaAutoLogoSize Then
                    Logo.SetValue("Height", Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaLogoVisina))
                    Logo.SetValue("Width", Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaLogoSirina))
                    Tabela.Columns(ispis_desno).Width = Logo.Width
                    If Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaLogoVisina).Millimeter > VL_H Then red.Height = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaLogoVisina)


                Else
                    ' Natural size: the file is opened once with PdfSharp, its size in points is
                    ' converted to millimetres and cached in the fields. Later calls on this
                    ' instance reuse the cache without reading the file again.
                    If _AutoImageWidth = 0 Then
                        Dim myImage As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.LogoPathString))
                        _AutoImageWidth = XUnit.FromPoint(myImage.Size.Width).Millimeter
                        _AutoImageHeight = XUnit.FromPoint(myImage.Size.Height).Millimeter
                        myImage.Dispose()
                    End If

                    Tabela.Columns(ispis_desno).Width = Unit.FromMillimeter(_AutoImageWidth)
                    ' Positions 0 and 1 left-align the logo column and pin the image to its left
                    ' edge, and position 2 right-aligns it.
                    Select Case bPredlozakOtpremnica.OtpremnicaZaglavljeLogo
                        Case 0, 1
                            Tabela.Columns(ispis_desno).Format.Alignment = ParagraphAlignment.Left
                            Logo.Left = Unit.FromMillimeter(0)
                        Case 2
                            Tabela.Columns(ispis_desno).Format.Alignment = ParagraphAlignment.Right
                    End Select
                    If _AutoImageHeight > VL_H Then red.Height = Unit.FromMillimeter(_AutoImageHeight)


                End If
            End If
        End If

        ' Ensures the row is never lower than the estimated text height, whichever branch set it
        ' above.
        If red.Height.Millimeter < VL_H Then red.Height = Unit.FromMillimeter(VL_H)

        ' With text present, the middle column takes what is left of the usable width. For
        ' example, 180 − (40 logo + 66 text) = 74 mm.
        If VL_tekst1.Length > 2 OrElse bPredlozakOtpremnica.OtpremnicaIspisNazivTvrtka Then
            Tabela.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (Tabela.Columns(ispis_desno).Width.Millimeter + Tabela.Columns(ispis_lijevo).Width.Millimeter))
        Else
            ' Logo-only layout: row height is replaced by the logo height plus 0.2 mm.
            ' OtpremnicaLogoVisina is in centimetres, so 2.5 gives 25.2 mm. If the cached size was
            ' never read, this is just 0.2 mm.
            red(ispis_desno).VerticalAlignment = MigraDoc.DocumentObjectModel.Tables.VerticalAlignment.Center

            If bPredlozakOtpremnica.OtpremnicaAutoLogoSize Then
                red.Height = Unit.FromMillimeter(bPredlozakOtpremnica.OtpremnicaLogoVisina * 10 + 0.2)
            Else
                red.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
            End If

            ' Column widths surround the logo. In case 0 column 0 is zeroed and column 1 takes the
            ' rest. In case 2 column 1 is zeroed and column 2 takes the rest. In case 1 the logo
            ' is centred: width 180 and logo 40 give 70 mm on each side.
            Select Case bPredlozakOtpremnica.OtpremnicaZaglavljeLogo
                Case 0
                    Tabela.Columns(0).Width = Unit.FromMillimeter(0)
                    Tabela.Columns(1).Width = Unit.FromMillimeter(sirinamargine - Tabela.Columns(ispis_desno).Width.Millimeter)
                Case 1
                    Tabela.Columns(0).Width = Unit.FromMillimeter(sirinamargine / 2 - Tabela.Columns(ispis_desno).Width.Millimeter / 2)
                    Tabela.Columns(2).Width = Unit.FromMillimeter(sirinamargine - Tabela.Columns(ispis_desno).Width.Millimeter - Tabela.Columns(0).Width.Millimeter)
                Case 2
                    Tabela.Columns(1).Width = Unit.FromMillimeter(0)
                    Tabela.Columns(2).Width = Unit.FromMillimeter(sirinamargine - Tabela.Columns(ispis_desno).Width.Millimeter)
            End Select
        End If


        ' The bottom edge is drawn across all three columns of the single row. Its width is in
        ' points and its colour comes from the template.
        If bPredlozakOtpremnica.OtpremnicaHeaderLinijaIspod Then
            Tabela.SetEdge(0, 0, 3, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaHeaderLinijaIspodWidth), New Color(bPredlozakOtpremnica.OtpremnicaHeaderLinijaIspodBoja.A, bPredlozakOtpremnica.OtpremnicaHeaderLinijaIspodBoja.R, bPredlozakOtpremnica.OtpremnicaHeaderLinijaIspodBoja.G, bPredlozakOtpremnica.OtpremnicaHeaderLinijaIspodBoja.B))

        End If
        ' Uses the document's default page setup rather than the section's own, so the returned
        ' space reflects the default header distance.
        Return red.Height.Millimeter + sekcija.Document.DefaultPageSetup.HeaderDistance.Millimeter

    End Function

#End Region

End Class
