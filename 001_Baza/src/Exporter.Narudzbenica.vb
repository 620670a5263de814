' Builds one paginated document for every row of kPrintanje.Tablica and writes the result as PDF
' or RTF. Page format, orientation and margins come from the printer settings and the
' bPredlozakNarudzbenica template. From these the method derives a usable header width that sizes
' every column, frame and stamp position. Each row becomes its own section: NarudzbenicaHeader
' sets the top margin, then come the partner block, the date frame, a numbered title, an item
' table read from kPrintanje.TablicaArtikli, optional texts, stamp and signature, and
' NarudzbenicaFooter sets the bottom margin. The shared TextMeasurement has its font switched
' between stages, so each measurement depends on the font assigned just before it.
Imports Baza.Module1
Imports Microsoft.VisualBasic.FileIO
Imports Tipovi.Class1
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Shapes
Imports PdfSharp.Drawing
Imports MigraDoc.Rendering
Imports System.IO
Imports System.Text
Imports System.Drawing.Printing

Partial Public Class Exporter

    Implements IDisposable


    ''' <summary>
    ''' Returns True only when the finished document was rendered, saved and, if pokreni is True,
    ''' handed to OtvoriDatoteku. Any exception in that final stage is shown in a message box and
    ''' gives False. Exceptions raised while the sections are being built are not caught here and
    ''' reach the caller. A file_format of 0 selects PDF and every other value selects RTF. From
    ''' _PostavkePrintera this method itself reads only the Landscape flag and PaperSize.Kind, and
    ''' it also passes the settings on to DefinirajStilove.
    ''' </summary>
    Public Function ExportNarudzbenica(ByVal _filename As String, ByVal file_format As Integer,
                                       ByVal _PostavkePrintera As PrinterSettings, ByVal kPrintanje As Printanje, Optional ByVal pokreni As Boolean = True) As Boolean


        ' Holds the current row of kPrintanje.Tablica inside the loop. Every partner field, the
        ' date, the number, the ID used to find the items and the before and after texts of a
        ' section are read from it.
        Dim pomocni_red_fakture As DataRow = Nothing

        Dim document As Document = New Document()
        document.Info.Author = "inFarkturiranje"
        document.Info.Comment = "inFarkturiranje 1.0" & vbCrLf & "http://www.invoicing.example"

        'PODESI VELICINU PAPIRA, LANDSCAPE, MARGINE ITD
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            'LANDSCAPE
            document.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            'PORTRAIT
            document.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Both are filled by reference from PageSetup.GetPageSize and then copied into the page
        ' setup as PageWidth and PageHeight. The margin arithmetic below reads their Millimeter
        ' values.
        Dim sirina_papira As Unit
        Dim visina_papira As Unit


        Dim fontNaslov As Font
        Dim fontMali As Font
        Dim fontDodatno As Font = Nothing
        Dim fontBodyBold As Font
        Dim fontNaslovMali As Font
        Dim fontFooter As Font


        ' Assigning Nothing to a Double gives 0. Each section then overwrites the value with the
        ' footer height returned by NarudzbenicaFooter.
        Dim visina_podnozja_stranice As Double = Nothing

        ' Usable width between the left and right margins, in millimetres. It sizes the data
        ' columns, places the stamp and sets the signature frame width. Example: portrait A4 is
        ' 210 mm wide, so with 2 cm template margins on each side it is 210 - (20 + 20) = 170 mm.
        Dim sirina_zaglavlja As Double

        'Velicina papira

        Dim e_pkind As Drawing.Printing.PaperKind = _PostavkePrintera.DefaultPageSettings.PaperSize.Kind

        ' Maps the printer's paper kind onto a MigraDoc PageFormat, grouping the rotated,
        ' transverse, extra, plus and small variants with their base size. Kinds from Tabloid down
        ' have empty cases, and so does any kind not listed at all. For those the page setup keeps
        ' whatever format it already held, and the page size is then read for that format.
        Select Case e_pkind
            ' Every A4 variant maps to plain A4. The sizes applied afterwards are the standard
            ' ones GetPageSize returns for the format, not the variant's own dimensions.
            Case Printing.PaperKind.A4, Printing.PaperKind.A4Small,
                    Printing.PaperKind.A4Extra, Printing.PaperKind.A4Transverse,
                    Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated
                document.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Printing.PaperKind.A2
                document.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra,
                    Printing.PaperKind.A3Transverse, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated
                document.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Printing.PaperKind.A5, Printing.PaperKind.A5Transverse, PaperKind.A5Extra,
                    PaperKind.A5Rotated
                document.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated
                document.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Transverse,
                    Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated
                document.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Printing.PaperKind.Ledger
                document.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra
                document.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Printing.PaperKind.Letter, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterExtra,
                    Printing.PaperKind.LetterTransverse,
                    Printing.PaperKind.LetterExtraTransverse, Printing.PaperKind.LetterPlus, Printing.PaperKind.LetterRotated
                document.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Printing.PaperKind.Standard11x17
                document.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case Printing.PaperKind.Tabloid
            Case Printing.PaperKind.Statement
            Case Printing.PaperKind.Executive
            Case Printing.PaperKind.B4
            Case Printing.PaperKind.Folio
            Case Printing.PaperKind.Quarto
            Case Printing.PaperKind.Standard10x14
            Case Printing.PaperKind.TabloidExtra
            Case Printing.PaperKind.APlus
            Case Printing.PaperKind.BPlus
            Case Printing.PaperKind.JapaneseDoublePostcard
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber2
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber3
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case Printing.PaperKind.B4JisRotated
            Case Printing.PaperKind.JapanesePostcardRotated
            Case Printing.PaperKind.JapaneseDoublePostcardRotated

        End Select

        ' The dimensions of the chosen format are written back into the page setup explicitly:
        ' height from visina_papira and width from sirina_papira.
        PageSetup.GetPageSize(document.DefaultPageSetup.PageFormat, sirina_papira, visina_papira)
        document.DefaultPageSetup.PageHeight = visina_papira
        document.DefaultPageSetup.PageWidth = sirina_papira

        ' Each font takes a template font's name and size plus its Bold, Underline and Italic
        ' flags. Its colour is built from the A, R, G and B bytes of a separate template colour.
        ' fontNaslov pairs NarudzbenicaFontV with the header colour. It is the initial measuring
        ' font and the font in which the header and the partner block are measured.
        fontNaslov = New Font(bPredlozakNarudzbenica.NarudzbenicaFontV.Name,
                              bPredlozakNarudzbenica.NarudzbenicaFontV.Size) With
                {.Bold = bPredlozakNarudzbenica.NarudzbenicaFontV.Bold,
                 .Underline =
                    bPredlozakNarudzbenica.NarudzbenicaFontV.Underline,
                 .Italic = bPredlozakNarudzbenica.NarudzbenicaFontV.Italic,
                 .Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaBojaHeader.A,
                                                 bPredlozakNarudzbenica.NarudzbenicaBojaHeader.R,
                                                 bPredlozakNarudzbenica.NarudzbenicaBojaHeader.G,
                                                 bPredlozakNarudzbenica.NarudzbenicaBojaHeader.B)}

        ' Pairs NarudzbenicaFontM with the content colour. It is passed to DefinirajStilove and,
        ' within this method, is applied directly only to the signature paragraph.
        fontMali = New Font(bPredlozakNarudzbenica.NarudzbenicaFontM.Name,
                            bPredlozakNarudzbenica.NarudzbenicaFontM.Size) With {.Bold = bPredlozakNarudzbenica.NarudzbenicaFontM.Bold,
                                                                               .Underline =
                                                                                   bPredlozakNarudzbenica.NarudzbenicaFontM.Underline,
                                                                               .Italic = bPredlozakNarudzbenica.NarudzbenicaFontM.Italic,
                                                                               .Color = New MigraDoc.DocumentObjectModel.Color(
                                                                                   bPredlozakNarudzbenica.NarudzbenicaBojaContent.
                                                                                                       A,
                                                                                   bPredlozakNarudzbenica.NarudzbenicaBojaContent.
                                                                                                       R,
                                                                                   bPredlozakNarudzbenica.NarudzbenicaBojaContent.
                                                                                                       G,
                                                                                   bPredlozakNarudzbenica.NarudzbenicaBojaContent.
                                                                                                       B)}

        ' Used only for the optional extra line of text written in its own row under an item.
        fontDodatno = New Font(bPredlozakNarudzbenica.NarudzbenicaFontDodatno.Name,
                               bPredlozakNarudzbenica.NarudzbenicaFontDodatno.Size) With {.Bold = bPredlozakNarudzbenica.NarudzbenicaFontDodatno.Bold,
                                                                                          .Underline =
                                                                                              bPredlozakNarudzbenica.NarudzbenicaFontDodatno.Underline,
                                                                                          .Italic = bPredlozakNarudzbenica.NarudzbenicaFontDodatno.Italic,
                                                                                          .Color =
                                                                                              New MigraDoc.DocumentObjectModel.Color(
                                                                                                  bPredlozakNarudzbenica.NarudzbenicaFontDodatnoBoja.
                                                                                                      A,
                                                                                                  bPredlozakNarudzbenica.NarudzbenicaFontDodatnoBoja.
                                                                                                      R,
                                                                                                  bPredlozakNarudzbenica.NarudzbenicaFontDodatnoBoja.
                                                                                                      G,
                                                                                                  bPredlozakNarudzbenica.NarudzbenicaFontDodatnoBoja.
                                                                                                      B)}

        ' Same face, size, underline, italic and colour as fontMali, but always bold. It formats
        ' the table header row and the total row, and it is the measuring font for the Rbr column
        ' and for the footer call.
        fontBodyBold = New Font(bPredlozakNarudzbenica.NarudzbenicaFontM.Name, bPredlozakNarudzbenica.NarudzbenicaFontM.Size) With
            {.Bold = True,
             .Underline = bPredlozakNarudzbenica.NarudzbenicaFontM.Underline,
             .Italic = bPredlozakNarudzbenica.NarudzbenicaFontM.Italic,
             .Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaBojaContent.A,
                                             bPredlozakNarudzbenica.NarudzbenicaBojaContent.R,
                                             bPredlozakNarudzbenica.NarudzbenicaBojaContent.G,
                                             bPredlozakNarudzbenica.NarudzbenicaBojaContent.B)}

        ' NarudzbenicaFontNaslov forced to bold and given the title colour. It formats the partner
        ' block, the date text and the numbered title, and it measures the Rbr allowance before
        ' the loop.
        fontNaslovMali = New Font(bPredlozakNarudzbenica.NarudzbenicaFontNaslov.Name,
                                  bPredlozakNarudzbenica.NarudzbenicaFontNaslov.Size) With
                {.Bold = True,
                 .Underline = bPredlozakNarudzbenica.NarudzbenicaFontNaslov.Underline,
                 .Italic = bPredlozakNarudzbenica.NarudzbenicaFontNaslov.Italic,
                 .Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaBojaNaslov.A,
                                                 bPredlozakNarudzbenica.NarudzbenicaBojaNaslov.R,
                                                 bPredlozakNarudzbenica.NarudzbenicaBojaNaslov.G,
                                                 bPredlozakNarudzbenica.NarudzbenicaBojaNaslov.B)}

        ' Footer font. It is passed both to DefinirajStilove and to NarudzbenicaFooter for every
        ' section.
        fontFooter = New Font(bPredlozakNarudzbenica.NarudzbenicaFontF.Name,
                              bPredlozakNarudzbenica.NarudzbenicaFontF.Size) With {.Bold = bPredlozakNarudzbenica.NarudzbenicaFontF.Bold,
                                                                                 .Underline = bPredlozakNarudzbenica.NarudzbenicaFontF.
                                                                                     Underline,
                                                                                 .Italic = bPredlozakNarudzbenica.NarudzbenicaFontF.Italic,
                                                                                 .Color =
                                                                                     New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaBojaFooter.A,
                                                                                                     bPredlozakNarudzbenica.NarudzbenicaBojaFooter.R,
                                                                                                     bPredlozakNarudzbenica.NarudzbenicaBojaFooter.G,
                                                                                                     bPredlozakNarudzbenica.NarudzbenicaBojaFooter.B)}


        ' GetPageSize gives portrait dimensions. In landscape the horizontal extent is therefore
        ' visina_papira, less the left and right margins.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            'LANDSCAPE
            If bPredlozakNarudzbenica.NarudzbenicaMargine = True Then
                ' With NarudzbenicaMargine True, the document's own default left and right margins
                ' are subtracted, and no template margins are applied anywhere in the method. For
                ' landscape A4 that means 297 mm minus those two defaults.
                sirina_zaglavlja = visina_papira.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter +
                                                          document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' The template's left and right margins, which each section gets below, are
                ' subtracted.
                sirina_zaglavlja =
                    visina_papira.Millimeter -
                    (Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaMargineLijevo)).Millimeter + Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaMargineDesno)).Millimeter)
            End If

        Else
            ' Portrait mirrors the landscape branch but starts from sirina_papira. In the template
            ' branch the margins, given in centimetres, are also written into DefaultPageSetup
            ' before being subtracted, and each section sets them again in the loop.
            If bPredlozakNarudzbenica.NarudzbenicaMargine = True Then
                sirina_zaglavlja = sirina_papira.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter +
                                                          document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                'Mora biti u cm 
                document.DefaultPageSetup.LeftMargin = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaMargineLijevo))
                document.DefaultPageSetup.RightMargin = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaMargineDesno))
                sirina_zaglavlja = sirina_papira.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter +
                                                          document.DefaultPageSetup.LeftMargin.Millimeter)
            End If
            'PORTRAIT        
        End If

        ' Called once, after the page setup is final and before any section exists, with the
        ' title, body and footer fonts.
        DefinirajStilove(document, _PostavkePrintera, fontNaslov, fontMali, fontFooter)


        ' Title and Subject of the document metadata share one fixed text for all sections.
        document.Info.Title = "Narudžbenice"
        document.Info.Subject = "Narudžbenice"
        document.Info.Author = "inFarkturiranje"

        ' One measuring object serves the whole method. It is constructed with fontNaslov, but its
        ' Font is reassigned before each group of measurements, so moving a stage changes the
        ' sizes it computes.
        Dim TextMeasurement As New TextMeasurement(fontNaslov)

        ' The Rbr allowance below is measured in the bold title font.
        TextMeasurement.Font = fontNaslovMali.Clone()

        ' Width in millimetres of one standard data column. The name column gets 2.5 of these,
        ' every other optional column gets one, and the Rbr column is sized separately.
        Dim sirinaStupca As Double
        If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr = True Then
            Dim sRbr As Double
            ' Measures the sample text "Rbr.AA" and widens it by 22.5 percent (sRbr / 10 * 2.25).
            ' A measured 40 gives 40 + 9 = 49, which is removed from the header width before
            ' dividing.
            sRbr = TextMeasurement.MeasureString("Rbr.AA", UnitType.Point).Width
            sRbr = sRbr + ((sRbr / 10) * 2.25)

            ' What remains after the Rbr allowance is shared evenly among NarudzbenicaBrojKolona()
            ' columns.
            sirinaStupca = (sirina_zaglavlja - sRbr) / bPredlozakNarudzbenica.NarudzbenicaBrojKolona()
        Else
            ' Without the Rbr column the whole header width is shared. For example, 170 mm over 7
            ' gives about 24.29 mm per column.
            sirinaStupca = sirina_zaglavlja / bPredlozakNarudzbenica.NarudzbenicaBrojKolona()
        End If


        'PROLAZI KROZ SVAKI RED GLAVNE TABLICE (FAKTURE)
        For k As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1

            pomocni_red_fakture = kPrintanje.Tablica.Rows(k)
            ' Running total of price times quantity for this row's items. It is reset for every
            ' row and grows only when the Iznos column is enabled.
            Dim iznos_fakture As Decimal = 0
            Dim section As Section = document.AddSection()

            ' Header measurements use fontNaslov, and this font stays active for the partner block
            ' height and width measured further down. NarudzbenicaHeader receives this measuring
            ' object and returns the header height in millimetres, which becomes the section's top
            ' margin.
            TextMeasurement.Font = fontNaslov.Clone()

            'HEADER
            Dim VisinaHeadera As Double = NarudzbenicaHeader(section, TextMeasurement, sirina_zaglavlja)

            'IZVUCI PODATKE PARTNERA        
            Dim sb_partner As New Text.StringBuilder()
            ' Counts the printed lines of the partner block. The block's height is later taken as
            ' this count times the height of one letter. The country shares the place line, so it
            ' does not add to the count.
            Dim lines As Integer = 0
            With sb_partner
                If IsDBNull(pomocni_red_fakture("Partner")) = False Then
                    .Append(pomocni_red_fakture("Partner").ToString())
                    lines = lines + 1
                End If

                If bOpcijeTvrtka.PartnerIspisDodatno = True Then
                    ' Dodatno is only tested for DBNull. An empty or blank value therefore still
                    ' adds a line break and counts as a line, unlike Adresa and Mjesto, which are
                    ' trimmed and must be non-blank.
                    If pomocni_red_fakture("Dodatno").Equals(System.DBNull.Value) = False Then
                        .Append(vbCrLf & pomocni_red_fakture("Dodatno").ToString())
                        lines = lines + 1
                    End If
                End If

                If IsDBNull(pomocni_red_fakture("Adresa")) = False Then
                    If pomocni_red_fakture("Adresa").ToString().Trim().Length > 0 Then
                        .Append(vbCrLf)
                        .Append(pomocni_red_fakture("Adresa").ToString())
                        lines = lines + 1
                    End If
                End If

                ' The country is appended only after a non-blank place, so a country without a
                ' place is never printed.
                If IsDBNull(pomocni_red_fakture("Mjesto")) = False Then
                    If pomocni_red_fakture("Mjesto").ToString.Trim.Length > 0 Then
                        .Append(vbCrLf)
                        .Append(pomocni_red_fakture("Mjesto").ToString())
                        lines = lines + 1
                        If IsDBNull(pomocni_red_fakture("Drzava")) = False Then
                            If pomocni_red_fakture("Drzava").ToString.Length > 0 Then
                                .Append(", ")
                                .Append(pomocni_red_fakture("Drzava").ToString)
                            End If
                        End If
                    End If
                End If

                ' A PartnerIspisMBOIB of 0 prints the Maticni column with the bTrenutniJezik.MB
                ' prefix. Any other value prints OIB with OIB_TEXT instead, so at most one of the
                ' two appears.
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                    'MATIČNI BROJ
                    If IsDBNull(pomocni_red_fakture("Maticni")) = False Then
                        If pomocni_red_fakture("Maticni").ToString.Length > 0 Then
                            .Append(vbCrLf)
                            .Append(String.Concat(bTrenutniJezik.MB, pomocni_red_fakture("Maticni").ToString))
                            lines = lines + 1
                        End If
                    End If
                Else
                    'OIB
                    If IsDBNull(pomocni_red_fakture("OIB")) = False Then
                        If pomocni_red_fakture("OIB").ToString().Trim().Length > 0 Then
                            .Append(vbCrLf)
                            .Append(String.Concat(bTrenutniJezik.OIB_TEXT, pomocni_red_fakture("OIB").ToString()))
                            lines = lines + 1
                        End If
                    End If
                End If

            End With

            ' The header height measured above reserves the top of each page for the header.
            section.PageSetup.TopMargin = Unit.FromMillimeter(VisinaHeadera)
            ' The landscape branch never wrote the template margins into DefaultPageSetup, so they
            ' are applied per section here. With NarudzbenicaMargine True the section keeps the
            ' defaults that were subtracted when computing sirina_zaglavlja.
            If bPredlozakNarudzbenica.NarudzbenicaMargine = False Then
                section.PageSetup.LeftMargin = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaMargineLijevo))
                section.PageSetup.RightMargin = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaMargineDesno))
            End If

            'ZAGLAVLJE PRIMATELJA
            Dim lines_primatelj = 1
            ' Builds the date block text. lines_primatelj starts at 1 for the date line and gains
            ' one each for the text above the date and for the Izradio line.
            Dim zaglavljeprimatelj2 As String = String.Empty
            ' The text above the date is used only when its flag is set and the text is non-empty.
            ' It always ends with a line break, so the date starts on its own line.
            If bPredlozakNarudzbenica.NarudzbeniceTekstIznadDatuma = True Then
                If bPredlozakNarudzbenica.NarudzbeniceTekstIznadDatumaTekst.Length > 0 Then
                    zaglavljeprimatelj2 = String.Concat(bPredlozakNarudzbenica.NarudzbeniceTekstIznadDatumaTekst, vbCrLf)
                    lines_primatelj = lines_primatelj + 1
                End If
            End If

            ' SjedisteDatumRacun is read from the bPredlozakFaktura template. When it is set and
            ' Sjediste is non-empty, the line becomes Sjediste, a comma and space, the optional
            ' prefix and then the date as dd.MM.yyyy. An empty Sjediste writes nothing in this
            ' branch.
            If bPredlozakFaktura.SjedisteDatumRacun = True Then
                If bOpcijeTvrtka.Sjediste.Length > 0 Then
                    If bPredlozakNarudzbenica.NarudzbenicaTesktIspredDatumaBool = True Then
                        If bPredlozakNarudzbenica.NarudzbenicaTesktIspredDatuma.Length > 0 Then
                            zaglavljeprimatelj2 = String.Concat(zaglavljeprimatelj2, bOpcijeTvrtka.Sjediste, ", ", bPredlozakNarudzbenica.NarudzbenicaTesktIspredDatuma, Format(pomocni_red_fakture("Datum"), "dd.MM.yyyy"))
                        Else
                            zaglavljeprimatelj2 = String.Concat(zaglavljeprimatelj2, bOpcijeTvrtka.Sjediste, ", ", Format(pomocni_red_fakture("Datum"), "dd.MM.yyyy"))
                        End If
                    Else
                        zaglavljeprimatelj2 = String.Concat(zaglavljeprimatelj2, bOpcijeTvrtka.Sjediste, ", ", Format(pomocni_red_fakture("Datum"), "dd.MM.yyyy"))
                    End If
                End If
            Else
                ' Without the seat, a set prefix flag with an empty prefix writes nothing and
                ' leaves the date to the fallback below. With the flag off, the bare date is
                ' appended.
                If bPredlozakNarudzbenica.NarudzbenicaTesktIspredDatumaBool = True Then
                    If bPredlozakNarudzbenica.NarudzbenicaTesktIspredDatuma.Length > 0 Then
                        zaglavljeprimatelj2 = String.Concat(zaglavljeprimatelj2, bPredlozakNarudzbenica.NarudzbenicaTesktIspredDatuma, Format(pomocni_red_fakture("Datum"), "dd.MM.yyyy"))
                    End If
                Else
                    zaglavljeprimatelj2 &= Format(pomocni_red_fakture("Datum"), "dd.MM.yyyy") 'Datum napisat
                End If
            End If

            ' The fallback checks the whole string, so it fires only when nothing at all was
            ' written. If text above the date was added and no branch wrote a date, the string is
            ' already non-empty and no date is added.
            If zaglavljeprimatelj2.Length = 0 Then
                zaglavljeprimatelj2 = Format(pomocni_red_fakture("Datum"), "dd.MM.yyyy")
            End If

            'Izradio iz narudzbenica
            If bPredlozakNarudzbenica.NarudzbeniceIzradio = True Then
                If bPredlozakNarudzbenica.NarudzbeniceIzradioTekst.Length > 0 Then
                    ' Adds its own line. ToString on a DBNull Izradio gives an empty string, so
                    ' only the template text is printed in that case.
                    zaglavljeprimatelj2 = String.Concat(zaglavljeprimatelj2, vbCrLf, bPredlozakNarudzbenica.NarudzbeniceIzradioTekst, pomocni_red_fakture("Izradio").ToString)
                    lines_primatelj = lines_primatelj + 1
                End If
            End If


            ' The partner and date blocks share one height, the larger of the two line counts. A
            ' 4-line partner block beside a 2-line date block gives 4.
            If lines < lines_primatelj Then
                lines = lines_primatelj
            End If

            ' Height is one letter's height in points times that count. Width is the measured
            ' partner text plus the width of one letter as padding. Both are measured in
            ' fontNaslov, which is still the active font.
            Dim headerHeight = TextMeasurement.MeasureString("A", UnitType.Point).Height * lines
            Dim headerWidth = TextMeasurement.MeasureString(sb_partner.ToString(), UnitType.Point).Width + TextMeasurement.MeasureString("A", UnitType.Point).Width

            'BROJ FAKTURE
            Dim broj_fakture_ As String = String.Empty

            ' With alignment 0 the partner block stays in the text flow and the date goes into a
            ' frame against the right margin. Any other value puts the date in a frame with no
            ' horizontal position set and the partner block in a frame against the right margin.
            If bPredlozakNarudzbenica.NarudzbenicaPrimateljAlajn = 0 Then


                Dim paraPrimatelj As Paragraph = section.AddParagraph(sb_partner.ToString())

                paraPrimatelj.Format.Font = fontNaslovMali.Clone()

                ' Template spacing is given in centimetres, and zero or less falls back to 6
                ' points. The date frame below uses the same value as its Top, so both blocks are
                ' offset by the same amount.
                If bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj > 0 Then
                    paraPrimatelj.Format.SpaceBefore = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj))
                Else
                    paraPrimatelj.Format.SpaceBefore = Unit.FromPoint(6)
                End If

                ' The frame's Top and Left are relative to the page margins, with Left set to
                ' ShapePosition.Right. Its width is the measured date text plus one letter, and no
                ' height is set in this branch.
                Dim tfDatum As TextFrame = section.AddTextFrame()
                paraPrimatelj = tfDatum.AddParagraph(zaglavljeprimatelj2)

                paraPrimatelj.Format.SpaceAfter = Unit.FromCentimeter(1)
                tfDatum.RelativeVertical = RelativeVertical.Margin
                tfDatum.RelativeHorizontal = RelativeHorizontal.Margin
                paraPrimatelj.Format.Alignment = ParagraphAlignment.Left
                paraPrimatelj.Format.Font = fontNaslovMali.Clone()

                If bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj > 0 Then
                    tfDatum.Top = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj))
                Else
                    tfDatum.Top = Unit.FromPoint(6)
                End If

                tfDatum.Width = Unit.FromPoint(TextMeasurement.MeasureString(zaglavljeprimatelj2, UnitType.Point).Width + TextMeasurement.MeasureString("A", UnitType.Point).Width)
                tfDatum.Left = ShapePosition.Right

            Else

                ' The date frame gets the shared headerHeight and the same Top as the partner
                ' frame, so the two frames are equally tall.
                Dim tfDatumPrimatelj As TextFrame = section.AddTextFrame()
                Dim paraPrimatelj2 As Paragraph = tfDatumPrimatelj.AddParagraph(zaglavljeprimatelj2)
                paraPrimatelj2.Format.Font = fontNaslovMali.Clone()

                If bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj > 0 Then
                    tfDatumPrimatelj.Top = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj))
                Else
                    tfDatumPrimatelj.Top = Unit.FromPoint(6)
                End If
                tfDatumPrimatelj.Height = Unit.FromPoint(headerHeight)
                tfDatumPrimatelj.Width = Unit.FromPoint(TextMeasurement.MeasureString(zaglavljeprimatelj2, UnitType.Point).Width + TextMeasurement.MeasureString("A", UnitType.Point).Width)

                ' The partner frame is placed against the right margin and sized by headerWidth
                ' and headerHeight, which were measured before either frame was created.
                Dim tfPrimatelj As TextFrame = section.AddTextFrame()
                Dim paraPrimatelj As Paragraph = tfPrimatelj.AddParagraph(sb_partner.ToString())
                tfPrimatelj.RelativeVertical = RelativeVertical.Margin
                tfPrimatelj.RelativeHorizontal = RelativeHorizontal.Margin
                paraPrimatelj.Format.Alignment = ParagraphAlignment.Left
                paraPrimatelj.Format.Font = fontNaslovMali.Clone()
                If bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj > 0 Then
                    tfPrimatelj.Top = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRazmakZaglavljePrimatelj))
                Else
                    tfPrimatelj.Top = Unit.FromPoint(6)
                End If
                tfPrimatelj.Left = ShapePosition.Right

                tfPrimatelj.Width = Unit.FromPoint(headerWidth)
                tfPrimatelj.Height = Unit.FromPoint(headerHeight)

            End If


            ' The format "00#" pads the number to at least three digits, and a slash and the year
            ' of Datum follow. Broj 7 gives 007, and Broj 1234 stays 1234.
            broj_fakture_ = String.Concat(Format(pomocni_red_fakture("Broj"), "00#"), "/", Format(pomocni_red_fakture("Datum"), "yyyy"))

            Dim paraBrojFakture As Paragraph
            ' An empty NaslovNarudzbenica falls back to a fixed title. No separator is inserted,
            ' so a template title needs its own trailing space. The full title string is later
            ' passed to DokumentDajKomentar as well.
            If bPredlozakNarudzbenica.NaslovNarudzbenica.Length = 0 Then
                broj_fakture_ = String.Concat("Narudžbenica br.", broj_fakture_)
            Else
                broj_fakture_ = String.Concat(bPredlozakNarudzbenica.NaslovNarudzbenica, broj_fakture_)
            End If


            paraBrojFakture = section.AddParagraph(broj_fakture_)
            ' The Heading1 style is applied first. The explicit font and spacing set afterwards
            ' override the style's values for those properties.
            paraBrojFakture.Style = "Heading1"
            paraBrojFakture.Format.Alignment = ParagraphAlignment.Center
            paraBrojFakture.Format.Font = fontNaslovMali.Clone()

            ' The same template value is used for the space before and after the title, otherwise
            ' 0.25 cm each.
            If bPredlozakNarudzbenica.NarudzbenicaRazmakNaslov > 0 Then
                paraBrojFakture.Format.SpaceAfter = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRazmakNaslov))
                paraBrojFakture.Format.SpaceBefore = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRazmakNaslov))
            Else
                paraBrojFakture.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                paraBrojFakture.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If

            'ispis komentar tekst_prije

            If pomocni_red_fakture("TekstPrije").ToString().Length > 0 Then


                ' ToString on DBNull is empty, so a null TekstPrije fails the length test above.
                ' The raw text goes to kGlavna.DokumentDajKomentar together with the row, the
                ' finished title and the parent kind, and the returned text is printed with 0.25
                ' cm before and after.
                Dim sPrijeDodatno As String
                sPrijeDodatno = kGlavna.DokumentDajKomentar(pomocni_red_fakture("TekstPrije").ToString(), pomocni_red_fakture, broj_fakture_, ArtikalDodatnoParent.Narudzbenica)

                Dim ispis_prije As Paragraph = section.AddParagraph(sPrijeDodatno)
                ispis_prije.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                ispis_prije.Format.SpaceBefore = Unit.FromCentimeter(0.25)

            End If

            'GLAVNA TABLICA

            Dim tabela As Table = section.AddTable()
            ' Bold body font, the font of the header row, for measuring the Rbr column width.
            TextMeasurement.Font = fontBodyBold.Clone()
            With tabela
                Dim sirinaTabele As Double = 0


                ' Columns are added in a fixed order: Rbr, Sifra when
                ' NarudzbenicaRedosljedNazivSifra is 1, name, Sifra when it is 0, Kataloski,
                ' Mjera, quantity, NabavnaCijena and Iznos. The header row and every item row fill
                ' their cells with a running index in exactly this order. A column added or moved
                ' here must be added or moved the same way in both places.
                Dim column As Column
                If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr = True Then
                    ' The Rbr column is exactly as wide as the bold sample text, without the 22.5
                    ' percent allowance used when computing sirinaStupca.
                    column = tabela.AddColumn(Unit.FromPoint(TextMeasurement.MeasureString("Rbr.AA", UnitType.Point).Width))
                    sirinaTabele = sirinaTabele + column.Width.Millimeter
                End If


                ' Sifra appears at most once: before the name for order 1 and after it for order
                ' 0. Any other order value hides it even when NarudzbenicaArtikliSifra is set.
                If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 1 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra = True Then
                    column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca))
                    column.Format.Alignment = ParagraphAlignment.Left
                    sirinaTabele = sirinaTabele + column.Width.Millimeter
                End If

                ' The name column is always present and 2.5 standard widths wide, so 24.29 mm
                ' gives about 60.7 mm.
                column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca * 2.5))
                sirinaTabele = sirinaTabele + column.Width.Millimeter


                If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 0 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra = True Then
                    column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca))
                    column.Format.Alignment = ParagraphAlignment.Left
                    sirinaTabele = sirinaTabele + column.Width.Millimeter
                End If


                If bPredlozakNarudzbenica.NarudzbenicaArtikliKataloski = True Then
                    column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca))
                    column.Format.Alignment = ParagraphAlignment.Left
                    sirinaTabele = sirinaTabele + column.Width.Millimeter
                End If


                If bPredlozakNarudzbenica.NarudzbenicaArtikliMjera = True Then
                    column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca))
                    column.Format.Alignment = ParagraphAlignment.Center
                    sirinaTabele = sirinaTabele + column.Width.Millimeter
                End If

                'KOLIČINA
                column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca))
                ' The quantity column is unconditional, so every table has at least the name and
                ' quantity columns.
                column.Format.Alignment = ParagraphAlignment.Right

                'NABVANA CIJENA
                If bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena = True Then
                    column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca))
                    column.Format.Alignment = ParagraphAlignment.Right
                    sirinaTabele = sirinaTabele + column.Width.Millimeter
                End If

                'IZNOS
                If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos = True Then
                    column = tabela.AddColumn(Unit.FromMillimeter(sirinaStupca))
                    column.Format.Alignment = ParagraphAlignment.Right
                    sirinaTabele = sirinaTabele + column.Width.Millimeter
                End If


                'GLAVA TABELE
                Dim row As Row = tabela.AddRow()
                row.Format.Font = fontBodyBold.Clone()
                Dim cell As Cell

                ' Selects this row's items by matching IDFakture to the row's ID, inserted into
                ' the filter text unquoted, and sorts them by rbr. No match gives an empty array,
                ' which leaves a header-only table and a total of 0.
                Dim rows_table = kPrintanje.TablicaArtikli.Select(String.Concat("IDFakture = ", pomocni_red_fakture("ID").ToString()), "rbr")
                ' Running cell index. Each enabled column advances it by one, following the column
                ' order above.
                Dim kol2 As Integer = 0


                If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr = True Then
                    cell = row.Cells(kol2)
                    cell.AddParagraph(bTrenutniJezik.Rbr)
                    kol2 = kol2 + 1
                End If

                If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 1 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra = True Then
                    cell = row.Cells(kol2)
                    cell.AddParagraph(bTrenutniJezik.Sifra)
                    kol2 = kol2 + 1
                End If


                cell = row.Cells(kol2)
                cell.AddParagraph(bPredlozakNarudzbenica.NarudzbenicaArtikliKolonaNaziv)
                kol2 = kol2 + 1


                If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 0 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra = True Then
                    cell = row.Cells(kol2)
                    cell.AddParagraph(bTrenutniJezik.Sifra)
                    kol2 = kol2 + 1

                End If


                If bPredlozakNarudzbenica.NarudzbenicaArtikliKataloski = True Then
                    cell = row.Cells(kol2)
                    cell.AddParagraph(bTrenutniJezik.KataloskiBroj)
                    kol2 = kol2 + 1
                End If


                If bPredlozakNarudzbenica.NarudzbenicaArtikliMjera = True Then
                    cell = row.Cells(kol2)
                    cell.AddParagraph(bTrenutniJezik.MjernaJedinica)
                    kol2 = kol2 + 1
                End If

                cell = row.Cells(kol2)
                cell.AddParagraph(bTrenutniJezik.Kolicina)
                kol2 = kol2 + 1

                If bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena = True Then
                    cell = row.Cells(kol2)
                    cell.AddParagraph(bPredlozakNarudzbenica.NarudzbenicaArtikliKolonaNabavnaCijena)
                    kol2 = kol2 + 1
                End If

                If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos = True Then
                    cell = row.Cells(kol2)
                    ' The amount header is a fixed literal, while the other labels come from
                    ' bTrenutniJezik or the template.
                    cell.AddParagraph("Iznos")
                    kol2 = kol2 + 1
                End If

                'PROLAZI KROZ DATAROW KOJI SADRŽI SVE ARTIKLE OVE FAKTURE ODNOSNO AKTIVNOGL RADNIKA

                Dim row_item As Row = row
                ' row_item starts as the header row. With no items, the keep-together setting at
                ' the end of the table therefore lands on the header row.
                For j As Integer = 0 To rows_table.Length - 1

                    Dim red_item_artikla As DataRow = rows_table(j)

                    ' The cell index restarts at 0 for every item row.
                    kol2 = 0

                    row_item = tabela.AddRow()


                    ' Template spacing is split evenly: 0.4 cm gives 0.2 cm before and 0.2 cm
                    ' after each item row.
                    If bPredlozakNarudzbenica.NarudzbenicaArtikliRazmak > 0 Then
                        row_item.Format.SpaceBefore = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaArtikliRazmak / 2))
                        row_item.Format.SpaceAfter = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaArtikliRazmak / 2))
                    End If

                    'KOLONA RBR

                    If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr = True Then
                        cell = row_item.Cells(kol2)
                        ' Numbering follows the position in the sorted selection, not the stored
                        ' rbr value, so gaps in rbr do not show.
                        cell.AddParagraph(String.Concat((j + 1).ToString(), "."))
                        kol2 = kol2 + 1
                    End If

                    'NAZIV SIFRA

                    If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 1 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra = True Then
                        cell = row_item.Cells(kol2)

                        ' A null Sifra prints three dashes, so the cell is never left empty.
                        If red_item_artikla("Sifra").Equals(System.DBNull.Value) = False Then
                            cell.AddParagraph(red_item_artikla("Sifra").ToString())

                        Else
                            cell.AddParagraph("---")
                        End If
                        kol2 = kol2 + 1
                    End If

                    'NAZIV ARTIKLA

                    cell = row_item.Cells(kol2)
                    ' A null name becomes an empty cell through ToString. The 2 mm right indent
                    ' keeps the text away from the next column.
                    Dim celliDescribtion As Paragraph = cell.AddParagraph(red_item_artikla("Naziv").ToString())
                    celliDescribtion.Format.RightIndent = Unit.FromMillimeter(2)

                    kol2 = kol2 + 1

                    'AKO JE OBRDNUT REDOSLJED NAZIV FAKTURE
                    If bPredlozakNarudzbenica.NarudzbenicaRedosljedNazivSifra = 0 And bPredlozakNarudzbenica.NarudzbenicaArtikliSifra = True Then
                        cell = row_item.Cells(kol2)

                        If red_item_artikla("Sifra").Equals(System.DBNull.Value) = False Then
                            celliDescribtion = cell.AddParagraph(red_item_artikla("Sifra").ToString())
                            celliDescribtion.Format.RightIndent = Unit.FromMillimeter(2)

                        Else
                            cell.AddParagraph("---")
                        End If

                        kol2 = kol2 + 1
                    End If

                    'KATALOŠKI ARTIKLA
                    If bPredlozakNarudzbenica.NarudzbenicaArtikliKataloski = True Then
                        cell = row_item.Cells(kol2)
                        ' Kataloski and Mjera are printed through ToString, so nulls give empty
                        ' cells rather than dashes.
                        cell.AddParagraph(red_item_artikla("Kataloski").ToString())
                        kol2 = kol2 + 1
                    End If

                    'MJERA
                    If bPredlozakNarudzbenica.NarudzbenicaArtikliMjera = True Then
                        cell = row_item.Cells(kol2)
                        cell.AddParagraph(red_item_artikla("Mjera").ToString())
                        kol2 = kol2 + 1
                    End If


                    'KOLIČINA
                    cell = row_item.Cells(kol2)
                    ' Quantity uses the company's decimal setting and the current culture's
                    ' separators. FormatNumber needs a numeric Kolicina here.
                    cell.AddParagraph(FormatNumber(red_item_artikla("Kolicina"), bOpcijeTvrtka.NarudzbenicaKolicinaDecimala))
                    kol2 = kol2 + 1


                    'NABAVNA CIJENA
                    If bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena = True Then
                        cell = row_item.Cells(kol2)
                        ' A null price prints dashes, otherwise two decimals are shown.
                        If red_item_artikla("Cijena").Equals(System.DBNull.Value) = False Then
                            cell.AddParagraph(FormatNumber(red_item_artikla("Cijena"), 2))
                        Else
                            cell.AddParagraph("---")
                        End If

                        kol2 = kol2 + 1
                    End If

                    'IZNOS
                    If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos = True Then
                        cell = row_item.Cells(kol2)

                        ' Only priced rows count towards the total. Price 12.50 times quantity 3
                        ' adds 37.50, while a row with a null price shows dashes and adds nothing.
                        If red_item_artikla("Cijena").Equals(System.DBNull.Value) = False Then
                            iznos_fakture = iznos_fakture + CDec(red_item_artikla("Cijena")) * CDec(red_item_artikla("Kolicina"))
                            cell.AddParagraph(FormatNumber(CDec(red_item_artikla("Cijena")) * CDec(red_item_artikla("Kolicina")), 2))
                        Else
                            cell.AddParagraph("---")
                        End If
                        kol2 = kol2 + 1
                    End If


                    'TEKST POSLIJE TABLICE DODATNI RED ZA SVAKI ARTIKL

                    If bPredlozakNarudzbenica.NarudzbenicaArtikliDodatno = True AndAlso red_item_artikla("Dodatno").Equals(System.DBNull.Value) = False Then
                        ' An item with extra text gets a second row beneath it. KeepWithNext keeps
                        ' the pair on one page, and the item's after-spacing shrinks to 0.1 cm so
                        ' the text sits close under it.
                        row_item.Format.KeepWithNext = True
                        row_item.Format.SpaceAfter = Unit.FromCentimeter(0.1)
                        row_item = tabela.AddRow

                        Dim kkk As Integer = 0

                        ' The extra text starts in the second cell when Rbr is shown and in the
                        ' first otherwise, then spans two columns through MergeRight = 1.
                        If bPredlozakNarudzbenica.NarudzbenicaArtikliRbr = True Then
                            cell = row_item.Cells(1)
                        Else
                            cell = row_item.Cells(0)
                        End If

                        If bPredlozakNarudzbenica.NarudzbenicaArtikliSifra = True Then
                            kkk += 1
                        End If
                        cell.MergeRight = 1

                        cell.AddParagraph(red_item_artikla("Dodatno").ToString()).Format.Font = fontDodatno.Clone()


                        ' Optional line between an item and its extra text. Its width in points is
                        ' taken from the template unhalved, unlike the other borders.
                        If bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrta = True Then
                            cell.Borders.Top.Visible = True
                            cell.Borders.Top.Width = Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrtaSirina))
                            cell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrtaBoja.A,
                                                                            bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrtaBoja.R,
                                                                            bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrtaBoja.G,
                                                                            bPredlozakNarudzbenica.NarudzbenicaArtikliDodatnoCrtaBoja.B)
                        End If

                        ' With extra text, the item separator is drawn under the extra row, so an
                        ' item and its text form one bordered unit. The width is half the template
                        ' value: 1 gives 0.5 pt.
                        If bPredlozakNarudzbenica.NarudzbenicaGraniceArtikli = True Then
                            row_item.Borders.Bottom.Visible = True
                            row_item.Borders.Bottom.Width = Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaArtikliSirina / 2))
                            row_item.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.A,
                                                                           bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.R,
                                                                           bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.G,
                                                                           bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.B)
                        End If

                        ' The extra row gets the usual half spacing after it, and no space before
                        ' is set.
                        row_item.Format.SpaceAfter = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaArtikliRazmak / 2))
                    Else

                        'GRANICA IZMEĐU DVA ARTIKLA
                        'Bottom

                        If bPredlozakNarudzbenica.NarudzbenicaGraniceArtikli = True Then
                            ' Without extra text the separator goes directly under the item row.
                            row_item.Borders.Bottom.Visible = True
                            row_item.Borders.Bottom.Width = Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaArtikliSirina / 2))
                            row_item.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.A,
                                                                           bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.R,
                                                                           bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.G,
                                                                           bPredlozakNarudzbenica.IspisNarudzbenicaBojaArtikli.B)
                        End If
                    End If

                Next

                'ZADNJI RED TABELE UKUPNO ITEM
                Dim SaberiIznos As Integer = 0
                ' SaberiIznos records whether a total row exists. The border code below subtracts
                ' it so that the bottom and side edges stop above the total.
                If bPredlozakNarudzbenica.NarudzbenicaArtikliIznos = True Then
                    SaberiIznos = 1
                    Dim pici As Integer
                    ' With more than five columns the total occupies the last two cells: index
                    ' count - 2, merged one to the right. Otherwise it occupies only the last
                    ' cell. Seven columns put the total at 5 merged with 6 and the label in 0
                    ' spanning 0 to 4. Five columns put the total at 4 and the label over 0 to 3.
                    If tabela.Columns.Count > 5 Then
                        pici = tabela.Columns.Count - 2
                    Else
                        pici = tabela.Columns.Count - 1
                    End If
                    Dim row_last As Row = row_item

                    row = tabela.AddRow()

                    If tabela.Columns.Count > 5 Then
                        row.Cells(tabela.Columns.Count - 2).MergeRight = 1
                    End If
                    ' FormatirajIznosValuta formats the total with two decimals and also receives
                    ' the row's Datum.
                    Dim celiTotal As Paragraph = row.Cells(pici).AddParagraph(String.Concat(FormatirajIznosValuta(iznos_fakture, 2, pomocni_red_fakture("Datum"))))
                    celiTotal.Format.Font = fontBodyBold.Clone()
                    celiTotal.Format.Alignment = ParagraphAlignment.Right

                    If tabela.Columns.Count > 5 Then
                        row.Cells(0).MergeRight = tabela.Columns.Count - 3
                    Else
                        row.Cells(0).MergeRight = tabela.Columns.Count - 2
                    End If

                    Dim celiIznos = row.Cells(0).AddParagraph(bTrenutniJezik.IznosIznos)
                    If celiIznos IsNot Nothing Then
                        celiIznos.Format.Font = fontBodyBold.Clone()
                        celiIznos.Format.Alignment = ParagraphAlignment.Right
                    End If
                    ' Asks MigraDoc to keep the last item row, or its extra row, together with the
                    ' following rows, so the total row is not separated from the items by a page
                    ' break.
                    row_last.KeepWith = SaberiIznos + 1
                End If


                ' Spacing after the table is the template value in centimetres, applied as space
                ' before one empty paragraph, or two empty paragraphs when there is no value. The
                ' further empty paragraph below is added in both cases.
                If bPredlozakNarudzbenica.NarudzbenicaRazmakNakonContent > 0 Then
                    Dim paraRazmak As Paragraph = section.AddParagraph()
                    paraRazmak.Format.SpaceBefore = Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRazmakNakonContent))
                Else
                    section.AddParagraph()
                    Dim paraRazmak As Paragraph = section.AddParagraph()
                End If

                Dim paraRazmak1 As Paragraph = section.AddParagraph()


                ' Borders are set only after all rows exist, because SetEdge works on row and
                ' column ranges of the finished table. This call draws the top edge of the header
                ' row across all columns at half the template width.
                If bPredlozakNarudzbenica.NarudzbenicaGraniceTop = True Then
                    tabela.SetEdge(0, 0, tabela.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaVrhSirina / 2)), New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.IspisNarudzbenicaBojaVrh.A,
                                                                                                                                                                                                                        bPredlozakNarudzbenica.IspisNarudzbenicaBojaVrh.R,
                                                                                                                                                                                                                        bPredlozakNarudzbenica.IspisNarudzbenicaBojaVrh.G,
                                                                                                                                                                                                                        bPredlozakNarudzbenica.IspisNarudzbenicaBojaVrh.B))
                End If

                If bPredlozakNarudzbenica.NarudzbenicaGraniceGore = True Then
                    ' Row 1 is the first item row, so this draws the line between the header and
                    ' the items.
                    tabela.SetEdge(0, 1, tabela.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaGornjaSirina / 2)), New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.IspisNarudzbenicaBojaGore.A,
                                                                                                                                                                                                                          bPredlozakNarudzbenica.IspisNarudzbenicaBojaGore.R,
                                                                                                                                                                                                                          bPredlozakNarudzbenica.IspisNarudzbenicaBojaGore.G,
                                                                                                                                                                                                                          bPredlozakNarudzbenica.IspisNarudzbenicaBojaGore.B))
                End If

                If bPredlozakNarudzbenica.NarudzbenicaGraniceDole = True Then
                    ' The bottom line goes under the row just above the total. Header plus 3 items
                    ' plus total is 5 rows, so 5 - (1 + 1) = 3, the last item. Without a total, 4
                    ' rows give 4 - 1 = 3 as well.
                    tabela.SetEdge(0, tabela.Rows.Count - (SaberiIznos + 1), tabela.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaDonjaSirina / 2)), New MigraDoc.DocumentObjectModel.Color(bPredlozakNarudzbenica.IspisNarudzbenicaBojaDole.A,
                                                                                                                                                                                                                                                         bPredlozakNarudzbenica.IspisNarudzbenicaBojaDole.R,
                                                                                                                                                                                                                                                         bPredlozakNarudzbenica.IspisNarudzbenicaBojaDole.G,
                                                                                                                                                                                                                                                         bPredlozakNarudzbenica.IspisNarudzbenicaBojaDole.B))
                End If


                If bPredlozakNarudzbenica.NarudzbenicaGraniceRubovi = True Then

                    ' Side edges cover Rows.Count - SaberiIznos rows from the top, so they also
                    ' stop above the total row. They are always black, unlike the other borders.
                    tabela.SetEdge(0, 0, 1, tabela.Rows.Count - (SaberiIznos), Edge.Left, BorderStyle.Single,
                                       Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRuboviSirina / 2)),
                                       MigraDoc.DocumentObjectModel.Colors.Black)
                    tabela.SetEdge(tabela.Columns.Count - 1, 0, 1, tabela.Rows.Count - (SaberiIznos), Edge.Right, BorderStyle.Single,
                                       Unit.FromPoint(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaRuboviSirina / 2)),
                                       MigraDoc.DocumentObjectModel.Colors.Black)
                End If

                ' The text after the table goes through the same DokumentDajKomentar processing as
                ' TekstPrije but gets no extra spacing.
                If pomocni_red_fakture("TekstPoslije").ToString().Length > 0 Then

                    Dim sPrijeDodatno As String
                    sPrijeDodatno = kGlavna.DokumentDajKomentar(pomocni_red_fakture("TekstPoslije").ToString(), pomocni_red_fakture, broj_fakture_, ArtikalDodatnoParent.Narudzbenica)

                    Dim ispis_prije As Paragraph = section.AddParagraph(sPrijeDodatno)

                End If

                'DODAJ PEČAT
                If bPredlozakNarudzbenica.NarudzbenicaPECAT = True And IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.PecatPathString)) = True Then

                    'NAČIN PERSPEKTIVE ILI APSOLUTNOG RASPOREĐIVANJA

                    Dim logoImage As Shapes.Image = section.AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.PecatPathString))
                    ' Stamp width in centimetres. It feeds only the horizontal position below.
                    Dim SirinaPecata As Double

                    ' When NarudzbenicaAutoPecatSize is True, the template's width and height are
                    ' applied to the image. Otherwise the image keeps its own size, and PdfSharp's
                    ' XImage is opened only to read that size, treated as points, converted to
                    ' centimetres and then disposed.
                    If bPredlozakNarudzbenica.NarudzbenicaAutoPecatSize = True Then
                        SirinaPecata = Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaPecatSirina)
                        Dim VisinaPecata As Double = Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaPecatVisina)

                        logoImage.SetValue("Height", Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaPecatVisina)))
                        logoImage.SetValue("Width", Unit.FromCentimeter(Convert.ToDouble(bPredlozakNarudzbenica.NarudzbenicaPecatSirina)))
                    Else
                        Dim ximage2 As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakNarudzbenica.PecatPathString))
                        SirinaPecata = XUnit.FromPoint(ximage2.Size.Width).Centimeter
                        Dim VisinaPecata As Double = XUnit.FromPoint(ximage2.Size.Height).Centimeter
                        ximage2.Dispose()

                    End If

                    ' Left is measured from the left margin. Position 0 puts the stamp at header
                    ' width minus stamp width, 17 cm - 4 cm = 13 cm. Position 1 centres it at 8.5
                    ' cm - 2 cm = 6.5 cm. Any value other than 0, 1 or 2 leaves Left unset.
                    Select Case bPredlozakNarudzbenica.NarudzbenicaPecatPozicija
                        Case 0
                            'DESNO
                            logoImage.Left = Unit.FromCentimeter(Unit.FromMillimeter(sirina_zaglavlja).Centimeter - SirinaPecata)

                        Case 1
                            'SREDINA
                            logoImage.Left = Unit.FromCentimeter(Unit.FromMillimeter(sirina_zaglavlja).Centimeter / 2 - SirinaPecata / 2)

                        Case 2
                            'LIJEVO
                            logoImage.Left = Unit.FromMillimeter(0)

                    End Select

                    ' The stamp is anchored to the margin horizontally and to the paragraph
                    ' vertically. WrapStyle.Through lets it overlap the surrounding text instead
                    ' of moving it.
                    logoImage.RelativeHorizontal = RelativeHorizontal.Margin
                    logoImage.RelativeVertical = RelativeVertical.Paragraph
                    logoImage.WrapFormat.Style = WrapStyle.Through

                End If

                'DODAJ POTPIS
                If bPredlozakNarudzbenica.NarudzbenicaPotpisDirektora = True Then
                    ' Only a non-empty PotpisDirektor produces the frame. It sits at the top of
                    ' the current line against the right margin, is half the header width wide
                    ' (170 mm gives 85 mm), and holds centred text in fontMali.
                    If bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                        Dim tfPotpis As TextFrame = section.AddTextFrame()
                        Dim paraPotpis As Paragraph = tfPotpis.AddParagraph(bOpcijeTvrtka.PotpisDirektor)
                        tfPotpis.RelativeVertical = RelativeVertical.Line
                        tfPotpis.RelativeHorizontal = RelativeHorizontal.Margin
                        paraPotpis.Format.Font = fontMali.Clone()
                        paraPotpis.Format.Alignment = ParagraphAlignment.Center
                        tfPotpis.Top = ShapePosition.Top
                        tfPotpis.Left = ShapePosition.Right
                        tfPotpis.WrapFormat.Style = WrapStyle.Through
                        tfPotpis.Width = Unit.FromMillimeter(sirina_zaglavlja / 2)
                    End If
                End If

                ' TextMeasurement still holds fontBodyBold here. NarudzbenicaFooter builds the
                ' footer with it and fontFooter and returns its height in millimetres, which
                ' becomes the bottom margin so body text ends above the footer.
                visina_podnozja_stranice = NarudzbenicaFooter(section, TextMeasurement, sirina_zaglavlja, fontFooter)
                section.PageSetup.BottomMargin = Unit.FromMillimeter(visina_podnozja_stranice)
            End With
        Next


        ' Only deleting, rendering, saving and opening are inside the handler; the document is
        ' already fully built at this point.
        Try

            ' Any existing file is deleted first. If the file is locked, Delete throws and the
            ' method reports the message and returns False.
            If IO.File.Exists(_filename) Then IO.File.Delete(_filename)


            If file_format = 0 Then

                ' The True argument selects Unicode rendering. RenderDocument must run before Save
                ' writes the file.
                Dim pdfRenderer As PdfDocumentRenderer = New PdfDocumentRenderer(True) With {.Document = document}

                pdfRenderer.RenderDocument()
                pdfRenderer.Save(_filename)
            Else
                Dim rtfRenderer As RtfDocumentRenderer = New RtfDocumentRenderer()
                ' Any file_format other than 0 writes RTF straight to the target file.
                rtfRenderer.Render(document, _filename, Nothing)
            End If

            'OTVORI DOKUMENT AODMAH
            If pokreni = True Then

                ' OtvoriDatoteku is reached only after a successful save.
                OtvoriDatoteku(_filename)

            End If


            Return True
        Catch ex As Exception
            ' The error is shown to the user and not rethrown, so callers see only the False
            ' result.
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

End Class
