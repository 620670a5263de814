' Builds the primary page header for the Narudzbenica template as a one-row, three-column MigraDoc
' table. The company's details go as text into one outer column, the logo into another, and the
' middle column takes the leftover width. Each text line is switched on by a flag on
' bPredlozakNarudzbenica and filled from bOpcijeTvrtka. The caller's TextMeasurement measures
' every line so the text column can be sized to the widest one. A logo's natural size, once read
' from its file, is cached in the fields _AutoImageWidth and _AutoImageHeight and reused by later
' calls.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports System.Text
Imports MigraDoc.DocumentObjectModel.Styles
Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Takes sirinamargine as the usable width in millimetres, since every column width below is
    ''' built from it with Unit.FromMillimeter. Returns the row's final height plus the page setup's
    ''' HeaderDistance, also in millimetres, so the result reaches from the page's top edge to the
    ''' bottom of the header. mjerac's font is changed along the way and left set to the body font
    ''' on return.
    ''' </summary>
    Private Function NarudzbenicaHeader(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double) As Double


        ' Body font for the detail lines. It is also the font mjerac holds while measuring those
        ' lines, so measured widths match what is printed.
        Dim tblFont As New Font(bPredlozakNarudzbenica.NarudzbenicaFontV.Name, bPredlozakNarudzbenica.NarudzbenicaFontV.Size) With {
            .Bold = bPredlozakNarudzbenica.NarudzbenicaFontV.Bold,
            .Underline = bPredlozakNarudzbenica.NarudzbenicaFontV.Underline,
            .Italic = bPredlozakNarudzbenica.NarudzbenicaFontV.Italic,
            .Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaBojaHeader.A, bPredlozakNarudzbenica.NarudzbenicaBojaHeader.R, bPredlozakNarudzbenica.NarudzbenicaBojaHeader.G, bPredlozakNarudzbenica.NarudzbenicaBojaHeader.B)
        }

        ' Separate font for the company name, which is printed as its own formatted run above the
        ' other lines. Both fonts take the same header colour.
        Dim tblFontNaziv As New Font(bPredlozakNarudzbenica.NarudzbenicaFontVNaziv.Name, bPredlozakNarudzbenica.NarudzbenicaFontVNaziv.Size) With {
            .Bold = bPredlozakNarudzbenica.NarudzbenicaFontVNaziv.Bold,
            .Underline = bPredlozakNarudzbenica.NarudzbenicaFontVNaziv.Underline,
            .Italic = bPredlozakNarudzbenica.NarudzbenicaFontVNaziv.Italic,
            .Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaBojaHeader.A, bPredlozakNarudzbenica.NarudzbenicaBojaHeader.R, bPredlozakNarudzbenica.NarudzbenicaBojaHeader.G, bPredlozakNarudzbenica.NarudzbenicaBojaHeader.B)
        }

        ' The table lives in the section's primary header, so it repeats on every page that uses
        ' that header.
        Dim tabela As Table = sekcija.Headers.Primary.AddTable
        tabela.TopPadding = 0
        ' Start with three equal columns. Later steps resize the text and logo columns and give
        ' the remainder to whichever column is left over.
        Dim jednacoma As Double = sirinamargine / 3
        tabela.AddColumn(Unit.FromMillimeter(jednacoma))
        tabela.AddColumn(Unit.FromMillimeter(jednacoma))
        tabela.AddColumn(Unit.FromMillimeter(jednacoma))

        Dim row As Row = tabela.AddRow()
        ' Exactly fixes the row at its height and does not grow it with content. The checks
        ' further down therefore raise row.Height by hand whenever the text block or logo is
        ' taller.
        row.HeightRule = RowHeightRule.Exactly
        row.Height = Unit.FromCentimeter(3)


        Dim textHeader As New StringBuilder
        ' Counts the lines that go into textHeader; the height estimate below is built from this
        ' count.
        Dim duzinaTekstaHeadera As Double = 0
        ' Widest measured line in millimetres; it later sets the width of the text column.
        Dim maxsirinateksta As Double = 0

        With textHeader
            If bPredlozakNarudzbenica.NarudzbenicaIspisNazivTvrtka = True Then
                ' The company name is measured in its own font only to widen maxsirinateksta. It
                ' is not appended to textHeader, and the body font is restored right after for
                ' every later measurement.
                mjerac.Font = tblFontNaziv.Clone
                If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Width
                mjerac.Font = tblFont.Clone

                ' Dodatno and Dodatno1 sit inside the company-name block, so they are printed only
                ' when the name is turned on.
                If bOpcijeTvrtka.Dodatno.Length > 0 Then
                    .Append(bOpcijeTvrtka.Dodatno)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.Dodatno, UnitType.Millimeter).Width
                End If

                If bOpcijeTvrtka.Dodatno1.Length > 0 Then
                    ' A line break goes in only when Dodatno already wrote something, so an empty
                    ' Dodatno leaves no blank first line.
                    If textHeader.ToString.Length > 0 Then
                        .Append(Environment.NewLine)
                    End If
                    .Append(bOpcijeTvrtka.Dodatno1)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.Dodatno1, UnitType.Millimeter).Width
                End If

                ' Ends the extra lines with a break so the address that may follow starts on a new
                ' line. With nothing written yet, nothing is added.
                If textHeader.ToString.Length > 0 Then
                    .Append(Environment.NewLine)
                End If
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisAdresaTvrtka = True Then
                .Append(bOpcijeTvrtka.DajPunuAdresu)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.DajPunuAdresu, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.DajPunuAdresu, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            ' Builds the city line: postal code and seat joined by a space when a postal code
            ' exists, then ", " and the country when that flag is on and a country is set. For
            ' example, "10000", "Zagreb" and "Hrvatska" give "10000 Zagreb, Hrvatska".
            If bPredlozakNarudzbenica.NarudzbenicaIspisSjedisteTvrtka = True Then
                Dim grad As String
                If bOpcijeTvrtka.Posta.Length > 0 Then
                    grad = bOpcijeTvrtka.Posta & " " & bOpcijeTvrtka.Sjediste
                Else
                    grad = bOpcijeTvrtka.Sjediste
                End If
                If bPredlozakNarudzbenica.NarudzbenicaIspisSjedisteDrzava = True Then
                    If bOpcijeTvrtka.Drzava.Length > 0 Then
                        grad = grad & ", " & bOpcijeTvrtka.Drzava
                    End If
                End If
                .Append(grad)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(grad, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(grad, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            If bPredlozakNarudzbenica.NarudzbenicaHeaderOIB = True Then
                If bOpcijeTvrtka.OIB.Length > 0 Then
                    .Append(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB, UnitType.Millimeter).Width
                    .Append(Environment.NewLine)
                End If
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisMBTvrtke = True And bOpcijeTvrtka.MB.Length > 0 Then
                .Append(bTrenutniJezik.MB & bOpcijeTvrtka.MB)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bTrenutniJezik.MB & bOpcijeTvrtka.MB, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bTrenutniJezik.MB & bOpcijeTvrtka.MB, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            ' The first IBAN, account and bank lines are followed by a second set from IBAN1,
            ' Ziro1 and Banka1 under the same flags. Each is skipped when its value is empty.
            If bPredlozakNarudzbenica.NarudzbenicaHeaderIBAN = True And bOpcijeTvrtka.IBAN.Length > 0 Then
                .Append(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisZiroTvrtka = True And bOpcijeTvrtka.Ziro.Length > 0 Then
                .Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisBanka = True AndAlso bOpcijeTvrtka.Banka.Length > 0 Then
                .Append(bOpcijeTvrtka.Banka)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.Banka, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            If bPredlozakNarudzbenica.NarudzbenicaHeaderIBAN = True And bOpcijeTvrtka.IBAN1.Length > 0 Then
                .Append(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN1, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisZiroTvrtka = True And bOpcijeTvrtka.Ziro1.Length > 0 Then
                .Append(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bTrenutniJezik.ZiroRacun & bOpcijeTvrtka.Ziro1, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisBanka = True AndAlso bOpcijeTvrtka.Banka1.Length > 0 Then
                .Append(bOpcijeTvrtka.Banka1)
                duzinaTekstaHeadera += 1
                If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.Banka1, UnitType.Millimeter).Width
                .Append(Environment.NewLine)
            End If


            If bPredlozakNarudzbenica.NarudzbenicaIspisKontaktTvrtka = True Then
                If bOpcijeTvrtka.Kontakt.Length > 0 Then
                    .Append(bOpcijeTvrtka.Kontakt)
                    .Append(Environment.NewLine)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.Kontakt, UnitType.Millimeter).Width
                End If
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisMail = True Then
                If bOpcijeTvrtka.Mail.Length > 0 Then
                    .Append(bOpcijeTvrtka.Mail)
                    .Append(Environment.NewLine)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString(bOpcijeTvrtka.Mail, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString(bOpcijeTvrtka.Mail, UnitType.Millimeter).Width
                End If
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisTelefon = True Then
                If bOpcijeTvrtka.Telefon.Length > 0 Then
                    ' The "Tel : ", "Mob : " and "Fax : " prefixes are fixed text, not taken from
                    ' bTrenutniJezik like the OIB, MB, IBAN and account labels.
                    .Append("Tel : " & bOpcijeTvrtka.Telefon)
                    .Append(Environment.NewLine)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString("Tel : " & bOpcijeTvrtka.Telefon, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString("Tel : " & bOpcijeTvrtka.Telefon, UnitType.Millimeter).Width
                End If
            End If

            If bPredlozakNarudzbenica.NarudzbenicaIspisMobitel = True Then
                If bOpcijeTvrtka.Mobitel.Length > 0 Then
                    .Append("Mob : " & bOpcijeTvrtka.Mobitel)
                    .Append(Environment.NewLine)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString("Mob : " & bOpcijeTvrtka.Mobitel, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString("Mob : " & bOpcijeTvrtka.Mobitel, UnitType.Millimeter).Width
                End If
            End If

            ' Fax is the last possible line and gets no trailing break.
            If bPredlozakNarudzbenica.NarudzbenicaIspisFax = True Then
                If bOpcijeTvrtka.Fax.Length > 0 Then
                    .Append("Fax : " & bOpcijeTvrtka.Fax)
                    duzinaTekstaHeadera += 1
                    If maxsirinateksta < mjerac.MeasureString("Fax : " & bOpcijeTvrtka.Fax, UnitType.Millimeter).Width Then maxsirinateksta = mjerac.MeasureString("Fax : " & bOpcijeTvrtka.Fax, UnitType.Millimeter).Width
                End If
            End If
        End With

        ' Adds the width of "AA" in the body font as side padding, so the widest line does not
        ' touch the column edge.
        maxsirinateksta = maxsirinateksta + mjerac.MeasureString("AA", UnitType.Millimeter).Width


        Dim tekstheadera As String = textHeader.ToString
        ' Two spaces stand for "no text". The checks on length 2 further down rely on this, with the
        ' company name off, so any real header text of two characters or fewer is handled as if
        ' there were none.
        If tekstheadera.Length = 0 Then tekstheadera = "  "

        ' Estimates the text block's height as one body line height times the line count. At least
        ' one line is counted even when there is none, and the company name's own height is added
        ' when it is shown. For example, 4 lines of 4 mm with a 6 mm name give 22 mm.
        Dim visinaNazivaTvrtke As Double = mjerac.MeasureString("A", UnitType.Millimeter).Height * Math.Max(duzinaTekstaHeadera, 1)
        If bPredlozakNarudzbenica.NarudzbenicaIspisNazivTvrtka = True Then
            mjerac.Font = tblFontNaziv.Clone
            visinaNazivaTvrtke += mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Height
            mjerac.Font = tblFont.Clone
        End If

        ' kolona is the text column and logokolona the logo column. NarudzbenicaZaglavljeTekst 0
        ' or 1 puts text left and logo right, and 2 swaps them. Any other value leaves both at the
        ' Integer default 0.
        Dim cell As Cell
        Dim kolona As Integer
        Dim logokolona As Integer
        Select Case bPredlozakNarudzbenica.NarudzbenicaZaglavljeTekst
            Case 0, 1
                kolona = 0
                logokolona = 2
            Case 2
                kolona = 2
                logokolona = 0
        End Select

        ' The text cell is filled only when there are real detail lines or the company name is on.
        ' The name goes first as a formatted run ending in a line break, then the plain lines
        ' follow in the "Header" style.
        If tekstheadera.Length > 2 OrElse bPredlozakNarudzbenica.NarudzbenicaIspisNazivTvrtka Then
            cell = row.Cells(kolona)
            Dim par As Paragraph = cell.AddParagraph
            If bPredlozakNarudzbenica.NarudzbenicaIspisNazivTvrtka = True Then
                par.AddFormattedText(bOpcijeTvrtka.NazivTvrtke & vbNewLine, tblFontNaziv.Clone)
            End If
            par.AddText(tekstheadera)
            par.Style = "Header"
        End If

        row.Cells(kolona).VerticalAlignment = Tables.VerticalAlignment.Center
        ' The text column is sized to the widest line plus 10%. For example, a 50 mm widest line
        ' gives a 55 mm column. This also runs when no text was added, leaving a column about the
        ' width of the padding.
        tabela.Columns(kolona).Width = Unit.FromMillimeter(maxsirinateksta + (maxsirinateksta * 10 / 100))
        If bPredlozakNarudzbenica.NarudzbenicaLOGO = True Then

            ' With no text at all, the text-column choice no longer matters.
            ' NarudzbenicaZaglavljeLogo then places the logo directly: 0 puts it in the right
            ' column, 1 in the middle and 2 in the left.
            If tekstheadera.Length = 2 AndAlso Not bPredlozakNarudzbenica.NarudzbenicaIspisNazivTvrtka Then
                Select Case bPredlozakNarudzbenica.NarudzbenicaZaglavljeLogo
                    Case 0
                        logokolona = 2
                    Case 1
                        logokolona = 1
                    Case 2
                        logokolona = 0
                End Select
            End If

            ' Without a logo file on disk, no image is added and the logo column keeps whatever
            ' width it already has.
            If File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.LogoPathString)) = True Then
                Dim logo As Shapes.Image = row.Cells(logokolona).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.LogoPathString))


                ' In the fixed-size mode the template's centimetre values set the logo size, and
                ' the logo column is made exactly as wide as the logo. The row grows to the logo
                ' height only when that exceeds the text block; both sides are compared in
                ' millimetres.
                If bPredlozakNarudzbenica.NarudzbenicaAutoLogoSize = True Then
                    logo.Height = Unit.FromCentimeter(bPredlozakNarudzbenica.NarudzbenicaLogoVisina)
                    logo.Width = Unit.FromCentimeter(bPredlozakNarudzbenica.NarudzbenicaLogoSirina)
                    tabela.Columns(logokolona).Width = logo.Width

                    If Unit.FromCentimeter(bPredlozakNarudzbenica.NarudzbenicaLogoVisina).Millimeter > visinaNazivaTvrtke Then
                        row.Height = Unit.FromCentimeter(bPredlozakNarudzbenica.NarudzbenicaLogoVisina)
                    End If
                Else

                    ' Otherwise the image's natural size is read once through PdfSharp, converted
                    ' from points to millimetres and cached in the class fields. While
                    ' _AutoImageWidth is non-zero, later calls reuse the cached size without
                    ' opening the file.
                    If _AutoImageWidth = 0 Then
                        Dim imdw As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.LogoPathString))

                        _AutoImageWidth = XUnit.FromPoint(imdw.Size.Width).Millimeter
                        _AutoImageHeight = XUnit.FromPoint(imdw.Size.Height).Millimeter
                        imdw.Dispose()
                    End If

                    tabela.Columns(logokolona).Width = Unit.FromMillimeter(_AutoImageWidth)
                    ' Alignment 0 or 1 puts the logo at the column's left edge, and 2 right-aligns
                    ' it, matching the side the logo normally sits on.
                    Select Case bPredlozakNarudzbenica.NarudzbenicaZaglavljeLogo
                        Case 0, 1
                            tabela.Columns(logokolona).Format.Alignment = ParagraphAlignment.Left
                            logo.Left = Unit.FromMillimeter(0)
                        Case 2
                            tabela.Columns(logokolona).Format.Alignment = ParagraphAlignment.Right
                    End Select
                    If Me._AutoImageHeight > visinaNazivaTvrtke Then row.Height = Unit.FromMillimeter(_AutoImageHeight)
                End If
            End If

        End If
        ' Whatever the logo did, the row is never lower than the estimated text block, so the text
        ' is not cut off under the Exactly height rule.
        If row.Height.Millimeter < visinaNazivaTvrtke Then row.Height = Unit.FromMillimeter(visinaNazivaTvrtke)
        If tekstheadera.Length > 2 OrElse bPredlozakNarudzbenica.NarudzbenicaIspisNazivTvrtka Then
            ' With text present, the middle column takes what the two outer columns leave. For
            ' example, 180 mm of width with a 55 mm text column and a 40 mm logo column leaves 85
            ' mm in the middle.
            tabela.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (tabela.Columns(logokolona).Width.Millimeter + tabela.Columns(kolona).Width.Millimeter))
        Else
            ' With no text, the row is sized to the logo alone, overriding the heights set above,
            ' and the logo is centred vertically.
            row.Cells(logokolona).VerticalAlignment = Tables.VerticalAlignment.Center

            If bPredlozakNarudzbenica.NarudzbenicaAutoLogoSize = True Then
                ' NarudzbenicaLogoVisina is in centimetres, hence the factor of 10. The extra 0.2
                ' mm is added to the logo height in both modes; for example, 2.5 cm gives a 25.2
                ' mm row.
                row.Height = Unit.FromMillimeter((bPredlozakNarudzbenica.NarudzbenicaLogoVisina * 10) + 0.2)
            Else
                row.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
            End If

            ' The columns the logo does not use share the rest of the width. With logo position 0
            ' the left column is set to zero and the middle takes the rest. With 2 the middle is
            ' set to zero and the right takes the rest.
            Select Case bPredlozakNarudzbenica.NarudzbenicaZaglavljeLogo

                Case 0
                    tabela.Columns(0).Width = Unit.FromMillimeter(0)
                    tabela.Columns(1).Width = Unit.FromMillimeter(sirinamargine - tabela.Columns(logokolona).Width.Millimeter)
                Case 1
                    ' With the logo centred, the two outer columns split the rest evenly. For
                    ' example, 180 mm of width with a 40 mm logo gives 70 mm on each side.
                    tabela.Columns(0).Width = Unit.FromMillimeter((sirinamargine / 2) - (tabela.Columns(logokolona).Width.Millimeter / 2))
                    tabela.Columns(2).Width = Unit.FromMillimeter(sirinamargine - (tabela.Columns(logokolona).Width.Millimeter) - tabela.Columns(0).Width.Millimeter)
                Case 2
                    tabela.Columns(1).Width = Unit.FromMillimeter(0)
                    tabela.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tabela.Columns(logokolona).Width.Millimeter)

            End Select

        End If

        If bPredlozakNarudzbenica.NarudzbenicaHeaderLinijaIspod = True Then
            ' Draws one bottom border under all three cells of the single row, starting at column
            ' 0, row 0 and covering 3 columns by 1 row. Its width in points and its colour come
            ' from the template.
            tabela.SetEdge(0, 0, 3, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(bPredlozakNarudzbenica.NarudzbenicaHeaderLinijaIspodWidth), New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaHeaderLinijaIspodBoja.A, bPredlozakNarudzbenica.NarudzbenicaHeaderLinijaIspodBoja.R, bPredlozakNarudzbenica.NarudzbenicaHeaderLinijaIspodBoja.G, bPredlozakNarudzbenica.NarudzbenicaHeaderLinijaIspodBoja.B))
        End If

        Return row.Height.Millimeter + sekcija.Document.DefaultPageSetup.HeaderDistance.Millimeter
    End Function

End Class
