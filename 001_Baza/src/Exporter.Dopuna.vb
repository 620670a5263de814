Option Strict Off
Option Explicit On

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.DocumentObjectModel.Tables
Imports PdfSharp.Drawing

' Exporter's Dispose, the report header (OstaloHeader), the offer's header and footer (twins of
' FakturaHeader and FakturaFooter, reading bPredlozakPonuda) and the footer texts built from each
' template's Footer* settings.
Partial Public Class Exporter
    Implements IDisposable

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Header of the books, cards and lists: the company's name (with the date at the right tab of
    ''' the "Header" style), address, town and OIB, in the font the caller set on mjerac. Returns
    ''' its height plus the page's header distance, in millimetres.
    ''' </summary>
    Private Function OstaloHeader(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double) As Double
        ' The name and today's date share the first line, separated by a tab. Each later part
        ' starts on a new line.
        Dim tekst As New System.Text.StringBuilder(bOpcijeTvrtka.NazivTvrtke & vbTab & Format(Date.Today, "dd.MM.yyyy"))
        ' Trim removes the joining space when Posta or Sjediste is empty. When both are empty the
        ' town becomes an empty string and the loop skips it.
        Dim grad As String = (bOpcijeTvrtka.Posta & " " & bOpcijeTvrtka.Sjediste).Trim
        ' The OIB part is an empty string when the company has no OIB, so the label never prints
        ' without a number.
        For Each dio As String In {bOpcijeTvrtka.DajPunuAdresu(), grad, If(bOpcijeTvrtka.OIB.Length > 0, bTrenutniJezik.OIB_TEXT & bOpcijeTvrtka.OIB, "")}
            ' Only non-empty parts are appended, so a missing address or town leaves no blank line
            ' in the header.
            If dio.Length > 0 Then tekst.Append(vbNewLine & dio)
        Next
        Dim paragraf As Paragraph = sekcija.Headers.Primary.AddParagraph(tekst.ToString)
        paragraf.Style = "Header"
        ' The paragraph gets a clone of the measuring font. The printed text and the height
        ' returned below therefore come from the same font, and the style supplies the rest of the
        ' format.
        paragraf.Format.Font = mjerac.Font.Clone
        ' The text holds line breaks, so the measured height spans every line. HeaderDistance is
        ' added because the header starts that far below the top edge. ExportDnevniUtrzak uses the
        ' sum as the section's top margin. Example: three lines at 4 mm each with a 12.5 mm header
        ' distance return 24.5 mm.
        Return mjerac.MeasureString(tekst.ToString, UnitType.Millimeter).Height + sekcija.Document.DefaultPageSetup.HeaderDistance.Millimeter
    End Function

    ''' <summary>
    ''' The company's details chosen by a template's Footer* settings, in four lines (name and
    ''' address, contacts, numbers and bank, capital and responsible person); empty lines are left out.
    ''' </summary>
    Private Function DajFooterString(ime As Boolean, adresa As Boolean, sjediste As Boolean, drzava As Boolean, telefon As Boolean, mobitel As Boolean, email As Boolean, web As Boolean, fax As Boolean, oib As Boolean, mbs As Boolean, iban As Boolean, ziro As Boolean, banka As Boolean, kapital As Boolean, osoba As Boolean) As String
        Dim t = bOpcijeTvrtka
        ' Four groups in output order. An entry is empty when its flag is off. Entries with a
        ' label also stay empty when the company value is empty, so no bare "Tel : " is produced.
        Dim redovi()() As String = {
            New String() {If(ime, t.NazivTvrtke, ""), If(adresa, t.DajPunuAdresu(), ""), If(sjediste, (t.Posta & " " & t.Sjediste).Trim, ""), If(drzava, t.Drzava, "")},
            New String() {If(telefon AndAlso t.Telefon.Length > 0, "Tel : " & t.Telefon, ""), If(mobitel AndAlso t.Mobitel.Length > 0, "Mob : " & t.Mobitel, ""), If(fax AndAlso t.Fax.Length > 0, "Fax : " & t.Fax, ""), If(email, t.Mail, ""), If(web, t.WEB, "")},
            New String() {If(oib AndAlso t.OIB.Length > 0, bTrenutniJezik.OIB_TEXT & t.OIB, ""), If(mbs AndAlso t.MBS.Length > 0, "MBS: " & t.MBS, ""), If(iban AndAlso t.IBAN.Length > 0, bTrenutniJezik.IBAN_TEXT & t.IBAN, ""), If(ziro AndAlso t.Ziro.Length > 0, bTrenutniJezik.ZiroRacun & t.Ziro, ""), If(banka, t.Banka, "")},
            New String() {If(kapital AndAlso t.TemeljniKapital.Length > 0, "Temeljni kapital: " & t.TemeljniKapital, ""), If(osoba AndAlso t.OdgovornaOsoba.Length > 0, "Odgovorna osoba: " & t.OdgovornaOsoba, "")}}
        ' Within a group, non-empty entries are joined with ", ". Groups left empty are dropped,
        ' and the rest are joined with line breaks. Example: with only the name and phone flags
        ' on, the result is the name, a line break, then "Tel : " and the number. With every flag
        ' off the result is an empty string.
        Return String.Join(vbNewLine, redovi.Select(Function(r) String.Join(", ", r.Where(Function(d) Not String.IsNullOrEmpty(d)))).Where(Function(r) r.Length > 0))
    End Function

    ''' <summary>
    ''' Passes bPredlozakFaktura's flags in DajFooterString's parameter order, which differs from
    ''' the output order: web is passed before fax, while fax prints right after the mobile number.
    ''' ExportDnevniUtrzak uses this text as its page footer.
    ''' </summary>
    Private Function DajFooterStringFaktura() As String
        With bPredlozakFaktura
            Return DajFooterString(.FakturaFooterImeTvrtke, .FakturaFooterAdresa, .FakturaFooterSjediste, .FakturaFooterDrzava, .FakturaFooterTelefon, .FakturaFooterMobitel, .FakturaFooterEmail, .FakturaFooterWeb, .FakturaFooterFax, .FakturaFooterOIB, .FakturaFooterMBS, .FakturaFooterIBAN, .FakturaFooterZiro, .FakturaFooterBanka, .FakturaFooterTemeljniKapital, .FakturaFooterOdgovornaOsoba)
        End With
    End Function

    ''' <summary>
    ''' Same mapping for bPredlozakOtpremnica. All sixteen parameters are Boolean, so a swapped
    ''' argument still compiles and shows or hides the wrong detail.
    ''' </summary>
    Private Function DajFooterStringOtpremnica() As String
        With bPredlozakOtpremnica
            Return DajFooterString(.OtpremnicaFooterImeTvrtke, .OtpremnicaFooterAdresa, .OtpremnicaFooterSjediste, .OtpremnicaFooterDrzava, .OtpremnicaFooterTelefon, .OtpremnicaFooterMobitel, .OtpremnicaFooterEmail, .OtpremnicaFooterWeb, .OtpremnicaFooterFax, .OtpremnicaFooterOIB, .OtpremnicaFooterMBS, .OtpremnicaFooterIBAN, .OtpremnicaFooterZiro, .OtpremnicaFooterBanka, .OtpremnicaFooterTemeljniKapital, .OtpremnicaFooterOdgovornaOsoba)
        End With
    End Function

    ''' <summary>
    ''' The IBAN argument is the constant False, so this footer never shows an IBAN whatever
    ''' bPredlozakNarudzbenica holds.
    ''' </summary>
    Private Function DajFooterStringNarudzbenica() As String
        With bPredlozakNarudzbenica
            Return DajFooterString(.NarudzbenicaFooterImeTvrtke, .NarudzbenicaFooterAdresa, .NarudzbenicaFooterSjediste, .NarudzbenicaFooterDrzava, .NarudzbenicaFooterTelefon, .NarudzbenicaFooterMobitel, .NarudzbenicaFooterEmail, .NarudzbenicaFooterWeb, .NarudzbenicaFooterFax, .NarudzbenicaFooterOIB, .NarudzbenicaFooterMBS, False, .NarudzbenicaFooterZiro, .NarudzbenicaFooterBanka, .NarudzbenicaFooterTemeljniKapital, .NarudzbenicaFooterOdgovornaOsoba)
        End With
    End Function

    Private Function DajFooterStringPonuda() As String
        With bPredlozakPonuda
            Return DajFooterString(.PonudaFooterImeTvrtke, .PonudaFooterAdresa, .PonudaFooterSjediste, .PonudaFooterDrzava, .PonudaFooterTelefon, .PonudaFooterMobitel, .PonudaFooterEmail, .PonudaFooterWeb, .PonudaFooterFax, .PonudaFooterOIB, .PonudaFooterMBS, .PonudaFooterIBAN, .PonudaFooterZiro, .PonudaFooterBanka, .PonudaFooterTemeljniKapital, .PonudaFooterOdgovornaOsoba)
        End With
    End Function

    Private Function PonudaHeader(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double) As Double
        Dim sirina As Double
        Dim pozicijaLogo As Integer
        Dim pozicijaTvrtka As Integer
        Dim paragraf As Paragraph
        ' The header is a one-row table of three equal columns. Text and logo take the outer
        ' columns, and the middle one is resized at the end to absorb the remaining width.
        Dim tablica As Table = sekcija.Headers.Primary.AddTable
        tablica.TopPadding = 0
        Dim sirinaColumna As Double = sirinamargine / 3
        tablica.AddColumn(Unit.FromMillimeter(sirinaColumna))
        tablica.AddColumn(Unit.FromMillimeter(sirinaColumna))
        tablica.AddColumn(Unit.FromMillimeter(sirinaColumna))
        Dim red As Row = tablica.AddRow()
        ' The row starts at exactly 3 cm. Under the Exactly rule the row does not grow with its
        ' content, which is why the code below sets the height itself.
        red.HeightRule = RowHeightRule.Exactly
        red.Height = Unit.FromCentimeter(3)
        Dim stringHeader As New System.Text.StringBuilder
        Dim naslovFont As Font
        Dim fontV As New Font(bPredlozakPonuda.PonudaFontV.Name, bPredlozakPonuda.PonudaFontV.Size) With {.Bold = bPredlozakPonuda.PonudaFontV.Bold, .Underline = bPredlozakPonuda.PonudaFontV.Underline, .Italic = bPredlozakPonuda.PonudaFontV.Italic, .Color = New Color(bPredlozakPonuda.PonudaBojaHeader.A, bPredlozakPonuda.PonudaBojaHeader.R, bPredlozakPonuda.PonudaBojaHeader.G, bPredlozakPonuda.PonudaBojaHeader.B)}
        Dim tvrtkaFont As Font
        naslovFont = fontV
        Dim tvrtkaFontNaziv As New Font(bPredlozakPonuda.PonudaFontVNaziv.Name, bPredlozakPonuda.PonudaFontVNaziv.Size) With {.Bold = bPredlozakPonuda.PonudaFontVNaziv.Bold, .Underline = bPredlozakPonuda.PonudaFontVNaziv.Underline, .Italic = bPredlozakPonuda.PonudaFontVNaziv.Italic, .Color = New Color(bPredlozakPonuda.PonudaBojaHeader.A, bPredlozakPonuda.PonudaBojaHeader.R, bPredlozakPonuda.PonudaBojaHeader.G, bPredlozakPonuda.PonudaBojaHeader.B)}
        tvrtkaFont = tvrtkaFontNaziv
        ' One header line: its text (with a line break unless noviRed is False), and the widest
        ' measured width so far.
        Dim redak = Sub(tekst As String, mjera As String, noviRed As Boolean)
                        stringHeader.Append(tekst)
                        If noviRed Then stringHeader.Append(vbNewLine)
                        ' Each line is measured with whatever font mjerac holds at that moment, so
                        ' sirina ends as the widest line.
                        If mjerac.MeasureString(mjera, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(mjera, UnitType.Millimeter).Width
                    End Sub
        Dim t = bOpcijeTvrtka
        ' The name is measured in its own font only to seed sirina; it is added as formatted text
        ' further down, not to stringHeader. When the name is not printed, the lines below are
        ' measured in the font mjerac had on entry.
        If bPredlozakPonuda.PonudaIspisNazivTvrtka Then
            mjerac.Font = tvrtkaFont.Clone
            If mjerac.MeasureString(t.NazivTvrtke, UnitType.Millimeter).Width > sirina Then sirina = mjerac.MeasureString(t.NazivTvrtke, UnitType.Millimeter).Width
            mjerac.Font = naslovFont.Clone
            If t.Dodatno.Length > 0 Then redak(t.Dodatno, t.Dodatno, True)
            If t.Dodatno1.Length > 0 Then redak(t.Dodatno1, t.Dodatno1, True)
        End If
        If bPredlozakPonuda.PonudaIspisAdresaTvrtka Then redak(t.DajPunuAdresu(), t.DajPunuAdresu(), True)
        If bPredlozakPonuda.PonudaIspisSjedisteTvrtka Then
            ' Without a post code the town stands alone, with no leading space.
            Dim grad As String = If(t.Posta.Length > 0, t.Posta & " " & t.Sjediste, t.Sjediste)
            If bPredlozakPonuda.PonudaIspisSjedisteDrzava AndAlso t.Drzava.Length > 0 Then grad = grad & ", " & t.Drzava
            redak(grad, grad, True)
        End If
        If bPredlozakPonuda.PonudaHeaderOIB AndAlso t.OIB.Length > 0 Then redak(bTrenutniJezik.OIB_TEXT & t.OIB, bTrenutniJezik.OIB_TEXT & t.OIB, True)
        If bPredlozakPonuda.PonudaIspisMBTvrtke And t.MB.Length > 0 Then redak(bTrenutniJezik.MB & t.MB, bTrenutniJezik.MB & t.MB, True)
        If bPredlozakPonuda.PonudaHeaderIBAN And t.IBAN.Length > 0 Then redak(bTrenutniJezik.IBAN_TEXT & t.IBAN, bTrenutniJezik.IBAN_TEXT & t.IBAN, True)
        If bPredlozakPonuda.PonudaIspisZiroTvrtka And t.Ziro.Length > 0 Then redak(bTrenutniJezik.ZiroRacun & t.Ziro, bTrenutniJezik.ZiroRacun & t.Ziro, True)
        If bPredlozakPonuda.PonudaIspisBanka AndAlso t.Banka.Length > 0 Then redak(t.Banka, t.Banka, True)
        If bPredlozakPonuda.PonudaHeaderIBAN And t.IBAN1.Length > 0 Then redak(bTrenutniJezik.IBAN_TEXT & t.IBAN1, bTrenutniJezik.IBAN_TEXT & t.IBAN1, True)
        If bPredlozakPonuda.PonudaIspisZiroTvrtka And t.Ziro1.Length > 0 Then redak(bTrenutniJezik.ZiroRacun & t.Ziro1, bTrenutniJezik.ZiroRacun & t.Ziro1, True)
        If bPredlozakPonuda.PonudaIspisBanka AndAlso t.Banka1.Length > 0 Then redak(t.Banka1, t.Banka1, True)
        If bPredlozakPonuda.PonudaIspisKontaktTvrtka AndAlso t.Kontakt.Length > 0 Then redak(t.Kontakt, t.Kontakt, True)
        If bPredlozakPonuda.PonudaIspisMail AndAlso t.Mail.Length > 0 Then redak(t.Mail, t.Mail, True)
        If bPredlozakPonuda.PonudaIspisTelefon AndAlso t.Telefon.Length > 0 Then redak("Tel : " & t.Telefon, "Tel : " & t.Telefon, True)
        If bPredlozakPonuda.PonudaIspisMobitel AndAlso t.Mobitel.Length > 0 Then redak("Mob : " & t.Mobitel, "Mob : " & t.Mobitel, True)
        ' Fax is the only line added without a trailing break. When it is absent the text ends in
        ' a line break, which the line count below ignores by removing empty entries.
        If bPredlozakPonuda.PonudaIspisFax AndAlso t.Fax.Length > 0 Then redak("Fax : " & t.Fax, "Fax : " & t.Fax, False)

        ' Adds the width of "AA" to the widest line as spacing.
        sirina += mjerac.MeasureString("AA", UnitType.Millimeter).Width

        Dim textHEader As String = stringHeader.ToString

        ' Two spaces stand in for empty text so that measuring has something to work with. From
        ' here on, a length of 2 means no company lines were collected, and later checks test for
        ' exactly that.
        If textHEader.Length = 0 Then textHEader = "  "
        ' Text height is one line's height times the number of non-empty lines, at least one.
        ' Example: if "A" measures 4 mm and five lines were collected, this gives 20 mm. The
        ' name's own height is added next.
        Dim headerVisina As Double = mjerac.MeasureString("A", UnitType.Millimeter).Height * Math.Max(textHEader.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries).Length, 1)
        If bPredlozakPonuda.PonudaIspisNazivTvrtka Then
            mjerac.Font = tvrtkaFont.Clone
            headerVisina += mjerac.MeasureString(bOpcijeTvrtka.NazivTvrtke, UnitType.Millimeter).Height
            mjerac.Font = naslovFont.Clone
        End If
        ' Values 0 and 1 put the text in column 0 and the logo in column 2, and 2 swaps them. Any
        ' other value leaves both positions at 0, an Integer's default.
        Select Case bPredlozakPonuda.PonudaZaglavljeTekst
            Case 0, 1
                pozicijaTvrtka = 0
                pozicijaLogo = 2
            Case 2
                pozicijaTvrtka = 2
                pozicijaLogo = 0
        End Select
        ' The text cell is filled only when there are company lines or the name is printed. The
        ' name goes first, in its own font and on its own line.
        If textHEader.Length > 2 OrElse bPredlozakPonuda.PonudaIspisNazivTvrtka Then
            paragraf = red.Cells(pozicijaTvrtka).AddParagraph
            If bPredlozakPonuda.PonudaIspisNazivTvrtka Then
                paragraf.AddFormattedText(bOpcijeTvrtka.NazivTvrtke & vbNewLine, tvrtkaFont.Clone)
            End If
            paragraf.AddText(textHEader)
            paragraf.Style = "Header"
        End If
        red.Cells(pozicijaTvrtka).VerticalAlignment = VerticalAlignment.Center
        ' The text column is the widest measured line plus 10 percent. Example: a 50 mm widest
        ' line, including the "AA" spacing, gives a 55 mm column.
        tablica.Columns(pozicijaTvrtka).Width = Unit.FromMillimeter(sirina + (sirina * 0.1))

        If bPredlozakPonuda.PonudaLOGO Then
            ' With no company text, PonudaZaglavljeLogo alone chooses the logo's cell: 0 gives
            ' column 2, 1 gives the middle column and 2 gives column 0.
            If textHEader.Length = 2 AndAlso Not bPredlozakPonuda.PonudaIspisNazivTvrtka Then
                Select Case bPredlozakPonuda.PonudaZaglavljeLogo
                    Case 0
                        pozicijaLogo = 2
                    Case 1
                        pozicijaLogo = 1
                    Case 2
                        pozicijaLogo = 0
                End Select
            End If
            ' The logo is added only if its file exists. Otherwise the logo column keeps the width
            ' it already has.
            If System.IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.LogoPathString)) Then
                Dim SLIKA As MigraDoc.DocumentObjectModel.Shapes.Image = red.Cells(pozicijaLogo).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.LogoPathString))
                ' With this option the size comes from the template, in centimetres, not from the
                ' image. The logo column takes the image width, and the row grows to the logo
                ' height only if that exceeds the text height.
                If bPredlozakPonuda.PonudaAutoLogoSize Then
                    SLIKA.SetValue("Height", Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoVisina))
                    SLIKA.SetValue("Width", Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoSirina))


                    tablica.Columns(pozicijaLogo).Width = SLIKA.Width
                    If Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoVisina).Millimeter > headerVisina Then
                        red.Height = Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoVisina)
                    End If
                Else
                    ' The image's own size is read once and cached in _AutoImageWidth and
                    ' _AutoImageHeight. PonudaFooter reads the same fields with the same zero
                    ' check, so whichever image is measured first sets the size both use while the
                    ' fields stay non-zero.
                    If _AutoImageWidth = 0 Then
                        Dim xImage As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.LogoPathString))

                        ' XImage reports its size in points, and XUnit converts it to millimetres
                        ' to match the other widths.
                        _AutoImageWidth = XUnit.FromPoint(xImage.Size.Width).Millimeter
                        _AutoImageHeight = XUnit.FromPoint(xImage.Size.Height).Millimeter
                        xImage.Dispose()
                    End If

                    tablica.Columns(pozicijaLogo).Width = Unit.FromMillimeter(_AutoImageWidth)


                    ' Values 0 and 1 align the logo left and pin it to the column's left edge; 2
                    ' aligns it right.
                    Select Case bPredlozakPonuda.PonudaZaglavljeLogo
                        Case 0, 1
                            tablica.Columns(pozicijaLogo).Format.Alignment = ParagraphAlignment.Left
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
        ' The row is never lower than the text. Example: with the starting 30 mm row, 20 mm of
        ' text and no logo, the row stays 30 mm.
        If red.Height.Millimeter < headerVisina Then
            red.Height = Unit.FromMillimeter(headerVisina)
        End If
        If textHEader.Length > 2 OrElse bPredlozakPonuda.PonudaIspisNazivTvrtka Then
            ' The middle column takes what the text and logo columns leave. Example: a 180 mm
            ' width, a 55 mm text column and a logo column still at 60 mm leave 65 mm.
            tablica.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (tablica.Columns(pozicijaLogo).Width.Millimeter + tablica.Columns(pozicijaTvrtka).Width.Millimeter))
        Else
            ' Logo-only header. This height is set after the text check above, so it is final.
            ' PonudaLogoVisina is in centimetres, hence the factor of 10, and 0.2 mm is added on
            ' top.
            red.Cells(pozicijaLogo).VerticalAlignment = VerticalAlignment.Center
            If bPredlozakPonuda.PonudaAutoLogoSize Then
                red.Height = Unit.FromMillimeter((bPredlozakPonuda.PonudaLogoVisina * 10) + 0.2)
            Else
                red.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
            End If

            ' Case 1 centres the logo by giving the outer columns equal halves of what it leaves:
            ' 180 mm with a 40 mm logo gives 70 mm each. Case 0 zeroes column 0 and case 2 zeroes
            ' column 1, and the other free column takes the rest.
            Select Case bPredlozakPonuda.PonudaZaglavljeLogo
                Case 1
                    tablica.Columns(0).Width = Unit.FromMillimeter((sirinamargine / 2) - ((tablica.Columns(pozicijaLogo).Width.Millimeter / 2)))
                    tablica.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(pozicijaLogo).Width.Millimeter - tablica.Columns(0).Width.Millimeter)
                Case 0
                    tablica.Columns(0).Width = Unit.FromMillimeter(0)
                    tablica.Columns(1).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(pozicijaLogo).Width.Millimeter)
                Case 2
                    tablica.Columns(1).Width = Unit.FromMillimeter(0)
                    tablica.Columns(2).Width = Unit.FromMillimeter(sirinamargine - tablica.Columns(pozicijaLogo).Width.Millimeter)
            End Select
        End If
        ' The border spans all three columns of the single row.
        If bPredlozakPonuda.PonudaHeaderLinijaIspod Then tablica.SetEdge(0, 0, 3, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaHeaderLinijaIspodWidth), New Color(bPredlozakPonuda.PonudaHeaderLinijaIspodBoja.A, bPredlozakPonuda.PonudaHeaderLinijaIspodBoja.R, bPredlozakPonuda.PonudaHeaderLinijaIspodBoja.G, bPredlozakPonuda.PonudaHeaderLinijaIspodBoja.B))
        ' Returns the header's extent in millimetres, in the same form as OstaloHeader: the final
        ' row height plus HeaderDistance.
        Return red.Height.Millimeter + sekcija.Document.DefaultPageSetup.HeaderDistance.Millimeter
    End Function

    Private Function PonudaFooter(sekcija As Section, mjerac As TextMeasurement, sirinamargine As Double, PDFFontF As Font) As Double
        Dim TL As Integer
        Dim TLL As Integer
        ' The footer is a text frame as wide as the printable area. It holds an optional
        ' page-number line and a one-row, three-column table for the company text and the bottom
        ' logo.
        Dim TF = sekcija.Footers.Primary.AddTextFrame
        ' Positions are taken relative to the page margins, with the frame at the bottom left and
        ' no text wrapping around it.
        TF.RelativeVertical = RelativeVertical.Margin
        TF.RelativeHorizontal = RelativeHorizontal.Margin
        TF.Top = ShapePosition.Bottom
        TF.Left = ShapePosition.Left
        TF.WrapFormat.Style = WrapStyle.None
        TF.Width = Unit.FromMillimeter(sirinamargine)

        ' Every measurement in this method uses the footer font, and mjerac still holds that font
        ' after the method returns.
        mjerac.Font = PDFFontF.Clone
        TF.MarginTop = Unit.FromCentimeter(0)
        Dim PF As Paragraph
        ' Setting 1 adds a line above the table built from bTrenutniJezik.Stranica, the current
        ' page and the section's page count. Its height is added to the frame at the end.
        If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
            PF = TF.AddParagraph()
            PF.AddText(bTrenutniJezik.Stranica & " ")
            PF.AddPageField()
            PF.AddText("/")
            PF.AddSectionPagesField()
            PF.Format.Font = PDFFontF.Clone
        End If

        Dim T = TF.AddTable
        ' Zero padding lets the widths and heights computed below match the cells without any
        ' allowance for padding.
        T.TopPadding = Unit.FromPoint(0)
        T.BottomPadding = Unit.FromPoint(0)
        T.RightPadding = Unit.FromPoint(0)
        T.LeftPadding = Unit.FromPoint(0)
        mjerac.Font = PDFFontF.Clone
        T.Format.Font = PDFFontF.Clone
        Dim SS As Double
        SS = sirinamargine / 3
        T.AddColumn(Unit.FromMillimeter(SS))
        T.AddColumn(Unit.FromMillimeter(SS))
        T.AddColumn(Unit.FromMillimeter(SS))
        Dim R = T.AddRow
        R.HeightRule = RowHeightRule.Exactly

        Dim FS As String = DajFooterStringPonuda()
        ' imaTekst records whether real footer text exists before the empty case is replaced by
        ' two spaces for measuring. Later branches test imaTekst, not the string.
        Dim imaTekst As Boolean = FS.Length > 0
        If FS.Length = 0 Then
            FS = "  "
        End If
        Dim iVisinaFootera As Double
        Dim MS = mjerac.MeasureString(FS, UnitType.Millimeter)
        iVisinaFootera = MS.Height
        ' Same placement rule as the header: 0 and 1 put the text in column 0 and the logo in
        ' column 2, 2 swaps them, and other values leave both at 0.
        Select Case bPredlozakPonuda.PonudaFooterAlajn
            Case 0, 1
                TL = 0
                TLL = 2
            Case 2
                TL = 2
                TLL = 0
        End Select


        If imaTekst Then
            PF = R.Cells(TL).AddParagraph(FS)
            Select Case bPredlozakPonuda.PonudaFooterAlajn
                Case 0
                    PF.Format.Alignment = ParagraphAlignment.Left
                Case 1
                    PF.Format.Alignment = ParagraphAlignment.Center
                Case 2
                    PF.Format.Alignment = ParagraphAlignment.Right
            End Select


        End If
        ' The extra text becomes a second paragraph in the text cell, and its height is added. It
        ' is placed even when there is no company text.
        If bPredlozakPonuda.PonudaFooterDodatniTekst.Length > 0 Then
            MS = mjerac.MeasureString(bPredlozakPonuda.PonudaFooterDodatniTekst, UnitType.Millimeter)
            Dim iDodatniVisinaFootera As Double
            iDodatniVisinaFootera = MS.Height
            iVisinaFootera = iVisinaFootera + iDodatniVisinaFootera
            PF = R.Cells(TL).AddParagraph(bPredlozakPonuda.PonudaFooterDodatniTekst)
            Select Case bPredlozakPonuda.PonudaFooterDodatniTekstAlajn
                Case 0
                    PF.Format.Alignment = ParagraphAlignment.Left
                Case 1
                    PF.Format.Alignment = ParagraphAlignment.Center
                Case 2
                    PF.Format.Alignment = ParagraphAlignment.Right
            End Select
        End If
        If bPredlozakPonuda.PonudaLOGO_DOLE Then
            ' Only the template footer text counts here, so extra text alone still lets
            ' PonudaFooterLogo move the logo: 0 to column 2, 1 to the middle, 2 to column 0.
            If Not imaTekst Then
                Select Case bPredlozakPonuda.PonudaFooterLogo
                    Case 0
                        TLL = 2
                    Case 1
                        TLL = 1
                    Case 2
                        TLL = 0
                End Select
            End If

            If System.IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.LogoDolePathString)) Then
                Dim SLI As XImage
                Dim I = R.Cells(TLL).AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.LogoDolePathString))
                If bPredlozakPonuda.PonudaDoleAutoLogoSize Then
                    I.SetValue("Height", (Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoDoleVisina)))
                    I.SetValue("Width", (Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoDoleSirina)))
                    T.Columns(TLL).Width = I.Width
                    If Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoDoleVisina).Millimeter > iVisinaFootera Then
                        R.Height = Unit.FromCentimeter(bPredlozakPonuda.PonudaLogoDoleVisina)
                    End If
                Else
                    ' Skipped when the cached size is already set, including when PonudaHeader set
                    ' it.
                    If _AutoImageWidth = 0 Then
                        SLI = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.LogoDolePathString))
                        _AutoImageWidth = XUnit.FromPoint(SLI.Size.Width).Millimeter
                        _AutoImageHeight = XUnit.FromPoint(SLI.Size.Height).Millimeter
                        SLI.Dispose()
                    End If
                    T.Columns(TLL).Width = Unit.FromMillimeter(_AutoImageWidth)
                    Select Case bPredlozakPonuda.PonudaFooterLogo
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
                ' With no logo file, the logo column gets zero width so the text can use it.
                T.Columns(TLL).Width = Unit.FromMillimeter(0)
            End If
        Else
            T.Columns(TLL).Width = Unit.FromMillimeter(0)
        End If
        ' The text column gets everything the logo leaves, so the middle column computed below
        ' comes to zero. Example: 180 mm with a 40 mm logo gives 140 mm for text and 0 mm in the
        ' middle.
        T.Columns(TL).Width = Unit.FromMillimeter(sirinamargine - T.Columns(TLL).Width.Millimeter)
        ' The row is never lower than the text and extra text together.
        If R.Height.Millimeter < iVisinaFootera Then
            R.Height = Unit.FromMillimeter(iVisinaFootera)
        End If
        If imaTekst OrElse bPredlozakPonuda.PonudaFooterDodatniTekst.Length > 0 Then
            T.Columns(1).Width = Unit.FromMillimeter(sirinamargine - (T.Columns(TLL).Width.Millimeter + T.Columns(TL).Width.Millimeter))
        ElseIf bPredlozakPonuda.PonudaLOGO_DOLE Then
            ' Logo-only footer. This height is set after the text check, so it is final; the
            ' centimetre setting is multiplied by 10 and 0.2 mm is added.
            R(TLL).VerticalAlignment = VerticalAlignment.Center
            If bPredlozakPonuda.PonudaDoleAutoLogoSize Then
                R.Height = Unit.FromMillimeter(bPredlozakPonuda.PonudaLogoDoleVisina * 10 + 0.2)
            Else
                R.Height = Unit.FromMillimeter(_AutoImageHeight + 0.2)
            End If
            ' Overwrites the text column width set above. Case 1 centres the logo, so 180 mm with
            ' a 40 mm logo gives 70 mm on each side. Cases 0 and 2 zero one free column and give
            ' the rest to the other.
            Select Case bPredlozakPonuda.PonudaFooterLogo
                Case 1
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
        If bPredlozakPonuda.PonudaFooterLinijaIznad Then
            T.SetEdge(0, 0, 3, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaFooterLinijaIznadWidth), New Color(bPredlozakPonuda.PonudaFooterLinijaIznadBoja.A, bPredlozakPonuda.PonudaFooterLinijaIznadBoja.R, bPredlozakPonuda.PonudaFooterLinijaIznadBoja.G, bPredlozakPonuda.PonudaFooterLinijaIznadBoja.B))
        End If
        ' With the page-number line, the frame is one "A" line taller than the row.
        If bOpcijeLokalno.DokumentiPDFIspisBrojStranice = 1 Then
            TF.Height = Unit.FromMillimeter(R.Height.Millimeter + mjerac.MeasureString("A", UnitType.Millimeter).Height)
        Else
            TF.Height = Unit.FromMillimeter(R.Height.Millimeter)
        End If
        ' Returns the footer's extent in millimetres: the frame height plus FooterDistance.
        Return TF.Height.Millimeter + sekcija.Document.DefaultPageSetup.FooterDistance.Millimeter
    End Function

End Class
