' Builds delivery notes as a MigraDoc document, one section per row of kPrintanje.Tablica, and
' renders the whole document to a PDF or RTF file. Page size comes from the printer settings;
' fonts, colours, margins, spacing, borders and visible columns come from bPredlozakOtpremnica;
' company-wide choices come from bOpcijeTvrtka. Each section is built in page order:
' OtpremnicaHeader sets the top margin, then come the recipient and date blocks, the title, the
' item table with totals, the remarks, the stamp and the signatures, and OtpremnicaFooter sets the
' bottom margin. One TextMeasurement object is shared by all steps and has its Font switched
' before each group of measurements. The usable line width PageMargine sizes every frame and
' positions the stamp.
Option Compare Text

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports System.Text
Imports System.IO

Partial Public Class Exporter

#Region "Dostavne-robni printanje"

    ''' <summary>
    ''' Returns True once the file is written, and opened as well when pokreni is True. It returns
    ''' False after a message box when deleting, rendering or saving fails. A file_format of 0
    ''' selects PDF and any other value selects RTF. A _Sustav of 0 takes the title from
    ''' NaslovDostavnica and any other value takes it from NaslovOtpremnicaMalo. Exceptions raised
    ''' while the sections are built, including the two column-setup exceptions, are outside the Try
    ''' and reach the caller.
    ''' </summary>
    Function ExportDostavnice(ByVal _filename As String, ByVal file_format As Integer, ByVal _Sustav As Integer, ByVal _PostavkePrintera As Printing.PrinterSettings, kPrintanje As Printanje, Optional ByVal pokreni As Boolean = True) As Boolean

        Dim redak As DataRow = Nothing
        Dim Document As New Document

        Document.Info.Author = "inFarkturiranje"
        Document.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.invoicing.example"

        ' A template orientation of 0 or more takes priority. A negative value falls back to the
        ' printer's Landscape flag. The integer is assigned directly to MigraDoc's Orientation
        ' enum, so the template stores the enum's numeric values.
        If bPredlozakOtpremnica.DocumentOrientation > -1 Then
            Document.DefaultPageSetup.Orientation = bPredlozakOtpremnica.DocumentOrientation
        Else
            If _PostavkePrintera.DefaultPageSettings.Landscape Then
                Document.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
            Else
                Document.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
            End If
        End If

        Dim dxUnit As Unit
        Dim dyUnit As Unit

        ' Maps the printer's paper kind to a MigraDoc page format. Rotated, transverse, extra,
        ' plus and small variants collapse onto their base size because orientation was already
        ' chosen above.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind

            Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated

                Document.DefaultPageSetup.PageFormat = PageFormat.A6

            Case Printing.PaperKind.A5, Printing.PaperKind.A5Extra, Printing.PaperKind.A5Rotated, Printing.PaperKind.A5Transverse

                Document.DefaultPageSetup.PageFormat = PageFormat.A5

            Case Printing.PaperKind.A4, Printing.PaperKind.A4Extra, Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated, Printing.PaperKind.A4Small, Printing.PaperKind.A4Transverse

                Document.DefaultPageSetup.PageFormat = PageFormat.A4

            Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated, Printing.PaperKind.A3Transverse

                Document.DefaultPageSetup.PageFormat = PageFormat.A3

            Case Printing.PaperKind.A2

                Document.DefaultPageSetup.PageFormat = PageFormat.A2

            Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated, Printing.PaperKind.B5Transverse

                Document.DefaultPageSetup.PageFormat = PageFormat.B5

            Case Printing.PaperKind.Ledger

                Document.DefaultPageSetup.PageFormat = PageFormat.Ledger

            Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra

                Document.DefaultPageSetup.PageFormat = PageFormat.Legal

            Case Printing.PaperKind.Letter, Printing.PaperKind.LetterExtra, Printing.PaperKind.LetterExtraTransverse, Printing.PaperKind.LetterPlus, Printing.PaperKind.LetterRotated, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterTransverse

                Document.DefaultPageSetup.PageFormat = PageFormat.Letter

            Case Printing.PaperKind.Standard11x17

                Document.DefaultPageSetup.PageFormat = PageFormat.P11x17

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

        ' dxUnit and dyUnit receive the width and height of the selected format. They are copied
        ' into the page setup and are also the base for the usable width PageMargine below.
        PageSetup.GetPageSize(Document.DefaultPageSetup.PageFormat, dxUnit, dyUnit)

        Document.DefaultPageSetup.PageHeight = dyUnit
        Document.DefaultPageSetup.PageWidth = dxUnit

        ' Each font copies its name, size and style from a template font and takes its colour from
        ' a separate template colour. The item font takes the header colour, not the content
        ' colour.
        Dim StyleArtikli As New MigraDoc.DocumentObjectModel.Font(bPredlozakOtpremnica.OtpremnicaFontV.Name, bPredlozakOtpremnica.OtpremnicaFontV.Size)

        StyleArtikli.Bold = bPredlozakOtpremnica.OtpremnicaFontV.Bold
        StyleArtikli.Underline = bPredlozakOtpremnica.OtpremnicaFontV.Underline
        StyleArtikli.Italic = bPredlozakOtpremnica.OtpremnicaFontV.Italic
        StyleArtikli.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaBojaHeader.A, bPredlozakOtpremnica.OtpremnicaBojaHeader.R, bPredlozakOtpremnica.OtpremnicaBojaHeader.G, bPredlozakOtpremnica.OtpremnicaBojaHeader.B)

        Dim StyleContent As New MigraDoc.DocumentObjectModel.Font(bPredlozakOtpremnica.OtpremnicaFontM.Name, bPredlozakOtpremnica.OtpremnicaFontM.Size)

        StyleContent.Bold = bPredlozakOtpremnica.OtpremnicaFontM.Bold
        StyleContent.Underline = bPredlozakOtpremnica.OtpremnicaFontM.Underline
        StyleContent.Italic = bPredlozakOtpremnica.OtpremnicaFontM.Italic
        StyleContent.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaBojaContent.A, bPredlozakOtpremnica.OtpremnicaBojaContent.R, bPredlozakOtpremnica.OtpremnicaBojaContent.G, bPredlozakOtpremnica.OtpremnicaBojaContent.B)

        Dim StyleContentDodatno As New MigraDoc.DocumentObjectModel.Font(bPredlozakOtpremnica.OtpremnicaFontDodatno.Name, bPredlozakOtpremnica.OtpremnicaFontDodatno.Size)

        StyleContentDodatno.Bold = bPredlozakOtpremnica.OtpremnicaFontDodatno.Bold
        StyleContentDodatno.Underline = bPredlozakOtpremnica.OtpremnicaFontDodatno.Underline
        StyleContentDodatno.Italic = bPredlozakOtpremnica.OtpremnicaFontDodatno.Italic
        StyleContentDodatno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaFontDodatnoBoja.A, bPredlozakOtpremnica.OtpremnicaFontDodatnoBoja.R, bPredlozakOtpremnica.OtpremnicaFontDodatnoBoja.G, bPredlozakOtpremnica.OtpremnicaFontDodatnoBoja.B)

        ' Uses the same face and colour as StyleContent but is always bold. It is used for the
        ' column header row and is the base for StyleUkupno.
        Dim StyleContentBold As New MigraDoc.DocumentObjectModel.Font(bPredlozakOtpremnica.OtpremnicaFontM.Name, bPredlozakOtpremnica.OtpremnicaFontM.Size)

        StyleContentBold.Bold = True
        StyleContentBold.Underline = bPredlozakOtpremnica.OtpremnicaFontM.Underline
        StyleContentBold.Italic = bPredlozakOtpremnica.OtpremnicaFontM.Italic
        StyleContentBold.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaBojaContent.A, bPredlozakOtpremnica.OtpremnicaBojaContent.R, bPredlozakOtpremnica.OtpremnicaBojaContent.G, bPredlozakOtpremnica.OtpremnicaBojaContent.B)

        ' The title font is always bold, whatever the template says. It is used for the title, the
        ' recipient block and the date block.
        Dim StyleNaslov As New MigraDoc.DocumentObjectModel.Font(bPredlozakOtpremnica.OtpremnicaFontNaslov.Name, bPredlozakOtpremnica.OtpremnicaFontNaslov.Size)

        StyleNaslov.Bold = True
        StyleNaslov.Underline = bPredlozakOtpremnica.OtpremnicaFontNaslov.Underline
        StyleNaslov.Italic = bPredlozakOtpremnica.OtpremnicaFontNaslov.Italic
        StyleNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaBojaNaslov.A, bPredlozakOtpremnica.OtpremnicaBojaNaslov.R, bPredlozakOtpremnica.OtpremnicaBojaNaslov.G, bPredlozakOtpremnica.OtpremnicaBojaNaslov.B)

        Dim FootnoteStyle As New MigraDoc.DocumentObjectModel.Font(bPredlozakOtpremnica.OtpremnicaFontF.Name, bPredlozakOtpremnica.OtpremnicaFontF.Size)

        FootnoteStyle.Bold = bPredlozakOtpremnica.OtpremnicaFontF.Bold
        FootnoteStyle.Underline = bPredlozakOtpremnica.OtpremnicaFontF.Underline
        FootnoteStyle.Italic = bPredlozakOtpremnica.OtpremnicaFontF.Italic
        FootnoteStyle.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaBojaFooter.A, bPredlozakOtpremnica.OtpremnicaBojaFooter.R, bPredlozakOtpremnica.OtpremnicaBojaFooter.G, bPredlozakOtpremnica.OtpremnicaBojaFooter.B)

        ' The font is cloned so that clearing Bold for the totals leaves StyleContentBold
        ' unchanged.
        Dim StyleUkupno As MigraDoc.DocumentObjectModel.Font = StyleContentBold.Clone

        If Not bPredlozakOtpremnica.OtpremnicaUkupnoBold Then StyleUkupno.Bold = False

        Dim PageMargine As Double

        PageMargine = 0.0

        ' PageMargine is the usable line width in millimetres: the page width minus the left and
        ' right margins. In landscape, the page height dyUnit is taken as the width. Example: A4
        ' portrait, 210 mm wide, with template margins of 2 cm and 2 cm gives 210 − (20 + 20) =
        ' 170 mm. The same margins in landscape give 297 − 40 = 257 mm.
        If Document.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape Then

            ' When OtpremnicaMargine is True, the document's default margins are kept. When it is
            ' False, the template margins are used, converted from centimetres.
            If bPredlozakOtpremnica.OtpremnicaMargine Then
                PageMargine = dyUnit.Millimeter - (Document.DefaultPageSetup.RightMargin.Millimeter + Document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                PageMargine = dyUnit.Millimeter - (Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaMargineLijevo).Millimeter + Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaMargineDesno).Millimeter)
            End If

        Else

            If bPredlozakOtpremnica.OtpremnicaMargine Then
                PageMargine = dxUnit.Millimeter - (Document.DefaultPageSetup.RightMargin.Millimeter + Document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' Only the portrait branch writes the template margins into DefaultPageSetup. Each
                ' section sets them again further down.
                Document.DefaultPageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaMargineLijevo)
                Document.DefaultPageSetup.RightMargin = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaMargineDesno)
                PageMargine = dxUnit.Millimeter - (Document.DefaultPageSetup.RightMargin.Millimeter + Document.DefaultPageSetup.LeftMargin.Millimeter)
            End If

        End If

        ' Receives the printer settings together with the item, content and footnote fonts built
        ' above.
        DefinirajStilove(Document, _PostavkePrintera, StyleArtikli, StyleContent, FootnoteStyle)

        Document.Info.Title = "Otpremnica"
        Document.Info.Subject = "Otpremnice"
        Document.Info.Author = "inFarkturiranje"

        ' tm measures strings in whatever font is currently assigned to its Font property. Every
        ' later measurement therefore reflects the most recent assignment, and each step reassigns
        ' the font before measuring.
        Dim tm As TextMeasurement = New TextMeasurement(StyleArtikli)

        tm.Font = StyleContentBold.Clone

        Dim _kolona As Column
        Dim _cell As MigraDoc.DocumentObjectModel.Tables.Cell = Nothing
        Dim _i As Integer
        Dim RedniBrojKolonaSirina As Double

        RedniBrojKolonaSirina = 0.0

        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("RedniBroj") Then

            RedniBrojKolonaSirina = tm.MeasureString("Rbr.AA", UnitType.Millimeter).Width
            RedniBrojKolonaSirina = RedniBrojKolonaSirina + (RedniBrojKolonaSirina / 10 * 2.25)

            Dim DefaultWidthKolone As Double

            DefaultWidthKolone = (PageMargine - RedniBrojKolonaSirina) / bPredlozakOtpremnica.BrojVidljivihKolona()

        Else

            Dim DefaultWidthKolone As Double

            DefaultWidthKolone = (PageMargine) / (bPredlozakOtpremnica.BrojVidljivihKolona())

        End If

        ' Each row of kPrintanje.Tablica becomes its own section, so every delivery note starts a
        ' new section with its own margins. The note's items are fetched further down by the row's
        ' ID.
        For Each redak In kPrintanje.Tablica.Rows

            ' tm.Font is left on the bold content font at the end of each note. It is reset here
            ' so the header measurements use the item font. All frame widths below
            ' depend on whichever font tm holds at that moment.
            tm.Font = StyleArtikli.Clone

            Dim Section As Section = Document.AddSection
            Dim xVisina As Double
            Dim sb As New Text.StringBuilder
            Dim brojredova As Integer = 0

            ' OtpremnicaHeader draws the header into the section and returns its height in
            ' millimetres. That height becomes the section's top margin, so the body starts below
            ' the header: 45 mm of header gives a 45 mm top margin.
            xVisina = OtpremnicaHeader(Section, tm, PageMargine)

            ' sb collects the recipient block line by line, and brojredova counts the lines, which
            ' later sets the frame height. A field is skipped when it is DBNull or empty. Each
            ' line after the partner name is preceded by a new line.
            With sb

                If Not IsDBNull(redak.Item("Partner")) Then

                    .Append(redak.Item("Partner").ToString)
                    brojredova += 1

                End If

                If bOpcijeTvrtka.PartnerIspisDodatno Then

                    If Not redak.Item("Dodatno").Equals(DBNull.Value) Then

                        If redak.Item("Dodatno").ToString.Length > 0 Then

                            .Append(vbNewLine & redak.Item("Dodatno").ToString)
                            brojredova += 1

                        End If

                    End If

                End If

                If Not IsDBNull(redak.Item("Adresa")) Then

                    If redak.Item("Adresa").ToString.Trim.Length > 0 Then

                        .Append(vbNewLine)
                        .Append(redak.Item("Adresa").ToString)
                        brojredova += 1

                    End If

                End If

                If Not IsDBNull(redak.Item("Mjesto")) Then

                    If redak.Item("Mjesto").ToString.Trim.Length > 0 Then

                        .Append(vbNewLine)
                        .Append(redak.Item("Mjesto").ToString)
                        brojredova += 1

                        ' The country is appended on the same line as the place, so it does not
                        ' add to brojredova.
                        If Not IsDBNull(redak.Item("Drzava")) Then

                            If redak.Item("Drzava").ToString.Length > 0 Then

                                .Append(", ")
                                .Append(redak.Item("Drzava").ToString)

                            End If

                        End If

                    End If

                End If

                ' When PartnerIspisMBOIB is 0, the Maticni value is printed with the
                ' bTrenutniJezik.MB label. Any other value prints the OIB value instead, so at
                ' most one of the two appears.
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then

                    If Not IsDBNull(redak.Item("Maticni")) Then

                        If redak.Item("Maticni").ToString.Length > 0 Then

                            .Append(vbNewLine)
                            .Append(bTrenutniJezik.MB & redak.Item("Maticni").ToString)
                            brojredova += 1

                        End If

                    End If

                Else

                    If Not IsDBNull(redak.Item("OIB")) Then

                        If redak.Item("OIB").ToString.Trim.Length > 0 Then

                            .Append(vbNewLine)
                            .Append(bTrenutniJezik.OIB_TEXT & redak.Item("OIB").ToString)
                            brojredova += 1

                        End If

                    End If

                End If

                ' The Kontakt line and the Telefon line below both depend on the same
                ' OtpremnicaPartnerIspisKontakt flag.
                If bPredlozakOtpremnica.OtpremnicaPartnerIspisKontakt Then

                    If Not IsDBNull(redak.Item("Kontakt")) Then

                        If redak.Item("Kontakt").ToString.Trim.Length > 0 Then

                            .Append(vbNewLine)
                            .Append("Kontakt : " & redak.Item("Kontakt").ToString)
                            brojredova += 1

                        End If

                    End If

                End If

                If bPredlozakOtpremnica.OtpremnicaPartnerIspisKontakt Then

                    If Not IsDBNull(redak.Item("Telefon")) Then

                        If redak.Item("Telefon").ToString.Trim.Length > 0 Then

                            .Append(vbNewLine)
                            .Append("Telefon : " & redak.Item("Telefon").ToString)
                            brojredova += 1

                        End If

                    End If

                End If

                If bPredlozakOtpremnica.OtpremnicaPartnerIspisMail Then

                    If Not IsDBNull(redak.Item("Mail")) Then

                        If redak.Item("Mail").ToString.Trim.Length > 0 Then

                            .Append(vbNewLine)
                            .Append("e-mail : " & redak.Item("Mail").ToString)
                            brojredova += 1

                        End If

                    End If

                End If

            End With

            Section.PageSetup.TopMargin = Unit.FromMillimeter(xVisina)

            ' When template margins are used, they are repeated on the section, so the section
            ' uses the same widths from which PageMargine was computed.
            If Not bPredlozakOtpremnica.OtpremnicaMargine Then

                Section.PageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaMargineLijevo)
                Section.PageSetup.RightMargin = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaMargineDesno)

            End If

            ' The recipient and date texts are printed in StyleNaslov, so the measurements switch
            ' to that font first.
            tm.Font = StyleNaslov.Clone

            ' The frame height is one line height times the number of recipient lines. With a 5 mm
            ' line and four lines, the frame is 20 mm tall.
            Dim minimumVisina As Double = tm.MeasureString("A", UnitType.Millimeter).Height * brojredova

            Dim minimumSirina As Double

            ' The frame width is the measured width of the recipient text plus the width of one
            ' letter A as padding, e.g. 60 mm + 2.5 mm = 62.5 mm.
            minimumSirina = tm.MeasureString(sb.ToString, UnitType.Millimeter).Width + tm.MeasureString("A", UnitType.Millimeter).Width

            Dim brojredovaDatuma As Integer = 1
            Dim lijevi_stupac_datum As String = String.Empty

            ' The date block is built in this order: an optional template text on its own line;
            ' then the seat, a comma, an optional prefix text and the date in dd.MM.yyyy; then an
            ' optional line with OtpremniceIzradioTekst followed by the Izradio value.
            If bPredlozakOtpremnica.OtpremniceTekstIznadDatuma Then

                If bPredlozakOtpremnica.OtpremniceTekstIznadDatumaTekst.Length > 0 Then

                    lijevi_stupac_datum = bPredlozakOtpremnica.OtpremniceTekstIznadDatumaTekst & vbNewLine

                    brojredovaDatuma += 1

                End If

            End If

            If bOpcijeTvrtka.Sjediste.Length > 0 Then

                If bPredlozakOtpremnica.OtpremnicaTesktIspredDatumaBool Then

                    If bPredlozakOtpremnica.OtpremnicaTesktIspredDatuma.Length > 0 Then

                        lijevi_stupac_datum &= bOpcijeTvrtka.Sjediste & ", " & bPredlozakOtpremnica.OtpremnicaTesktIspredDatuma & Format(redak.Item("Datum"), "dd.MM.yyyy")

                    Else

                        lijevi_stupac_datum &= bOpcijeTvrtka.Sjediste & ", " & Format(redak.Item("Datum"), "dd.MM.yyyy")

                    End If

                Else

                    lijevi_stupac_datum &= bOpcijeTvrtka.Sjediste & ", " & Format(redak.Item("Datum"), "dd.MM.yyyy")

                End If

            End If

            ' Falls back to the bare date only when nothing has been added so far. That happens
            ' when the seat is empty and no text above the date is configured.
            If lijevi_stupac_datum.Length = 0 Then

                lijevi_stupac_datum = Format(redak.Item("Datum"), "dd.MM.yyyy")

            End If

            If bPredlozakOtpremnica.OtpremniceIzradio Then

                If bPredlozakOtpremnica.OtpremniceIzradioTekst.Length > 0 Then

                    lijevi_stupac_datum = lijevi_stupac_datum & vbNewLine & bPredlozakOtpremnica.OtpremniceIzradioTekst & redak.Item("Izradio").ToString

                End If

            End If

            Dim _textFrame As TextFrame = Nothing
            Dim _paragraf As Paragraph = Nothing

            ' When OtpremnicaPrimateljAlajn is 0, the recipient stays a normal paragraph in the
            ' flow and the date goes into a frame against the right margin. Any other value puts
            ' the date into a frame with centred text and the recipient into a second frame at the
            ' right margin.
            If bPredlozakOtpremnica.OtpremnicaPrimateljAlajn = 0 Then

                _paragraf = Section.AddParagraph(sb.ToString)

                _paragraf.Format.Font = StyleNaslov.Clone


                ' VB compares a number with Nothing as a comparison with zero. A zero or negative
                ' spacing therefore falls back to 6 points, and only a positive value is read as
                ' centimetres, so 1.5 gives 1.5 cm. The same rule repeats for every frame below.
                If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj = Nothing Then

                    _paragraf.Format.SpaceBefore = Unit.FromPoint(6)

                Else

                    If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj > 0 Then

                        _paragraf.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj)

                    Else

                        _paragraf.Format.SpaceBefore = Unit.FromPoint(6)

                    End If

                End If

                ' The date frame is positioned relative to the margins, so its Top is measured
                ' from the top margin, which is the header height set above.
                _textFrame = Section.AddTextFrame

                _paragraf = _textFrame.AddParagraph(lijevi_stupac_datum)

                _paragraf.Format.SpaceAfter = Unit.FromCentimeter(1.0)
                _textFrame.RelativeVertical = RelativeVertical.Margin
                _textFrame.RelativeHorizontal = RelativeHorizontal.Margin

                _paragraf.Format.Alignment = ParagraphAlignment.Left
                _paragraf.Format.Font = StyleNaslov.Clone

                If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj = Nothing Then

                    _textFrame.Top = Unit.FromPoint(6)

                Else

                    If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj > 0 Then

                        _textFrame.Top = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj)

                    Else

                        _textFrame.Top = Unit.FromPoint(6)

                    End If

                End If

                ' The width is the date text measured in StyleNaslov plus one letter A.
                ' ShapePosition.Right pushes the frame against the right margin.
                _textFrame.Width = Unit.FromMillimeter(tm.MeasureString(lijevi_stupac_datum, UnitType.Millimeter).Width + tm.MeasureString("A", UnitType.Millimeter).Width)
                _textFrame.Left = ShapePosition.Right

            Else

                ' In this layout the date frame comes first and gets the same height as the
                ' recipient frame, minimumVisina.
                _textFrame = Section.AddTextFrame

                _paragraf = _textFrame.AddParagraph(lijevi_stupac_datum)

                _paragraf.Format.Alignment = ParagraphAlignment.Center
                _paragraf.Format.Font = StyleNaslov.Clone

                If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj = Nothing Then

                    _textFrame.Top = Unit.FromPoint(6)

                Else

                    If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj > 0 Then

                        _textFrame.Top = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj)

                    Else

                        _textFrame.Top = Unit.FromPoint(6)

                    End If

                End If

                ' Converting to millimetres and back leaves the value unchanged, so the height is
                ' minimumVisina millimetres.
                _textFrame.Height = Unit.FromMillimeter(Unit.FromMillimeter(minimumVisina).Millimeter)
                _textFrame.Width = Unit.FromMillimeter(tm.MeasureString(lijevi_stupac_datum, UnitType.Millimeter).Width + tm.MeasureString("A", UnitType.Millimeter).Width)

                ' The recipient frame takes the width minimumSirina and the height minimumVisina
                ' measured above and is placed at the right margin.
                _textFrame = Section.AddTextFrame
                _paragraf = _textFrame.AddParagraph(sb.ToString)

                _textFrame.RelativeVertical = RelativeVertical.Margin
                _textFrame.RelativeHorizontal = RelativeHorizontal.Margin

                _paragraf.Format.Alignment = ParagraphAlignment.Left
                _paragraf.Format.Font = StyleNaslov.Clone

                If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj = Nothing Then

                    _textFrame.Top = Unit.FromPoint(6)

                Else

                    If bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj > 0 Then

                        _textFrame.Top = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaRazmakZaglavljePrimatelj)

                    Else

                        _textFrame.Top = Unit.FromPoint(6)

                    End If

                End If

                _textFrame.Left = ShapePosition.Right
                _textFrame.Width = Unit.FromMillimeter(minimumSirina)
                _textFrame.Height = Unit.FromMillimeter(Unit.FromMillimeter(minimumVisina).Millimeter)

            End If

            Dim broj_fakture As String = String.Empty

            ' Builds the document number from Broj and Datum according to NumeriranjeRacuna. Case
            ' 0: Broj padded to at least three digits, a slash, then the four-digit year, so Broj
            ' 7 gives 007/ followed by the year. Case 1: the four-digit year, a dash, the
            ' two-digit month, then the padded number with no separator. Any other value leaves
            ' the number empty.
            Select Case bOpcijeTvrtka.NumeriranjeRacuna

                Case 0

                    broj_fakture = Format(redak.Item("Broj"), "00#") & "/" & Format(redak.Item("Datum"), "yyyy")

                Case 1

                    broj_fakture = Format(redak.Item("Datum"), "yyyy") & "-" & Format(redak.Item("Datum"), "MM") & Format(redak.Item("Broj"), "00#")

                Case 2

                    ' A custom template replaces tokens with parts of Datum: <G> to <GGGG> give
                    ' year forms, <M> to <MMMM> month forms and <D> to <DDDD> day forms. Each
                    ' token uses the .NET custom format with the same letter count. Single letters
                    ' carry a % prefix so they are read as custom formats, not standard ones. An
                    ' empty template falls back to the case 0 form.
                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then

                        Dim subStr As String

                        subStr = bOpcijeTvrtka.NumeriranjeCustomString

                        subStr = subStr.Replace("<G>", Format(redak.Item("Datum"), "%y"))
                        subStr = subStr.Replace("<GG>", Format(redak.Item("Datum"), "yy"))
                        subStr = subStr.Replace("<GGG>", Format(redak.Item("Datum"), "yyy"))
                        subStr = subStr.Replace("<GGGG>", Format(redak.Item("Datum"), "yyyy"))

                        subStr = subStr.Replace("<M>", Format(redak.Item("Datum"), "%M"))
                        subStr = subStr.Replace("<MM>", Format(redak.Item("Datum"), "MM"))
                        subStr = subStr.Replace("<MMM>", Format(redak.Item("Datum"), "MMM"))
                        subStr = subStr.Replace("<MMMM>", Format(redak.Item("Datum"), "MMMM"))

                        subStr = subStr.Replace("<D>", Format(redak.Item("Datum"), "%d"))
                        subStr = subStr.Replace("<DD>", Format(redak.Item("Datum"), "dd"))
                        subStr = subStr.Replace("<DDD>", Format(redak.Item("Datum"), "ddd"))
                        subStr = subStr.Replace("<DDDD>", Format(redak.Item("Datum"), "dddd"))

                        ' <B> inserts the number without padding.
                        subStr = subStr.Replace("<B>", redak.Item("Broj").ToString)

                        ' Replaces <BB>, <BBB> and longer tokens. At step i the token has i + 1
                        ' letters B, and the format has i zeros followed by #, giving at least i +
                        ' 1 digits. Example: <BBB> at i = 2 uses 00#, so 7 becomes 007 and 1234
                        ' stays 1234. The template's length bounds the loop, since no longer token
                        ' could fit.
                        For i As Integer = 1 To subStr.Length - 1

                            Dim bStr As String = "<"

                            For j As Integer = 0 To i

                                bStr &= "B"

                            Next

                            bStr &= ">"

                            Dim fStr As String = String.Empty

                            For j As Integer = 0 To i - 1

                                fStr &= "0"

                            Next

                            fStr &= "#"

                            subStr = subStr.Replace(bStr, Format(redak.Item("Broj"), fStr))

                        Next

                        ' <DODATNO> takes the BrojDodatno value, or disappears when that value is
                        ' DBNull.
                        If Not IsDBNull(redak.Item("BrojDodatno")) Then

                            subStr = subStr.Replace("<DODATNO>", redak.Item("BrojDodatno").ToString)

                        Else

                            subStr = subStr.Replace("<DODATNO>", String.Empty)

                        End If

                        broj_fakture = subStr

                    Else

                        broj_fakture = Format(redak.Item("Broj"), "00#") & "/" & Format(redak.Item("Datum"), "yyyy")

                    End If

            End Select

            Dim naslov_broj As String = String.Empty

            ' The title is the template title for the chosen system followed directly by the
            ' number, so the template must supply any separating space. An empty template falls
            ' back to OTPREMNICA br.
            If _Sustav = 0 Then

                If bPredlozakOtpremnica.NaslovDostavnica.Length = 0 Then

                    naslov_broj = "OTPREMNICA br. " & broj_fakture

                Else

                    naslov_broj = bPredlozakOtpremnica.NaslovDostavnica & broj_fakture

                End If

            Else

                If bPredlozakOtpremnica.NaslovOtpremnicaMalo.Length = 0 Then

                    naslov_broj = "OTPREMNICA br. " & broj_fakture

                Else

                    naslov_broj = bPredlozakOtpremnica.NaslovOtpremnicaMalo & broj_fakture

                End If

            End If


            _paragraf = Section.AddParagraph(naslov_broj)
            _paragraf.Style = "Heading1"
            _paragraf.Format.Alignment = ParagraphAlignment.Center
            _paragraf.Format.Font = StyleNaslov.Clone

            ' Follows the same zero-or-Nothing rule: a positive value sets equal space before and
            ' after the title in centimetres, and anything else gives 0.25 cm on each side.
            If bPredlozakOtpremnica.OtpremnicaRazmakNaslov = Nothing Then

                _paragraf.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                _paragraf.Format.SpaceBefore = Unit.FromCentimeter(0.25)

            Else

                If bPredlozakOtpremnica.OtpremnicaRazmakNaslov > 0 Then

                    _paragraf.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaRazmakNaslov)
                    _paragraf.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaRazmakNaslov)

                Else

                    _paragraf.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                    _paragraf.Format.SpaceBefore = Unit.FromCentimeter(0.25)

                End If

            End If

            ' The text before the items is passed to kGlavna.DokumentDajKomentar with the current
            ' row, the document number and the Otpremnica kind, and the result is printed as its
            ' own paragraph.
            If bPredlozakOtpremnica.OtpremnicaTekstPrijeArtikala.Length > 0 Then

                Dim kmk As String

                kmk = kGlavna.DokumentDajKomentar(bPredlozakOtpremnica.OtpremnicaTekstPrijeArtikala, redak, broj_fakture, Tipovi.Class1.ArtikalDodatnoParent.Otpremnica)

                _paragraf = Section.AddParagraph(kmk)

                _paragraf.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                _paragraf.Format.SpaceBefore = Unit.FromCentimeter(0.25)

            End If

            Dim _table As Table = Section.AddTable

            ' The column header and the column sizes are measured in the bold content font.
            tm.Font = StyleContentBold.Clone

            Dim DefaultWidthKolone As Single
            Dim puniSirine As Single

            ' DefaultWidthKolone is one hundredth of the line width, so 170 mm gives 1.7 mm. This
            ' unit and the fill total from KoloneFillUkupno are handed to
            ' RedosljedKolonaNapraviPDFKolone together with the table.
            DefaultWidthKolone = PageMargine / 100
            puniSirine = bPredlozakOtpremnica.KoloneFillUkupno()

            ' Lists the visible columns in their configured order. Each item row fills its cells
            ' in this order through the running index _i, so the order must match the order in
            ' which the table's columns were set up.
            Dim k_lista = From k In bPredlozakOtpremnica.RedosljedKolona
                          Where k.Vidljiva
                          Order By k.RedniBroj
                          Select k

            ' A False result throws. Because this is outside the Try at the end, the exception
            ' leaves the method instead of showing a message box.
            If Not RedosljedKolonaNapraviPDFKolone(bPredlozakOtpremnica.RedosljedKolona, _table, _kolona, DefaultWidthKolone, puniSirine) Then

                Throw New Exception("Greška kod učitavanja naziva kolona")

            End If

            ' Gets the label of the base currency valid on the note's date; it is appended to the
            ' amount columns.
            Dim oznakaValuta As String = kGlavna.DajParametarOsnovneValute("Oznaka", redak.Item("Datum"))

            ' Selects only this note's items, filtered by IDFakture equal to the row's ID and
            ' sorted by rbr. With no matching items, the table holds only the header row.
            Dim _artikli() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & redak.Item("ID").ToString, "rbr")

            _i = 0

            ' The first row holds the column names in bold, and _i is the starting cell index
            ' passed to the filler.
            Dim _row As MigraDoc.DocumentObjectModel.Tables.Row = _table.AddRow

            _row.Format.Font = StyleContentBold.Clone

            If Not RedosljedKolonaPopuniNazivePDFKolone(bPredlozakOtpremnica.RedosljedKolona, _row, _cell, _i, True) Then

                Throw New Exception("Greška kod ispisa naziva kolona")

            End If

            ' Adds one table row per item. _i is reset so each row fills from cell 0, and idxRed
            ' gives 1-based numbering for the RedniBroj column.
            For i As Integer = 0 To _artikli.Length - 1

                _i = 0

                Dim idxRed As Int32 = i + 1

                _row = _table.AddRow

                ' Item spacing is split evenly: 0.4 cm in the template gives 0.2 cm before and 0.2
                ' cm after each row.
                If bPredlozakOtpremnica.OtpremnicaArtikliRazmak > 0 Then

                    _row.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaArtikliRazmak / 2)
                    _row.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaArtikliRazmak / 2)

                End If

                For Each _k As Kolona In k_lista

                    _cell = _row.Cells.Item(_i)

                    ' Option Compare Text makes this match ignore letter case. A column name with
                    ' no Case leaves its cell empty, but _i still advances, so later columns stay
                    ' aligned.
                    Select Case _k.NazivKolone

                        Case "RedniBroj"

                            _paragraf = _cell.AddParagraph(idxRed.ToString & ".")

                        Case "Sifra"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Sifra").ToString)

                        Case "Naziv"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Naziv").ToString)

                        Case "KataloskiBroj"

                            _cell.AddParagraph(_artikli(i)("Kataloski").ToString)

                        Case "Mjera"

                            _cell.AddParagraph(_artikli(i)("Mjera").ToString)

                        Case "Kolicina"

                            ' Quantities and prices are rounded by FormatNumber to the decimal
                            ' counts set in the company options.
                            _cell.AddParagraph(FormatNumber(_artikli(i)("Kolicina"), bOpcijeTvrtka.OtpremnicaKolicinaDecimala))

                        Case "Cijena"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("Cijena"), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                        Case "NabavnaCijena"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("NabCijena"), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                        ' When the discounted-price column is shown, Rabat shows the per-unit
                        ' rebate. Otherwise it shows the rebate for the whole line, e.g. 1.50 × 4
                        ' = 6.00.
                        Case "Rabat"

                            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("CijenaRabat") Then

                                _cell.AddParagraph(FormatNumber(_artikli(i)("RabatIznos"), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                            Else

                                _cell.AddParagraph(FormatNumber((CDec(_artikli(i)("RabatIznos")) * CDec(_artikli(i)("Kolicina"))), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                            End If

                        Case "RabatPosto"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("RabatPosto"), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                        Case "CijenaRabat"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("RabCijena"), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                        Case "PopustPosto"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("PopustPosto"), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                        Case "Popust"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("Popust"), bOpcijeTvrtka.OtpremnicaCijenaDecimala))

                        Case "PoreznaStopa"

                            _cell.AddParagraph(_artikli(i)("PorezNaziv").ToString)

                        Case "Iznos"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("Iznos"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & oznakaValuta)

                        Case "PorezIznos"

                            _cell.AddParagraph(FormatNumber(_artikli(i)("PorezIznos"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & oznakaValuta)

                        ' Amount plus tax is computed here as Decimal, e.g. 100.00 + 25.00 =
                        ' 125.00, followed by the currency label.
                        Case "PorezPlusIznos"

                            _cell.AddParagraph(FormatNumber(CDec(_artikli(i)("Iznos")) + CDec(_artikli(i)("PorezIznos")), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & oznakaValuta)

                        Case "Dodatno1"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno1").ToString)

                        Case "Dodatno2"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno2").ToString)

                        Case "Dodatno3"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno3").ToString)

                        Case "Dodatno4"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno4").ToString)

                        Case "Dodatno5"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno5").ToString)

                        Case "Dodatno6"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno6").ToString)

                        Case "Dodatno7"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno7").ToString)

                        Case "Dodatno8"

                            _paragraf = _cell.AddParagraph(_artikli(i)("Dodatno8").ToString)

                        ' Dodatno9 and Dodatno10 are formatted as numbers with their own decimal
                        ' counts, and only when the text value is not empty. A blank or DBNull
                        ' value leaves the cell empty.
                        Case "Dodatno9"

                            If _artikli(i)("Dodatno9").ToString.Length > 0 Then

                                _cell.AddParagraph(FormatNumber(_artikli(i)("Dodatno9"), bOpcijeTvrtka.ArtikalDodatno9Decimala))

                            End If

                        Case "Dodatno10"

                            If _artikli(i)("Dodatno10").ToString.Length > 0 Then

                                _cell.AddParagraph(FormatNumber(_artikli(i)("Dodatno10"), bOpcijeTvrtka.ArtikalDodatno10Decimala))

                            End If

                    End Select

                    _i = _i + 1

                Next

                ' When item notes are enabled, a non-DBNull Dodatno value gets an extra row under
                ' the item. KeepWithNext keeps the item row on the same page as its note, and the
                ' item's space after shrinks to 0.1 cm.
                If bPredlozakOtpremnica.OtpremnicaArtikliDodatno Then

                    If Not _artikli(i)("Dodatno").Equals(DBNull.Value) Then

                        _row.Format.KeepWithNext = True
                        _row.Format.SpaceAfter = Unit.FromCentimeter(0.1)

                        _row = _table.AddRow

                        ' The note cell starts after the number column when that column is shown.
                        ' MergeRight counts extra cells, so with 6 columns the note spans cells 1
                        ' to 4 (6 − 3 = 3 extra) or cells 0 to 4 (6 − 2 = 4 extra). The last
                        ' column is left out in both cases.
                        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("RedniBroj") Then

                            _cell = _row.Cells(1)
                            _cell.MergeRight = _table.Columns.Count - 3

                        Else

                            _cell = _row.Cells(0)
                            _cell.MergeRight = _table.Columns.Count - 2

                        End If

                        _cell.AddParagraph(_artikli(i)("Dodatno").ToString).Format.Font = StyleContentDodatno.Clone

                        ' Draws an optional line above the note, with its width in points and its
                        ' colour taken from the template.
                        If bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrta Then

                            _cell.Borders.Top.Visible = True
                            _cell.Borders.Top.Width = Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrtaSirina)
                            _cell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrtaBoja.A, bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrtaBoja.R, bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrtaBoja.G, bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrtaBoja.B)

                        End If

                        ' The row separator goes under the note row, not the item row, so the item
                        ' and its note read as one entry. The template width is halved, so 1 gives
                        ' 0.5 pt.
                        If bPredlozakOtpremnica.OtpremnicaGraniceArtikli Then

                            _row.Borders.Bottom.Visible = True
                            _row.Borders.Bottom.Width = Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaArtikliSirina / 2)
                            _row.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.A, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.R, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.G, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.B)

                        End If

                        ' Restores the half spacing after the pair, replacing the 0.1 cm used
                        ' between the item and its note.
                        _row.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaArtikliRazmak / 2)

                    End If

                Else

                    ' Without notes, the separator sits under each item row, with the same halved
                    ' width.
                    If bPredlozakOtpremnica.OtpremnicaGraniceArtikli Then

                        _row.Borders.Bottom.Visible = True
                        _row.Borders.Bottom.Width = Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaArtikliSirina / 2)
                        _row.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.A, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.R, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.G, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli.B)

                    End If

                End If

            Next

            '// Ukupno

            Dim keepNum As Integer = 3

            ' keepNum counts the totals rows kept together: 3 as a base, 2 more when any rebate
            ' column is shown, and 1 more when any discount column is shown. With Iznos, Rabat and
            ' Popust visible, it is 3 + 2 + 1 = 6. Totals are printed only when Iznos is visible.
            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Iznos") Then

                If bPredlozakOtpremnica.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("RabatPosto") Then

                    keepNum += 2

                    If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto") Then

                        keepNum += 1

                    End If

                Else

                    If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto") Then

                        keepNum += 1

                    End If

                End If

                Dim specStringNum As Integer

                ' specStringNum is Count − 2 when there are more than five columns and Count − 1
                ' otherwise, so 8 columns give 6 and 5 columns give 4.
                If _table.Columns.Count > 5 Then
                    specStringNum = _table.Columns.Count - 2
                Else
                    specStringNum = _table.Columns.Count - 1
                End If

                ' Adds the totals. This call receives keepNum before the euro adjustment below,
                ' while KeepWith receives the value after it.
                IznosUkupnoOtpremnicaVeleprodaja(keepNum, specStringNum, redak, oznakaValuta, _table, _row, _paragraf, StyleUkupno)

                ' When both euro display options are on, two more rows are counted for KeepWith,
                ' so 6 becomes 8.
                If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan Then

                    If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanOtpremnice Then

                        keepNum += 2

                    End If

                End If

                ' Tells MigraDoc to keep keepNum following rows on the same page as _row.
                _row.KeepWith = keepNum

            End If

            ' A positive spacing adds one paragraph with that space before it. Otherwise two empty
            ' paragraphs are added, and the second is kept in _paragraf so the amount in words can
            ' be written into it.
            If bPredlozakOtpremnica.OtpremnicaRazmakNakonContent > 0 Then

                _paragraf = Section.AddParagraph
                _paragraf.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaRazmakNakonContent)

            Else

                Section.AddParagraph()
                _paragraf = Section.AddParagraph

            End If

            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Iznos") Then

                ' KuneString receives the note's total and the base currency Id for its date. The
                ' line is printed only when amounts are shown and the in-words option is on.
                If bPredlozakOtpremnica.OtpremnicaIspisSlovima Then

                    _paragraf.AddText("slovima : " & KuneString(redak.Item("Ukupno"), kGlavna.DajParametarOsnovneValute("Id", redak.Item("Datum"))))
                    Section.AddParagraph()

                End If

            End If

            ' SetEdge takes the start column, start row, column count and row count. Top draws
            ' above the header row (row 0), and Gore draws above row 1, between the header and the
            ' first item. Widths are halved, as for the item borders.
            If bPredlozakOtpremnica.OtpremnicaGraniceTop Then _table.SetEdge(0, 0, _table.Columns.Count, 1, Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaVrhSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaVrh.A, bPredlozakOtpremnica.IspisOtpremnicaBojaVrh.R, bPredlozakOtpremnica.IspisOtpremnicaBojaVrh.G, bPredlozakOtpremnica.IspisOtpremnicaBojaVrh.B))
            If bPredlozakOtpremnica.OtpremnicaGraniceGore Then _table.SetEdge(0, 1, _table.Columns.Count, 1, Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaGornjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaBojaGore.A, bPredlozakOtpremnica.OtpremnicaBojaGore.R, bPredlozakOtpremnica.OtpremnicaBojaGore.G, bPredlozakOtpremnica.OtpremnicaBojaGore.B))

            ' With totals present, the bottom line goes under row Rows.Count − (keepNum + 1); for
            ' example, 12 rows and keepNum 6 put it under row 5. Without totals, it goes under the
            ' last row.
            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Iznos") Then

                If bPredlozakOtpremnica.OtpremnicaGraniceDole Then _table.SetEdge(0, _table.Rows.Count - (keepNum + 1), _table.Columns.Count, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaDonjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaDole.A, bPredlozakOtpremnica.IspisOtpremnicaBojaDole.R, bPredlozakOtpremnica.IspisOtpremnicaBojaDole.G, bPredlozakOtpremnica.IspisOtpremnicaBojaDole.B))

            Else

                If bPredlozakOtpremnica.OtpremnicaGraniceDole Then _table.SetEdge(0, _table.Rows.Count - 1, _table.Columns.Count, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaDonjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaDole.A, bPredlozakOtpremnica.IspisOtpremnicaBojaDole.R, bPredlozakOtpremnica.IspisOtpremnicaBojaDole.G, bPredlozakOtpremnica.IspisOtpremnicaBojaDole.B))

            End If

            ' With totals present, the side edges run from row 0 over Rows.Count − (keepNum + 1)
            ' rows, so the last keepNum + 1 rows get no side edges. Without totals, the side edges
            ' cover every row.
            If bPredlozakOtpremnica.OtpremnicaGraniceRubovi Then

                If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Iznos") Then

                    _table.SetEdge(0, 0, 1, _table.Rows.Count - (keepNum + 1), Edge.Left, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaRuboviSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.A, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.R, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.G, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.B))
                    _table.SetEdge(_table.Columns.Count - 1, 0, 1, _table.Rows.Count - (keepNum + 1), Edge.Right, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaRuboviSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.A, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.R, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.G, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.B))

                Else

                    _table.SetEdge(0, 0, 1, _table.Rows.Count, Edge.Left, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaRuboviSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.A, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.R, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.G, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.B))
                    _table.SetEdge(_table.Columns.Count - 1, 0, 1, _table.Rows.Count, Edge.Right, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakOtpremnica.OtpremnicaRuboviSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.A, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.R, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.G, bPredlozakOtpremnica.IspisOtpremnicaBojaRubovi.B))

                End If

            End If

            Section.AddParagraph()

            ' The extra text after the table goes through the same kGlavna.DokumentDajKomentar
            ' call as the text before the items.
            If bPredlozakOtpremnica.OtpremnicaTXTDodatni.Length > 0 Then

                Dim komentarMalo As String

                komentarMalo = kGlavna.DokumentDajKomentar(bPredlozakOtpremnica.OtpremnicaTXTDodatni, redak, broj_fakture, Tipovi.Class1.ArtikalDodatnoParent.Otpremnica)

                Section.AddParagraph(komentarMalo)

            End If

            Section.AddParagraph()

            ' And is used, not AndAlso, so File.Exists runs even when the stamp is switched off.
            ' The path from bOpcijeLokalno.DajLogoPath is both the one checked and the one loaded.
            If bPredlozakOtpremnica.OtpremnicaPECAT And File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.PecatPathString)) Then

                Dim _imgStamp As Shapes.Image = Section.AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.PecatPathString))

                Dim stampWidth As Double

                ' When OtpremnicaAutoPecatSize is True, the image gets the template height and
                ' width in centimetres. Otherwise the image keeps its own size, and only its width
                ' is read through PdfSharp, converted from points to centimetres, for the
                ' positioning below. The XImage is disposed right after reading.
                If bPredlozakOtpremnica.OtpremnicaAutoPecatSize Then

                    stampWidth = bPredlozakOtpremnica.OtpremnicaPecatSirina
                    _imgStamp.SetValue("Height", Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaPecatVisina))
                    _imgStamp.SetValue("Width", Unit.FromCentimeter(bPredlozakOtpremnica.OtpremnicaPecatSirina))

                Else

                    Dim stampImg As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakOtpremnica.PecatPathString))
                    stampWidth = PdfSharp.Drawing.XUnit.FromPoint(stampImg.Size.Width).Centimeter
                    Dim stampHeight As Double = PdfSharp.Drawing.XUnit.FromPoint(stampImg.Size.Height).Centimeter
                    stampImg.Dispose()

                End If

                ' Sets the left offset from the margin in centimetres. Position 0 aligns the
                ' stamp's right edge with the right margin: a 170 mm line and a 4 cm stamp give 17
                ' − 4 = 13 cm. Position 1 centres it: 8.5 − 2 = 6.5 cm. Position 2 puts it at the
                ' left margin. Any other value leaves Left unset.
                Select Case bPredlozakOtpremnica.OtpremnicaPecatPozicija

                    Case 0

                        _imgStamp.Left = Unit.FromCentimeter(Unit.FromMillimeter(PageMargine).Centimeter - stampWidth)

                    Case 1

                        _imgStamp.Left = Unit.FromCentimeter(Unit.FromMillimeter(PageMargine).Centimeter / 2 - stampWidth / 2)

                    Case 2

                        _imgStamp.Left = Unit.FromMillimeter(0)

                End Select

                ' Through wrapping lets the following text and frames overlap the stamp instead of
                ' flowing around it. The vertical anchor is the current paragraph.
                _imgStamp.RelativeHorizontal = RelativeHorizontal.Margin
                _imgStamp.RelativeVertical = RelativeVertical.Paragraph
                _imgStamp.WrapFormat.Style = WrapStyle.Through

            End If

            ' Puts the director's signature text in a frame half the line width wide, e.g. 85 mm
            ' for a 170 mm line, at the right margin and aligned with the top of the current line.
            If bPredlozakOtpremnica.OtpremnicaPotpisDirektora Then

                If bOpcijeTvrtka.PotpisDirektor.Length > 0 Then

                    _textFrame = Section.AddTextFrame
                    _paragraf = _textFrame.AddParagraph(bOpcijeTvrtka.PotpisDirektor)
                    _textFrame.RelativeVertical = RelativeVertical.Line
                    _textFrame.RelativeHorizontal = RelativeHorizontal.Margin
                    _paragraf.Format.Font = StyleContent.Clone
                    _paragraf.Format.Alignment = ParagraphAlignment.Center
                    _textFrame.Top = ShapePosition.Top
                    _textFrame.Left = ShapePosition.Right
                    _textFrame.Width = Unit.FromMillimeter((PageMargine / 2))

                End If

            End If

            Section.AddParagraph()

            ' The signature frames share the line width equally: two frames of 85 mm on a 170 mm
            ' line, or three of about 56.7 mm when the vehicle is printed. All are anchored to the
            ' same line at ShapePosition.Top (left, centre and right) and wrap Through, so they
            ' sit side by side.
            If bPredlozakOtpremnica.OtpremnicaRobuPreuzeo Then

                Dim razmerniko As Integer = 2

                If bPredlozakOtpremnica.OtpremnicaIspisVozilo Then
                    razmerniko = 3
                End If

                _textFrame = Section.AddTextFrame
                _textFrame.RelativeVertical = RelativeVertical.Line
                _textFrame.RelativeHorizontal = RelativeHorizontal.Margin
                _textFrame.Top = ShapePosition.Top
                _textFrame.Left = ShapePosition.Left
                _textFrame.WrapFormat.Style = WrapStyle.Through
                _textFrame.Width = Unit.FromMillimeter((PageMargine) / razmerniko)

                ' Three line breaks leave room for a signature above the underline.
                _paragraf = _textFrame.AddParagraph(bTrenutniJezik.RobuPreuzeo)

                _paragraf.AddLineBreak()
                _paragraf.AddLineBreak()
                _paragraf.AddLineBreak()
                _paragraf.AddText("_______________________________")

                If bPredlozakOtpremnica.OtpremnicaIspisVozilo Then

                    _textFrame = Section.AddTextFrame
                    _textFrame.RelativeVertical = RelativeVertical.Line
                    _textFrame.RelativeHorizontal = RelativeHorizontal.Margin
                    _textFrame.Top = ShapePosition.Top
                    _textFrame.Left = ShapePosition.Center
                    _textFrame.WrapFormat.Style = WrapStyle.Through
                    _textFrame.Width = Unit.FromMillimeter((PageMargine) / razmerniko)

                    _paragraf = _textFrame.AddParagraph("Dostavno vozilo :")

                    _paragraf.AddLineBreak()
                    _paragraf.AddLineBreak()

                    ' Prints the Vozilo value from the note row above the signature line.
                    _paragraf.AddText(redak.Item("Vozilo").ToString & vbNewLine)
                    _paragraf.AddText("_______________________________")

                End If

                _textFrame = Section.AddTextFrame
                _textFrame.RelativeVertical = RelativeVertical.Line
                _textFrame.RelativeHorizontal = RelativeHorizontal.Margin
                _textFrame.Top = ShapePosition.Top
                _textFrame.Left = ShapePosition.Right
                _textFrame.WrapFormat.Style = WrapStyle.Through
                _textFrame.Width = Unit.FromMillimeter((PageMargine) / razmerniko)

                ' The right frame holds the handed-over label, the Dostavljac value from the row,
                ' a blank line and the signature line.
                _paragraf = _textFrame.AddParagraph(bTrenutniJezik.RobuPredao & vbNewLine & redak.Item("Dostavljac").ToString & vbNewLine & vbNewLine & "_______________________________")

            End If

            ' OtpremnicaFooter draws the footer in FootnoteStyle and returns its height in
            ' millimetres. That height becomes the section's bottom margin, so body text stops
            ' above the footer.
            Dim vin As Double = OtpremnicaFooter(Section, tm, PageMargine, FootnoteStyle)

            Section.PageSetup.BottomMargin = Unit.FromMillimeter(vin)

        Next

        ' Only deleting, rendering, saving and opening are inside this Try. A failure shows the
        ' message and returns False.
        Try

            ' Removes any existing file at the target path before writing.
            If File.Exists(_filename) Then File.Delete(_filename)

            If file_format = 0 Then

                ' The True argument asks the PDF renderer for Unicode text, so characters outside
                ' the basic encoding in names and addresses are kept.
                Dim renderer As New PdfDocumentRenderer(True)


                renderer.Document = Document

                renderer.RenderDocument()
                renderer.Save(_filename)

            Else

                ' Any file_format other than 0 writes RTF through RtfDocumentRenderer from the
                ' same document.
                Dim rtf As New RtfDocumentRenderer
                rtf.Render(Document, _filename, Nothing)

            End If

            ' OtvoriDatoteku opens the written file only when pokreni is True, which is its
            ' default.
            If (pokreni) Then OtvoriDatoteku(_filename)

            Return True

        Catch ex As Exception

            MsgBox(ex.Message)

            Return False

        End Try

    End Function

#End Region

End Class
