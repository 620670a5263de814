' Turns every advance-payment invoice record in kPrintanje.Tablica into its own section of one
' MigraDoc document, then writes that document to a PDF or RTF file. Page size and orientation
' come from the printer settings and the template bPredlozakAvans, and the template's fonts and
' colours are converted once, before the record loop. For each record the shared language object
' bTrenutniJezik and the currency labels are set first, because every later label and amount reads
' them. After that come the header, recipient and info blocks, title, item table from
' kPrintanje.TablicaArtikli, totals, fiscal codes, tax recapitulation, stamp, signatures and
' footer. Option Compare Text makes = comparisons between strings ignore letter case.
Option Compare Text

Imports Baza.Module1
Imports Tipovi
Imports Coder
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports PdfSharp.Pdf
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports PdfSharp.Drawing

Partial Public Class Exporter : Implements IDisposable

    ''' <summary>
    ''' Returns True when the document was rendered and saved to _filename, and False when the
    ''' rendering step threw. file_format 0 means PDF. _IspisUOsnovnojValuti = 2 lets records print
    ''' in their own currency. _IspisPDF417 together with the template's PDFBarcode turns on the
    ''' PDF417 barcode. pokreni opens the file once it is written.
    ''' </summary>
    Public Function ExportFakturePredujam(ByVal _filename As String, ByVal file_format As Integer, ByVal IspisStorno As Boolean, ByVal _IspisUOsnovnomJeziku As Boolean, ByVal _IspisUOsnovnojValuti As Byte, _IspisPDF417 As Boolean, ByVal _PostavkePrintera As Drawing.Printing.PrinterSettings, ByVal kPrintanje As Printanje, ByVal bPredlozakAvans As PredlozakFaktura, Optional pokreni As Boolean = True) As Boolean
        Dim ret As Boolean
        Dim aRow As DataRow = Nothing
        Dim Doc As New MigraDoc.DocumentObjectModel.Document()
        Dim iTable As MigraDoc.DocumentObjectModel.Tables.Table
        Dim aSection As MigraDoc.DocumentObjectModel.Section
        Dim aParagraph As MigraDoc.DocumentObjectModel.Paragraph
        Dim aFTxtFrame As MigraDoc.DocumentObjectModel.Shapes.TextFrame
        Dim aCell As MigraDoc.DocumentObjectModel.Tables.Cell
        Dim aRetHead As MigraDoc.DocumentObjectModel.Tables.Row
        Dim pomCell As MigraDoc.DocumentObjectModel.Tables.Cell = Nothing
        Dim PrintValuta As String = Nothing
        Dim inoValutaIspisana As Boolean = False
        Dim tempPrice As Decimal

        Doc.Info.Author = "inFarkturiranje"
        Doc.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.program.example"

        ' A template orientation above -1 overrides the printer. A value of -1 or lower falls back
        ' to the landscape flag of _PostavkePrintera, so the same template can follow whatever
        ' printer the caller passes in.
        If bPredlozakAvans.DocumentOrientation > -1 Then
            Doc.DefaultPageSetup.Orientation = bPredlozakAvans.DocumentOrientation
        Else
            If _PostavkePrintera.DefaultPageSettings.Landscape Then
                Doc.DefaultPageSetup.Orientation = Orientation.Landscape
            Else
                Doc.DefaultPageSetup.Orientation = Orientation.Portrait
            End If
        End If

        Dim width As Unit, Height As Unit
        ' Maps the printer's paper kind onto a MigraDoc page format so the page size matches the
        ' paper. Several variants fold onto one base format; for example, A4Rotated and A4Extra
        ' both give A4.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Extra, Drawing.Printing.PaperKind.A4Transverse, Drawing.Printing.PaperKind.A4Plus, Drawing.Printing.PaperKind.A4Rotated
                Doc.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Drawing.Printing.PaperKind.A2
                Doc.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3Transverse, Drawing.Printing.PaperKind.A3ExtraTransverse, Drawing.Printing.PaperKind.A3Rotated
                Doc.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Transverse, Drawing.Printing.PaperKind.A5Extra, Drawing.Printing.PaperKind.A5Rotated
                Doc.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated
                Doc.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Transverse, Drawing.Printing.PaperKind.B5Extra, Drawing.Printing.PaperKind.B5JisRotated
                Doc.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger
                Doc.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra
                Doc.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterExtra, Drawing.Printing.PaperKind.LetterTransverse, Drawing.Printing.PaperKind.LetterExtraTransverse, Drawing.Printing.PaperKind.LetterPlus, Drawing.Printing.PaperKind.LetterRotated
                Doc.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17
                Doc.DefaultPageSetup.PageFormat = PageFormat.P11x17
            ' These paper kinds have empty branches, so PageFormat stays as the document already
            ' had it, and the size read below comes from that format.
            Case Drawing.Printing.PaperKind.Tabloid
            Case Drawing.Printing.PaperKind.Statement
            Case Drawing.Printing.PaperKind.Executive
            Case Drawing.Printing.PaperKind.B4
            Case Drawing.Printing.PaperKind.Folio
            Case Drawing.Printing.PaperKind.Quarto
            Case Drawing.Printing.PaperKind.Standard10x14
            Case Drawing.Printing.PaperKind.TabloidExtra
            Case Drawing.Printing.PaperKind.APlus
            Case Drawing.Printing.PaperKind.BPlus
            Case Drawing.Printing.PaperKind.JapaneseDoublePostcard
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber2
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber3
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case Drawing.Printing.PaperKind.B4JisRotated
            Case Drawing.Printing.PaperKind.JapanesePostcardRotated
            Case Drawing.Printing.PaperKind.JapaneseDoublePostcardRotated
        End Select
        ' Width and height are read from the chosen format and written back explicitly. The sirina
        ' calculation below measures across Height in landscape, treating Height as the long side
        ' of the sheet.
        PageSetup.GetPageSize(Doc.DefaultPageSetup.PageFormat, width, Height)
        Doc.DefaultPageSetup.PageHeight = Height
        Doc.DefaultPageSetup.PageWidth = width

        ' Each template font is copied into a MigraDoc font and given the template's ARGB colour,
        ' because the template holds System.Drawing fonts and colours rather than MigraDoc ones.
        Dim FontHeader As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaFontV.Name, bPredlozakAvans.FakturaFontV.Size)
        FontHeader.Bold = bPredlozakAvans.FakturaFontV.Bold
        FontHeader.Underline = bPredlozakAvans.FakturaFontV.Underline
        FontHeader.Italic = bPredlozakAvans.FakturaFontV.Italic
        FontHeader.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaBojaHeader.A, bPredlozakAvans.FakturaBojaHeader.R, bPredlozakAvans.FakturaBojaHeader.G, bPredlozakAvans.FakturaBojaHeader.B)

        Dim FontContent As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaFontM.Name, bPredlozakAvans.FakturaFontM.Size)
        FontContent.Bold = bPredlozakAvans.FakturaFontM.Bold
        FontContent.Underline = bPredlozakAvans.FakturaFontM.Underline
        FontContent.Italic = bPredlozakAvans.FakturaFontM.Italic
        FontContent.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaBojaContent.A, bPredlozakAvans.FakturaBojaContent.R, bPredlozakAvans.FakturaBojaContent.G, bPredlozakAvans.FakturaBojaContent.B)

        Dim FontFontDodatno As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaFontDodatno.Name, bPredlozakAvans.FakturaFontDodatno.Size)
        FontFontDodatno.Bold = bPredlozakAvans.FakturaFontDodatno.Bold
        FontFontDodatno.Underline = bPredlozakAvans.FakturaFontDodatno.Underline
        FontFontDodatno.Italic = bPredlozakAvans.FakturaFontDodatno.Italic
        FontFontDodatno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaFontDodatnoBoja.A, bPredlozakAvans.FakturaFontDodatnoBoja.R, bPredlozakAvans.FakturaFontDodatnoBoja.G, bPredlozakAvans.FakturaFontDodatnoBoja.B)

        ' FontUkupno is forced bold whatever the template's content font says. It styles the
        ' column header row and is the font in which the ordinal column is measured.
        Dim FontUkupno As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaFontM.Name, bPredlozakAvans.FakturaFontM.Size)
        FontUkupno.Bold = True
        FontUkupno.Underline = bPredlozakAvans.FakturaFontM.Underline
        FontUkupno.Italic = bPredlozakAvans.FakturaFontM.Italic
        ' The clone is taken after Bold is set, so FontUkupnoNoBold starts bold and only loses it
        ' when FakturaUkupnoBold is off. It then drives the labels and amounts in the three totals
        ' rows.
        Dim FontUkupnoNoBold As MigraDoc.DocumentObjectModel.Font = FontUkupno.Clone()
        If Not bPredlozakAvans.FakturaUkupnoBold Then FontUkupnoNoBold.Bold = False
        FontUkupno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaBojaContent.A, bPredlozakAvans.FakturaBojaContent.R, bPredlozakAvans.FakturaBojaContent.G, bPredlozakAvans.FakturaBojaContent.B)

        ' Titles are bold regardless of the template. This font styles the recipient block, the
        ' info block, the invoice title and the R1/R2 marks.
        Dim FontNaslov As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaFontNaslov.Name, bPredlozakAvans.FakturaFontNaslov.Size)
        FontNaslov.Bold = True
        FontNaslov.Underline = bPredlozakAvans.FakturaFontNaslov.Underline
        FontNaslov.Italic = bPredlozakAvans.FakturaFontNaslov.Italic
        FontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaBojaNaslov.A, bPredlozakAvans.FakturaBojaNaslov.R, bPredlozakAvans.FakturaBojaNaslov.G, bPredlozakAvans.FakturaBojaNaslov.B)

        Dim FontFooter As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaFontF.Name, bPredlozakAvans.FakturaFontF.Size)
        FontFooter.Bold = bPredlozakAvans.FakturaFontF.Bold
        FontFooter.Underline = bPredlozakAvans.FakturaFontF.Underline
        FontFooter.Italic = bPredlozakAvans.FakturaFontF.Italic
        FontFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaBojaFooter.A, bPredlozakAvans.FakturaBojaFooter.R, bPredlozakAvans.FakturaBojaFooter.G, bPredlozakAvans.FakturaBojaFooter.B)

        ' Used only for the converted foreign-currency amount that is printed before the base
        ' amount in the totals rows.
        Dim FontInoKombinirani As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaInoKombiniraniFontVeliki.Name, bPredlozakAvans.FakturaInoKombiniraniFontVeliki.Size)
        FontInoKombinirani.Bold = bPredlozakAvans.FakturaInoKombiniraniFontVeliki.Bold
        FontInoKombinirani.Underline = bPredlozakAvans.FakturaInoKombiniraniFontVeliki.Underline
        FontInoKombinirani.Italic = bPredlozakAvans.FakturaInoKombiniraniFontVeliki.Italic
        FontInoKombinirani.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaInoKombiniraniBoja.A, bPredlozakAvans.FakturaInoKombiniraniBoja.R, bPredlozakAvans.FakturaInoKombiniraniBoja.G, bPredlozakAvans.FakturaInoKombiniraniBoja.B)

        ' Runs once for the whole document, before any section is added.
        Call DefinirajStilove(Doc, _PostavkePrintera, FontHeader, FontContent, FontFooter)

        Doc.Info.Title = "Račun"
        Doc.Info.Subject = "Računi"
        Doc.Info.Author = "inFarkturiranje"

        ' One TextMeasurement serves every measurement in this method. Its Font is swapped before
        ' each group of measurements, so every width and height below is measured in whichever
        ' font was assigned last.
        Dim msFont As New MigraDoc.DocumentObjectModel.TextMeasurement(FontHeader)
        Dim sirina As Double
        ' sirina is the printable width in millimetres; all column, frame and stamp positions are
        ' computed from it. Example: A4 portrait is 210 mm wide, so with 2 cm template margins on
        ' each side, 210 - (20 + 20) = 170 mm.
        If Doc.DefaultPageSetup.Orientation = Orientation.Landscape Then
            If bPredlozakAvans.FakturaMargine Then
                ' With FakturaMargine on, the document's default margins apply and are subtracted
                ' as they stand.
                sirina = Height.Millimeter - (Doc.DefaultPageSetup.RightMargin.Millimeter + Doc.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' The template's left and right margins, which each section gets below, are
                ' subtracted.
                sirina = Height.Millimeter - (Unit.FromCentimeter(bPredlozakAvans.FakturaMargineLijevo).Millimeter + Unit.FromCentimeter(bPredlozakAvans.FakturaMargineDesno).Millimeter)
            End If
        Else
            If bPredlozakAvans.FakturaMargine Then
                sirina = width.Millimeter - (Doc.DefaultPageSetup.RightMargin.Millimeter + Doc.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' In portrait the template margins are written into the document defaults first,
                ' so the subtraction reads them back from there. Each section receives the same
                ' values again further down.
                Doc.DefaultPageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakAvans.FakturaMargineLijevo)
                Doc.DefaultPageSetup.RightMargin = Unit.FromCentimeter(bPredlozakAvans.FakturaMargineDesno)
                sirina = width.Millimeter - (Doc.DefaultPageSetup.RightMargin.Millimeter + Doc.DefaultPageSetup.LeftMargin.Millimeter)
            End If
        End If

        ' Measured in the bold totals font, so the width reserved for the ordinal column fits the
        ' bold header row placed in it.
        msFont.Font = FontUkupno.Clone()
        Dim visinaStavke As Double = 0
        Dim itt As Integer

        ' The caller's language flag is saved because a record with a null IspisJezik overwrites
        ' _IspisUOsnovnomJeziku. The flag is restored at the top of every iteration.
        Dim _IspisUOsnovnomJezikuZadano As Boolean = _IspisUOsnovnomJeziku
        ' Each record becomes its own section, so several invoices print into one file, each with
        ' its own header, margins and footer.
        For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
            aRow = kPrintanje.Tablica.Rows(i)
            _IspisUOsnovnomJeziku = _IspisUOsnovnomJezikuZadano
            Dim IDValuta As Integer
            ' Starts as the base currency valid on the record's date. The currency branches below
            ' may replace it with the record's own currency, and the final value decides the
            ' currency of the amount in words.
            IDValuta = kGlavna.DajParametarOsnovneValute("Id", aRow("Datum"))
            ' A null IspisJezik loads the base language and sets _IspisUOsnovnomJeziku to True
            ' for this record only: each record starts again from the caller's value.
            If Not aRow("IspisJezik").Equals(DBNull.Value) Then
                ' bTrenutniJezik is shared state. It is reloaded only when the record's language
                ' ID differs from the one already loaded, so consecutive records in the same
                ' language reuse it. Every label below, such as OIB_TEXT, NacinPlacanja or
                ' IznosUkupno, reads from it.
                If _IspisUOsnovnomJeziku = False Then
                    If CInt(aRow("IspisJezik")) > -1 Then
                        If bTrenutniJezik.IDJezik <> CInt(aRow("IspisJezik")) Then bTrenutniJezik.UcitajJezik(CInt(aRow("IspisJezik")))
                    Else
                        'ovo mora zbog tiskova koji su stisnuti u starim verzijama kada se još nije moglo birati
                        'poredak jezika
                        bTrenutniJezik.UcitajOsnovni()
                    End If
                Else
                    bTrenutniJezik.UcitajOsnovni()
                End If
            Else    'ovo je zbog prijašnjih verzija
                bTrenutniJezik.UcitajOsnovni()
                _IspisUOsnovnomJeziku = True    'ako je stara verzija ispiši ga uvijek u osnovnom jeziku
            End If

            Dim jeStranaValuta As Boolean, PriznataValuta As String
            ' _IspisUOsnovnojValuti = 2 prints the record in its own currency, and IDValuta -1
            ' marks the base currency. Otherwise amounts are in the base currency for the record
            ' date. With InozemniPitajValutaNacin = 3 a foreign currency is also shown beside them
            ' through PrintValuta; inoValutaIspisana marks that for this record only.
            inoValutaIspisana = False
            ' ToString on a DBNull value yields an empty string, so the Length test also serves as
            ' a null check for IDValuta.
            If aRow("IDValuta").ToString.Length > 0 AndAlso _IspisUOsnovnojValuti = 2 Then
                ' When printing in the record's currency, PriznataValuta becomes that currency's
                ' Oznaka and IDValuta switches to it. jeStranaValuta later suppresses the tax
                ' recapitulation for such records.
                If CInt(aRow("IDValuta")) > -1 Then
                    jeStranaValuta = True
                    PriznataValuta = kGlavna.DajParametarValute("Id", aRow("IDValuta").ToString, "Oznaka")
                    IDValuta = CInt(aRow("IDValuta"))
                Else
                    jeStranaValuta = False
                    PriznataValuta = kGlavna.DajParametarOsnovneValute("Oznaka", aRow("Datum"))
                End If
            Else
                jeStranaValuta = False
                PriznataValuta = kGlavna.DajParametarOsnovneValute("Oznaka", aRow("Datum"))
                ' PrintValuta is filled only in mode 3 and labels the converted amount in the
                ' totals rows. It is declared outside the loop, but it is printed only when
                ' inoValutaIspisana is True, which happens only together with the assignment on
                ' the next lines.
                If aRow("IDValuta").ToString.Length > 0 AndAlso bOpcijeOperater.InozemniPitajValutaNacin = 3 Then
                    If CInt(aRow("IDValuta")) > -1 Then
                        PrintValuta = kGlavna.DajParametarValute("Id", aRow("IDValuta").ToString, "Oznaka")
                        IDValuta = CInt(aRow("IDValuta"))
                        inoValutaIspisana = True
                    Else
                        PrintValuta = kGlavna.DajParametarOsnovneValute("Oznaka", aRow("Datum"))
                    End If
                End If
            End If

            Dim _ValutaManjaOdOsnovne As Boolean
            ' A currency ID of -1 stands for the base currency and is skipped.
            ' ValutaJeManjaOdOSnovne's answer later decides whether totals are divided or
            ' multiplied by the rate.
            If aRow("IDValuta").ToString.Length > 0 AndAlso aRow("IDValuta").ToString <> "-1" Then
                _ValutaManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(CInt(aRow("IDValuta")))
            End If

            ' visinaStavke is the width of one column unit in millimetres. The code, unit and
            ' measure columns take one unit each, and the name column takes three. It is what
            ' remains of sirina after the fixed picture and ordinal columns, split into
            ' FakturaPredujamBrojKolona() parts.
            If bPredlozakAvans.FakturaArtikliSlika AndAlso aRow("ImaSlike").ToString.Length > 0 AndAlso aRow("ImaSlike").ToString <> "0" Then
                If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                    ' Only here, while reserving space, the ordinal width is widened by 22.5 per
                    ' cent: a 12 mm measurement becomes 12 + (12 / 10) * 2.25 = 14.7 mm. With
                    ' sirina 170 and six units, one unit is (170 - 14.7) / 6 ≈ 25.88 mm.
                    Dim sizeRbr As SizeF = msFont.MeasureString("Rbr.AA", UnitType.Millimeter)
                    Dim rbrW As Double = sizeRbr.Width
                    rbrW = rbrW + ((rbrW / 10) * 2.25)
                    ' The picture column is reserved at FakturaArtikliSlikaVisina centimetres plus
                    ' 2 mm; for example, 1.5 cm gives 17 mm, the same width the column gets when
                    ' the table is built.
                    visinaStavke = (sirina - rbrW - Unit.FromCentimeter(bPredlozakAvans.FakturaArtikliSlikaVisina).Millimeter + 2) / bPredlozakAvans.FakturaPredujamBrojKolona()
                Else
                    visinaStavke = (sirina - Unit.FromCentimeter(bPredlozakAvans.FakturaArtikliSlikaVisina).Millimeter + 2) / bPredlozakAvans.FakturaPredujamBrojKolona()
                End If
            Else
                If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                    Dim sizeRbr As SizeF = msFont.MeasureString("Rbr.AA", UnitType.Millimeter)
                    Dim rbrW As Double = sizeRbr.Width
                    rbrW = rbrW + ((rbrW / 10) * 2.25)
                    visinaStavke = (sirina - rbrW) / bPredlozakAvans.FakturaPredujamBrojKolona()
                Else
                    visinaStavke = sirina / bPredlozakAvans.FakturaPredujamBrojKolona()
                End If
            End If

            ' A new section per record. Everything below is added into it until FakturaFooter
            ' finishes it at the end of the iteration.
            aSection = Doc.AddSection

            ' FakturaHeader draws the page header in the header font and returns its height in
            ' millimetres. That height becomes the section's top margin, so body text starts below
            ' the header.
            msFont.Font = FontHeader.Clone()
            Dim _visinaHeader As Double = FakturaHeader(aSection, msFont, sirina)

            msFont.Font = FontNaslov.Clone()
            ' Primatelj collects the recipient lines, and PrimateljLinija counts them so the two
            ' side-by-side blocks can be padded to equal height. The country joins the town line
            ' after a comma and adds no line. Address and town that are empty or whitespace-only
            ' are left out.
            Dim Primatelj As New System.Text.StringBuilder
            Dim PrimateljLinija As Integer = 0
            With Primatelj
                If Not IsDBNull(aRow("Partner")) Then
                    .Append(aRow("Partner").ToString)
                    PrimateljLinija += 1
                End If
                ' Extra partner text is printed only when the company option PartnerIspisDodatno
                ' is on and the field holds text.
                If bOpcijeTvrtka.PartnerIspisDodatno Then
                    If Not aRow("Dodatno").Equals(DBNull.Value) AndAlso aRow("Dodatno").ToString.Length > 0 Then
                        .Append(vbNewLine & aRow("Dodatno").ToString)
                        PrimateljLinija += 1
                    End If
                End If
                If Not IsDBNull(aRow("Adresa")) AndAlso aRow("Adresa").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(aRow("Adresa").ToString)
                    PrimateljLinija += 1
                End If
                If Not IsDBNull(aRow("Mjesto")) AndAlso aRow("Mjesto").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(aRow("Mjesto").ToString)
                    PrimateljLinija += 1
                    If Not IsDBNull(aRow("Drzava")) AndAlso aRow("Drzava").ToString.Length > 0 Then
                        .Append(", ")
                        .Append(aRow("Drzava").ToString)
                    End If
                End If

                ' With FakturaOIBPartnerLijevo on, the partner's registration number
                ' (PartnerIspisMBOIB = 0) or OIB goes into this recipient block. Otherwise the
                ' same data is added to the info block further down. It is printed in exactly one
                ' of the two places.
                If bPredlozakAvans.FakturaOIBPartnerLijevo Then
                    If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                        If Not IsDBNull(aRow("Maticni")) AndAlso aRow("Maticni").ToString.Length > 0 Then
                            .Append(vbNewLine)
                            .Append(bTrenutniJezik.MB & aRow("Maticni").ToString)
                            PrimateljLinija += 1
                        End If
                    Else
                        If Not IsDBNull(aRow("OIB")) AndAlso aRow("OIB").ToString.Trim.Length > 0 Then
                            .Append(vbNewLine)
                            .Append(bTrenutniJezik.OIB_TEXT & aRow("OIB").ToString)
                            PrimateljLinija += 1
                        End If
                    End If
                    If bPredlozakAvans.PrimateljPDVID AndAlso aRow("PorezniBroj").ToString.Length > 0 Then
                        .Append(vbNewLine & aRow("PorezniBroj").ToString)
                        PrimateljLinija += 1
                    End If
                End If
            End With

            aSection.PageSetup.TopMargin = Unit.FromMillimeter(_visinaHeader)
            ' Each section gets the template margins explicitly. In landscape this is the only
            ' place they are applied, matching the width subtracted above.
            If bPredlozakAvans.FakturaMargine = False Then
                aSection.PageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakAvans.FakturaMargineLijevo)
                aSection.PageSetup.RightMargin = Unit.FromCentimeter(bPredlozakAvans.FakturaMargineDesno)
            End If

            Dim FakturaPredujamHeight As Double

            Dim size1 As Single

            size1 = msFont.MeasureString("A", UnitType.Millimeter).Height
            FakturaPredujamHeight = size1 * PrimateljLinija
            size1 = msFont.MeasureString(Primatelj.ToString, UnitType.Millimeter).Width
            FakturaPredujamHeight = size1 + msFont.MeasureString("A", UnitType.Millimeter).Width

            ' pom gathers the info block and itt counts its lines. itt starts at 1 for the date
            ' line that follows.
            itt = 1
            Dim pom As String = String.Empty
            If bPredlozakAvans.FaktureTekstIznadDatuma AndAlso bPredlozakAvans.FaktureTekstIznadDatumaTekst.Length > 0 Then
                pom = bPredlozakAvans.FaktureTekstIznadDatumaTekst & vbNewLine
                itt = itt + 1
            End If
            ' Builds the date line. With FakturaIspisSatMinuta on it includes the time (dd.MM.yyyy
            ' HH:mm); otherwise it shows only the date. SjedisteDatumRacun prefixes the company
            ' seat and a comma, and FakturaTesktIspredDatuma text may sit right before the date,
            ' giving seat, comma, text, then the date.
            If bOpcijeTvrtka.FakturaIspisSatMinuta Then
                If bPredlozakAvans.SjedisteDatumRacun Then
                    If bOpcijeTvrtka.Sjediste.Length > 0 Then
                        If bPredlozakAvans.FakturaTesktIspredDatumaBool Then
                            If bPredlozakAvans.FakturaTesktIspredDatuma.Length > 0 Then
                                pom = pom & bOpcijeTvrtka.Sjediste & ", " & bPredlozakAvans.FakturaTesktIspredDatuma & Format(aRow("Datum"), "dd.MM.yyyy HH:mm")
                            Else
                                pom = pom & bOpcijeTvrtka.Sjediste & ", " & Format(aRow("Datum"), "dd.MM.yyyy HH:mm")
                            End If
                        Else
                            pom = pom & bOpcijeTvrtka.Sjediste & ", " & Format(aRow("Datum"), "dd.MM.yyyy HH:mm")
                        End If
                    End If
                Else
                    If bPredlozakAvans.FakturaTesktIspredDatumaBool Then
                        If bPredlozakAvans.FakturaTesktIspredDatuma.Length > 0 Then pom = pom & bPredlozakAvans.FakturaTesktIspredDatuma & Format(aRow("Datum"), "dd.MM.yyyy HH:mm")
                    Else
                        pom = pom & Format(aRow("Datum"), "dd.MM.yyyy HH:mm")
                    End If
                End If
                ' If the seat is empty, or the leading text is switched on but blank, nothing is
                ' appended and the bare date is used. Text from FaktureTekstIznadDatuma alone
                ' already makes pom non-empty, so in that case no date is added.
                If pom.Length = 0 Then pom = Format(aRow("Datum"), "dd.MM.yyyy HH:mm")
            Else
                If bPredlozakAvans.SjedisteDatumRacun Then
                    If bOpcijeTvrtka.Sjediste.Length > 0 Then
                        If bPredlozakAvans.FakturaTesktIspredDatumaBool Then
                            If bPredlozakAvans.FakturaTesktIspredDatuma.Length > 0 Then
                                pom = pom & bOpcijeTvrtka.Sjediste & ", " & bPredlozakAvans.FakturaTesktIspredDatuma & Format(aRow("Datum"), "dd.MM.yyyy")
                            Else
                                pom = pom & bOpcijeTvrtka.Sjediste & ", " & Format(aRow("Datum"), "dd.MM.yyyy")
                            End If
                        Else
                            pom = pom & bOpcijeTvrtka.Sjediste & ", " & Format(aRow("Datum"), "dd.MM.yyyy")
                        End If
                    End If
                Else
                    If bPredlozakAvans.FakturaTesktIspredDatumaBool Then
                        If bPredlozakAvans.FakturaTesktIspredDatuma.Length > 0 Then pom = pom & bPredlozakAvans.FakturaTesktIspredDatuma & Format(aRow("Datum"), "dd.MM.yyyy")
                    Else
                        pom = pom & Format(aRow("Datum"), "dd.MM.yyyy")
                    End If
                End If
                If pom.Length = 0 Then pom = Format(aRow("Datum"), "dd.MM.yyyy")
            End If
            ' Bank details and the exchange rate are shown only when this record prints a foreign
            ' amount next to the base one. Each line added bumps itt.
            If inoValutaIspisana Then
                If bOpcijeTvrtka.SWIFT.Length > 0 AndAlso bPredlozakAvans.FakturaInozemniSWIFT Then
                    pom = pom & vbNewLine & bTrenutniJezik.SWIFT_TEXT & bOpcijeTvrtka.SWIFT
                    itt = itt + 1
                End If
                If bOpcijeTvrtka.IBAN.Length > 0 AndAlso bPredlozakAvans.FakturaInozemniIBAN Then
                    pom = pom & vbNewLine & bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN
                    itt = itt + 1
                End If
                If bOpcijeTvrtka.DevizniRacun.Length > 0 AndAlso bPredlozakAvans.FakturaInozemniDevizniRacun Then
                    If bTrenutniJezik.DevizniRacun.Length > 0 Then
                        pom = pom & vbNewLine & bTrenutniJezik.DevizniRacun & bOpcijeTvrtka.DevizniRacun
                    Else
                        pom = pom & vbNewLine & "Dev.rčn. : " & bOpcijeTvrtka.DevizniRacun
                    End If
                    itt = itt + 1
                End If
                If bPredlozakAvans.FakturaInozemniTecaj Then
                    ' The rate line takes Generirano1 from the matching currency row and prints
                    ' Tecaj with six decimals. It goes either on the same line after two spaces,
                    ' with no extra line counted, or on its own line.
                    Dim aRowsValuta As DataRow() = kGlavna.TablicaValute.Select("ID = " & aRow("IDValuta").ToString)
                    If aRowsValuta.Length > 0 Then
                        pom = pom & vbNewLine & bTrenutniJezik.VALUTA_TEXT & aRowsValuta(0).Item("Generirano1").ToString
                        itt = itt + 1
                    End If
                    If bPredlozakAvans.FakturaInozemniTecajIstiRed Then
                        pom = pom & "  " & bTrenutniJezik.TECAJ_TEXT & FormatNumber(aRow("Tecaj"), 6)
                    Else
                        pom = pom & vbNewLine & bTrenutniJezik.TECAJ_TEXT & FormatNumber(aRow("Tecaj"), 6)
                        itt = itt + 1
                    End If
                End If
            End If
            ' Payment method position 0 places it in this info block. Positions 1 and 2 put it
            ' above the item table, and higher positions put it below the amount in words.
            If bPredlozakAvans.FakturaNacinPlacanja = True And bPredlozakAvans.FakturaNacinPlacanjaPozicija = 0 Then
                pom = pom & vbNewLine & bTrenutniJezik.NacinPlacanja & aRow("NacinPlacanja").ToString
                itt = itt + 1
            End If
            If bPredlozakAvans.FakturaNaslovValutaPlacanja Then
                ' The due date is the record date plus Odgoda days. For example, an Odgoda of 15
                ' moves it fifteen days forward, across month ends as AddDays does.
                pom = pom & vbNewLine & bTrenutniJezik.ValutaPlacanja & Format(CDate(aRow("Datum")).AddDays(CInt(aRow("Odgoda"))), "dd.MM.yyyy")
                itt = itt + 1
            End If
            If bPredlozakAvans.FakturaOIBPartnerLijevo = False Then
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then 'Maticni broj
                    If Not IsDBNull(aRow("Maticni")) AndAlso aRow("Maticni").ToString.Length > 0 Then
                        pom = pom & vbNewLine & bTrenutniJezik.MB & aRow("Maticni").ToString
                        itt = itt + 1
                    End If
                Else
                    If Not IsDBNull(aRow("OIB")) AndAlso aRow("OIB").ToString.Trim.Length > 0 Then
                        pom = pom & vbNewLine & bTrenutniJezik.OIB_TEXT & aRow("OIB").ToString
                        itt = itt + 1
                    End If
                End If
                If bPredlozakAvans.PrimateljPDVID AndAlso aRow("PorezniBroj").ToString.Length > 0 Then
                    pom = pom & vbNewLine & bTrenutniJezik.PDV_ID & aRow("PorezniBroj").ToString
                    itt = itt + 1
                End If
            End If
            If bPredlozakAvans.FaktureBrojOdobrenje AndAlso bTrenutniJezik.PozivNaBroj.Length > 0 Then
                pom = pom & vbNewLine & bTrenutniJezik.PozivNaBroj & aRow("Model").ToString & " " & aRow("PozivBroj").ToString
                itt = itt + 1
            End If
            If bPredlozakAvans.FaktureIzradio AndAlso bTrenutniJezik.FaktureIzradioTekst.Length > 0 Then
                pom = pom & vbNewLine & bTrenutniJezik.FaktureIzradioTekst & aRow("Izradio").ToString
                itt = itt + 1
            End If
            If bPredlozakAvans.FakturePoslovnaJedinica AndAlso bPredlozakAvans.FakturePoslovnaJedinicaTekst.Length > 0 Then
                pom = pom & vbNewLine & bPredlozakAvans.FakturePoslovnaJedinicaTekst & bOpcijeTvrtka.FakturaNazivPoslovnePredujmovi
                itt = itt + 1
            End If

            ' R1/R2 alignment 0 lists the mark as an info-block line. Alignment 1 draws it in its
            ' own frame after the title instead. RacunR1 values other than 1 or 2 print nothing.
            If bPredlozakAvans.FakturaR1Alajn = 0 Then
                Select Case bPredlozakAvans.RacunR1
                    Case 1
                        pom = pom & vbNewLine & "R1"
                        itt = itt + 1
                    Case 2
                        pom = pom & vbNewLine & "R2"
                        itt = itt + 1
                    Case Else
                End Select
            End If

            Dim size As Single
            Dim Primatelj1 As String = String.Empty, Header As String = String.Empty
            Dim maxVisina As Integer
            ' FakturaPrimateljAlajn = 0 keeps the recipient in the flowing paragraph on the left
            ' and puts the info block in the right-hand frame; any other value swaps them. Either
            ' way the flowing paragraph is padded with newlines when it is the shorter block, so
            ' the content after it starts below both.
            If bPredlozakAvans.FakturaPrimateljAlajn = 0 Then
                Primatelj1 = Primatelj.ToString
                Header = pom
                If itt > PrimateljLinija Then
                    ' The loop runs itt - PrimateljLinija + 1 times, so itt 5 and PrimateljLinija
                    ' 3 add three newlines. maxVisina keeps the larger line count for the frame
                    ' height.
                    For i2 As Integer = 0 To CInt(itt - PrimateljLinija)
                        Primatelj1 = Primatelj1 & vbNewLine
                    Next
                    maxVisina = itt
                Else
                    maxVisina = PrimateljLinija
                End If
            Else
                Primatelj1 = pom
                Header = Primatelj.ToString
                If itt > PrimateljLinija Then
                    maxVisina = itt
                Else
                    For i2 As Integer = 0 To CInt(PrimateljLinija - itt)
                        Primatelj1 = Primatelj1 & vbNewLine
                    Next
                    maxVisina = PrimateljLinija
                End If
            End If
            aParagraph = aSection.AddParagraph(Primatelj1)
            aParagraph.Format.Font = FontNaslov.Clone()
            ' The gap under the page header is the template's centimetres when positive, otherwise
            ' 6 points. The frame below gets the same Top, so both blocks start level.
            If bPredlozakAvans.FakturaRazmakZaglavljePrimatelj > 0 Then
                aParagraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakAvans.FakturaRazmakZaglavljePrimatelj)
            Else
                aParagraph.Format.SpaceBefore = Unit.FromPoint(6)
            End If

            ' The right-hand block is a text frame placed relative to the margin and pushed to the
            ' right edge. It does not take part in the text flow, which is why the left paragraph
            ' needs padding.
            aFTxtFrame = aSection.AddTextFrame
            aParagraph = aFTxtFrame.AddParagraph(Header)
            aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Margin
            aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
            aParagraph.Format.Alignment = ParagraphAlignment.Left
            aParagraph.Format.Font = FontNaslov.Clone()
            If bPredlozakAvans.FakturaRazmakZaglavljePrimatelj > 0 Then
                aFTxtFrame.Top = CType(Unit.FromCentimeter(bPredlozakAvans.FakturaRazmakZaglavljePrimatelj), MigraDoc.DocumentObjectModel.Shapes.TopPosition)
            Else
                aFTxtFrame.Top = CType(Unit.FromPoint(6), MigraDoc.DocumentObjectModel.Shapes.TopPosition)
            End If
            ' The frame width is the measured text width plus one letter "a", so the longest line
            ' does not wrap at the frame edge.
            size = msFont.MeasureString(Header, UnitType.Millimeter).Width
            aFTxtFrame.Width = Unit.FromMillimeter(size + msFont.MeasureString("a", UnitType.Millimeter).Width)
            aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)

            ' A frame shorter than maxVisina line heights is enlarged; for example, 6 lines of a
            ' 4.2 mm title font give 25.2 mm.
            If aFTxtFrame.Height.Millimeter < maxVisina * msFont.MeasureString("A", UnitType.Millimeter).Height Then
                aFTxtFrame.Height = Unit.FromMillimeter(maxVisina * msFont.MeasureString("A", UnitType.Millimeter).Height)
            End If
            ' Top is the frame's bottom edge in centimetres plus the title gap (the template value
            ' or 0.25 cm). It positions the R1/R2 frame level with the title.
            Dim tops As MigraDoc.DocumentObjectModel.Shapes.TopPosition = aFTxtFrame.Top
            Dim Top As Double = tops.Position.Centimeter + aFTxtFrame.Height.Centimeter
            If bPredlozakAvans.FakturaRazmakNaslov > 0 Then
                Top = Top + Unit.FromCentimeter(bPredlozakAvans.FakturaRazmakNaslov).Centimeter
            Else
                Top = Top + Unit.FromCentimeter(0.25).Centimeter
            End If

            ' A fiscal number wins when fiscalisation is on and one exists. Next,
            ' FakturaIspisFiskal composes number/business-unit/device. Otherwise NumeriranjeRacuna
            ' picks the layout. For Broj 7, scheme 0 gives 007, a slash and the four-digit year;
            ' scheme 1 gives the year, a hyphen, the two-digit month and 007.
            Dim Racun As String = String.Empty
            If kGlavna.Fiskalizacija AndAlso aRow("FiskalniBroj").ToString.Length > 0 Then
                Racun = aRow("FiskalniBroj").ToString
            ElseIf bOpcijeTvrtka.FakturaIspisFiskal = True Then
                Racun = aRow("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovnePredujmovi & "/" & bOpcijeTvrtka.FakturaBrojUredjajaPredujmovi
            Else
                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                    Case 0
                        Racun = Format(aRow("Broj"), "00#") & "/" & Format(aRow("Datum"), "yyyy")
                    Case 1
                        Racun = Format(aRow("Datum"), "yyyy") & "-" & Format(aRow("Datum"), "MM") & Format(aRow("Broj"), "00#")
                    Case 2
                        ' Custom layouts replace bracketed tokens: <G> to <GGGG> for the year, <M>
                        ' to <MMMM> for the month, <D> to <DDDD> for the day, and <DODATNO> for
                        ' the extra number. Each token is matched with its brackets, so <G> leaves
                        ' <GG> alone. The % prefix makes a one-letter pattern a custom format, so
                        ' <M> gives the month without a leading zero.
                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                            Dim pom1 As String = bOpcijeTvrtka.NumeriranjeCustomString
                            pom1 = pom1.Replace("<G>", Format(aRow("Datum"), "%y"))
                            pom1 = pom1.Replace("<GG>", Format(aRow("Datum"), "yy"))
                            pom1 = pom1.Replace("<GGG>", Format(aRow("Datum"), "yyy"))
                            pom1 = pom1.Replace("<GGGG>", Format(aRow("Datum"), "yyyy"))
                            pom1 = pom1.Replace("<M>", Format(aRow("Datum"), "%M"))
                            pom1 = pom1.Replace("<MM>", Format(aRow("Datum"), "MM"))
                            pom1 = pom1.Replace("<MMM>", Format(aRow("Datum"), "MMM"))
                            pom1 = pom1.Replace("<MMMM>", Format(aRow("Datum"), "MMMM"))
                            pom1 = pom1.Replace("<D>", Format(aRow("Datum"), "%d"))
                            pom1 = pom1.Replace("<DD>", Format(aRow("Datum"), "dd"))
                            pom1 = pom1.Replace("<DDD>", Format(aRow("Datum"), "ddd"))
                            pom1 = pom1.Replace("<DDDD>", Format(aRow("Datum"), "dddd"))
                            ' The plain number is replaced first. The loop that follows covers
                            ' <BB> and longer. Its upper bound is taken once from the string's
                            ' length at that point, which is large enough to reach any such token
                            ' the string can hold.
                            pom1 = pom1.Replace("<B>", aRow("Broj").ToString)
                            ' Builds zero-padded number tokens of two or more B's: for i1 = 2
                            ' the token is <BBB> and the format 00#, so number 7 prints as 007.
                            ' Each further pass adds one B and one zero.
                            For i1 As Integer = 1 To pom1.Length - 1
                                Dim tempA As String = "<"
                                For l As Integer = 0 To i1
                                    tempA = tempA & "B"
                                Next
                                tempA = tempA & ">"
                                Dim PodString As String = String.Empty
                                For l As Integer = 0 To i1 - 1
                                    PodString = PodString & "0"
                                Next
                                PodString = PodString & "#"
                                pom1 = pom1.Replace(tempA, Format(aRow("Broj"), PodString))
                            Next
                            ' <DODATNO> is removed when BrojDodatno is null.
                            If Not IsDBNull(aRow("BrojDodatno")) Then
                                pom1 = pom1.Replace("<DODATNO>", aRow("BrojDodatno").ToString)
                            Else
                                pom1 = pom1.Replace("<DODATNO>", String.Empty)
                            End If
                            Racun = pom1
                        Else
                            Racun = Format(aRow("Broj"), "00#") & "/" & Format(aRow("Datum"), "yyyy")
                        End If
                End Select
            End If
            Dim NazivRacuna As String = String.Empty
            ' Storno = 1 picks the template's storno title. Either title falls back to the
            ' built-in text when the template leaves it empty. The number is appended directly, so
            ' a template title needs its own trailing space.
            If Not aRow("Storno").Equals(DBNull.Value) AndAlso CInt(aRow("Storno")) = 1 Then
                If bPredlozakAvans.NaslovFakturaPredujamStorno.Length = 0 Then
                    NazivRacuna = "RAČUN ZA PRIMLJENI PREDUJAM br. " & Racun
                Else
                    NazivRacuna = bPredlozakAvans.NaslovFakturaPredujamStorno & Racun
                End If
            Else
                If bPredlozakAvans.NaslovFakturaPredujam.Length = 0 Then
                    NazivRacuna = "RAČUN ZA PRIMLJENI PREDUJAM br. " & Racun
                Else
                    NazivRacuna = bPredlozakAvans.NaslovFakturaPredujam & Racun
                End If
            End If

            ' The PDF417 bitmap goes to a uniquely named file in the temp folder because MigraDoc
            ' images are added by file path. It is written only when both barcode flags are set,
            ' and each AddImage of it below tests the same two flags.
            Dim opTempFile As String = System.Guid.NewGuid.ToString & ".bmp"
            Dim pdfIMG As MigraDoc.DocumentObjectModel.Shapes.Image = Nothing
            If _IspisPDF417 AndAlso bPredlozakAvans.PDFBarcode Then
                ' DajPDF417 receives the partner address and town, the company address, IBAN and
                ' name, the total, model and reference number, the invoice title and the base
                ' currency code for the record date.
                Dim pdfBitmap As System.Drawing.Image = DajPDF417(aRow("Adresa").ToString, bOpcijeTvrtka.Adresa, bOpcijeTvrtka.IBAN, aRow("Ukupno"), aRow("Model").ToString, aRow("Partner").ToString, bOpcijeTvrtka.NazivTvrtke, NazivRacuna, aRow("Mjesto").ToString, bOpcijeTvrtka.Posta & IIf(String.IsNullOrEmpty(bOpcijeTvrtka.Sjediste), "", " " & bOpcijeTvrtka.Sjediste), aRow("PozivBroj").ToString, kGlavna.DajParametarOsnovneValute("Sifra", aRow("Datum")), bPredlozakAvans.PDFBarcodeNEHR)
                pdfBitmap.Save(System.IO.Path.GetTempPath & opTempFile, System.Drawing.Imaging.ImageFormat.Bmp)
            End If

            ' PDFBarcodePozicija decides where the barcode lands: 0 and 1 go before the title (1
            ' right-aligned), 2 and 3 after it (3 right-aligned), and 4 and above after the tax
            ' recapitulation (5 right-aligned).
            If _IspisPDF417 AndAlso bPredlozakAvans.PDFBarcode AndAlso bPredlozakAvans.PDFBarcodePozicija < 2 Then
                pdfIMG = aSection.AddImage(System.IO.Path.GetTempPath & opTempFile)
                If bPredlozakAvans.PDFBarcodeMarginTop > 0 Then
                    pdfIMG.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakAvans.PDFBarcodeMarginTop)
                End If
                If bPredlozakAvans.PDFBarcodeMarginBottom > 0 Then
                    pdfIMG.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakAvans.PDFBarcodeMarginBottom)
                End If
                pdfIMG.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                pdfIMG.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                If bPredlozakAvans.PDFBarcodePozicija = 1 Then
                    pdfIMG.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                End If
            End If
            ' The title takes the Heading1 style, but its font is then replaced by the title font,
            ' and it is centred.
            aParagraph = aSection.AddParagraph(NazivRacuna)
            aParagraph.Style = "Heading1"
            aParagraph.Format.Alignment = ParagraphAlignment.Center
            aParagraph.Format.Font = FontNaslov.Clone()

            ' RacunR1 is already known to be above zero, so only values 1 and 2 draw a frame. The
            ' frame is two capital letters wide and one line tall, sits at the right margin, and
            ' is placed at Top.
            If bPredlozakAvans.FakturaR1Alajn = 1 And bPredlozakAvans.RacunR1 > 0 Then
                Select Case bPredlozakAvans.RacunR1
                    Case 1
                        aFTxtFrame = aSection.AddTextFrame()
                        aFTxtFrame.Top = Unit.FromCentimeter(Top)
                        aFTxtFrame.AddParagraph("R1").Format.Font = FontNaslov.Clone()
                        aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Margin
                        aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                        aFTxtFrame.Width = Unit.FromMillimeter(msFont.MeasureString("AA", UnitType.Millimeter).Width)
                        aFTxtFrame.Height = Unit.FromMillimeter(msFont.MeasureString("A", UnitType.Millimeter).Height)
                        aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                    Case 2
                        aFTxtFrame = aSection.AddTextFrame()
                        aFTxtFrame.Top = Unit.FromCentimeter(Top)
                        aFTxtFrame.AddParagraph("R2").Format.Font = FontNaslov.Clone()
                        aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Margin
                        aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                        aFTxtFrame.Width = Unit.FromMillimeter(msFont.MeasureString("AA", UnitType.Millimeter).Width)
                        aFTxtFrame.Height = Unit.FromMillimeter(msFont.MeasureString("A", UnitType.Millimeter).Height)
                        aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                End Select
            End If


            ' Title spacing uses the same template gap that was added to Top, so the R1/R2 frame
            ' lines up with the title.
            If bPredlozakAvans.FakturaRazmakNaslov > 0 Then
                aParagraph.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakAvans.FakturaRazmakNaslov)
                aParagraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakAvans.FakturaRazmakNaslov)
            Else
                aParagraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                aParagraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If

            If _IspisPDF417 AndAlso bPredlozakAvans.PDFBarcode AndAlso bPredlozakAvans.PDFBarcodePozicija > 1 AndAlso bPredlozakAvans.PDFBarcodePozicija < 4 Then
                pdfIMG = aSection.AddImage(System.IO.Path.GetTempPath & opTempFile)
                If bPredlozakAvans.PDFBarcodeMarginTop > 0 Then pdfIMG.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakAvans.PDFBarcodeMarginTop)
                If bPredlozakAvans.PDFBarcodeMarginBottom > 0 Then pdfIMG.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakAvans.PDFBarcodeMarginBottom)
                pdfIMG.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                pdfIMG.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                If bPredlozakAvans.PDFBarcodePozicija = 3 Then
                    pdfIMG.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                End If
            End If
            ' A storno reference line is printed only when the cancelled invoice's number and date
            ' are both filled and the total is zero or negative.
            If aRow("StornoRacunBroj").ToString.Length > 0 AndAlso aRow("StornoRacunDatum").ToString.Length > 0 AndAlso _
                CDec(aRow("Ukupno")) <= 0 AndAlso CDec(aRow("Ukupno")) <= 0 Then
                aParagraph = aSection.AddParagraph("Storno računa za primljeni predujam br. " & aRow("StornoRacunBroj").ToString & "  od  " & Format(aRow("StornoRacunDatum"), "dd.MM.yyyy"))
                aParagraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
            End If

            'izvadimo customni tekst prije artikala
            If bPredlozakAvans.FakturaPredujamTekstPrijeArtikala.Length > 0 Then
                ' DokumentDajKomentar expands the template text for this record and its number
                ' before it is placed above the items.
                Dim txt As String = kGlavna.DokumentDajKomentar(bPredlozakAvans.FakturaPredujamTekstPrijeArtikala, aRow, Racun, Tipovi.Class1.ArtikalDodatnoParent.Predujam)
                aParagraph = aSection.AddParagraph(txt)
                aParagraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                aParagraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If
            If bPredlozakAvans.FakturaNacinPlacanja = True And bPredlozakAvans.FakturaNacinPlacanjaPozicija > 0 And bPredlozakAvans.FakturaNacinPlacanjaPozicija < 3 Then
                aParagraph = aSection.AddParagraph(bTrenutniJezik.NacinPlacanja & aRow("NacinPlacanja").ToString)
                aParagraph.Format.Font = FontContent.Clone()
                If bPredlozakAvans.FakturaNacinPlacanjaPozicija = 1 Then
                    aParagraph.Format.Alignment = ParagraphAlignment.Left
                Else
                    aParagraph.Format.Alignment = ParagraphAlignment.Right
                End If
                aParagraph.Format.SpaceAfter = Unit.FromCentimeter(0)
                aParagraph.Format.SpaceBefore = Unit.FromCentimeter(0)
            End If
            ' The item table's columns are all added before any row, because a MigraDoc row gets
            ' its cells from the columns present when it is added.
            iTable = aSection.AddTable()

            msFont.Font = FontUkupno.Clone()
            Dim kBroj As Integer

            'definiramo vrstu stupca
            Dim newColumn As MigraDoc.DocumentObjectModel.Tables.Column
            ' Columns from left to right: optional picture, optional ordinal, optional code (one
            ' unit), name (three units), optional measure (one unit), then quantity taking the
            ' rest. Example with sirina 170, unit 25.88, ordinal 12 mm, code shown and measure
            ' hidden: 12 + 25.88 + 77.64 = 115.52 mm, leaving 54.48 mm for quantity.
            With iTable.Columns
                Dim sirinaKolona As Double = 0
                If bPredlozakAvans.FakturaArtikliSlika AndAlso aRow("ImaSlike").ToString.Length > 0 AndAlso aRow("ImaSlike").ToString <> "0" Then
                    newColumn = iTable.AddColumn(Unit.FromCentimeter(bPredlozakAvans.FakturaArtikliSlikaVisina + 0.2))
                    sirinaKolona = sirinaKolona + (Unit.FromCentimeter(bPredlozakAvans.FakturaArtikliSlikaVisina).Millimeter + 2)
                    newColumn.Format.Alignment = ParagraphAlignment.Left
                End If
                If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                    newColumn = iTable.AddColumn(Unit.FromMillimeter(msFont.MeasureString("Rbr.AA", UnitType.Millimeter).Width))
                    sirinaKolona = sirinaKolona + newColumn.Width.Millimeter
                End If
                If bPredlozakAvans.ArtikliKolonaVidljiva("Sifra") Then
                    newColumn = iTable.AddColumn(Unit.FromMillimeter(visinaStavke))
                    newColumn.Format.Alignment = ParagraphAlignment.Left
                    sirinaKolona = sirinaKolona + newColumn.Width.Millimeter
                End If
                newColumn = iTable.AddColumn(Unit.FromMillimeter(visinaStavke * 3))
                sirinaKolona = sirinaKolona + newColumn.Width.Millimeter
                If bPredlozakAvans.ArtikliKolonaVidljiva("Mjera") Then
                    newColumn = iTable.AddColumn(Unit.FromMillimeter(visinaStavke))
                    newColumn.Format.Alignment = ParagraphAlignment.Center
                    sirinaKolona = sirinaKolona + newColumn.Width.Millimeter
                End If
                newColumn = iTable.AddColumn(Unit.FromMillimeter(sirina - sirinaKolona))
                newColumn.Format.Alignment = ParagraphAlignment.Right
            End With

            ' Selects only this invoice's items, ordered by rbr. The ID goes straight into the
            ' filter expression, so it has to be numeric there.
            Dim aRows As DataRow() = kPrintanje.TablicaArtikli.Select("IDFakture = " & aRow("ID").ToString, "rbr")
            'TableHeader
            Dim aRowI As Integer = 0
            aRetHead = iTable.AddRow
            aRetHead.Format.Font = FontUkupno.Clone()

            If bPredlozakAvans.FakturaArtikliSlika AndAlso aRow("ImaSlike").ToString.Length > 0 AndAlso aRow("ImaSlike").ToString <> "0" Then aRowI += 1

            If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                aCell = aRetHead.Cells(aRowI)
                aCell.AddParagraph(bTrenutniJezik.Rbr)
                aRowI += 1
            End If

            If bPredlozakAvans.ArtikliKolonaVidljiva("Sifra") Then
                aCell = aRetHead.Cells(aRowI)
                aCell.AddParagraph(bTrenutniJezik.Sifra)
                aRowI += 1
            End If

            aCell = aRetHead.Cells(aRowI)
            aCell.AddParagraph(bTrenutniJezik.NazivArtikla)
            aRowI += 1

            If bPredlozakAvans.ArtikliKolonaVidljiva("Mjera") Then
                aCell = aRetHead.Cells(aRowI)
                aCell.AddParagraph(bTrenutniJezik.MjernaJedinica)
                aRowI += 1
            End If

            aCell = aRetHead.Cells(aRowI)
            aCell.AddParagraph(bTrenutniJezik.Kolicina)
            ' kBroj counts the optional columns among code, ordinal and measure; the picture
            ' column is not counted. The totals rows merge cell 0 right by kBroj. For example,
            ' with ordinal and code shown, kBroj is 2, cells 0 to 2 merge, and the amount sits in
            ' the last column.
            kBroj = 0
            If bPredlozakAvans.ArtikliKolonaVidljiva("Sifra") Then kBroj = 1
            If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then kBroj += 1
            If bPredlozakAvans.ArtikliKolonaVidljiva("Mjera") Then kBroj += 1

            For i1 As Integer = 0 To aRows.Length - 1
                aRowI = 0
                aRetHead = iTable.AddRow()
                ' The template spacing between items is split evenly above and below each row; for
                ' example, 0.4 cm gives 0.2 cm each side.
                If bPredlozakAvans.FakturaArtikliRazmak > 0 Then
                    aRetHead.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakAvans.FakturaArtikliRazmak / 2)
                    aRetHead.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakAvans.FakturaArtikliRazmak / 2)
                End If
                If bPredlozakAvans.FakturaArtikliSlika AndAlso aRow("ImaSlike").ToString.Length > 0 AndAlso aRow("ImaSlike").ToString <> "0" Then
                    aCell = aRetHead.Cells(aRowI)
                    ' pomCell remembers the picture cell, so a following description row can be
                    ' covered by the same picture.
                    If aRows(i1).Item("Slika").ToString.Length > 0 Then
                        pomCell = aCell
                        DodajSlikuUCelijuFaktura(aCell, aRows(i1))
                    End If
                    aRowI += 1
                End If

                If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                    aCell = aRetHead.Cells(aRowI)
                    ' Ordinals come from the position in the sorted list (1., 2., ...), not from
                    ' the data.
                    aCell.AddParagraph(CStr(i1 + 1) & ".")
                    aRowI += 1
                End If

                If bPredlozakAvans.ArtikliKolonaVidljiva("Sifra") Then
                    aCell = aRetHead.Cells(aRowI)
                    aParagraph = aCell.AddParagraph(aRows(i1).Item("Sifra").ToString)
                    aParagraph.Format.RightIndent = Unit.FromMillimeter(2)
                    aRowI += 1
                End If

                aCell = aRetHead.Cells(aRowI)
                aParagraph = aCell.AddParagraph(aRows(i1).Item("Naziv").ToString)
                aParagraph.Format.RightIndent = Unit.FromMillimeter(2)
                aRowI += 1

                If bPredlozakAvans.ArtikliKolonaVidljiva("Mjera") Then
                    aCell = aRetHead.Cells(aRowI)
                    aCell.AddParagraph(aRows(i1).Item("Mjera").ToString)
                    aRowI += 1
                End If

                aCell = aRetHead.Cells(aRowI)
                ' The number of quantity decimals comes from the company option
                ' FakturaKolicinaDecimala.
                aCell.AddParagraph(FormatNumber(aRows(i1).Item("Kolicina"), bOpcijeTvrtka.FakturaKolicinaDecimala))
                aRowI += 1

                ' A non-null Dodatno adds a second row kept on the same page as the item row. Its
                ' cell spans to the last column, starting after the ordinal column when that
                ' column is shown. Example: with 5 columns and the ordinal shown,
                ' Cells(1).MergeRight = 3 covers columns 1 to 4.
                If bPredlozakAvans.FakturaArtikliDodatno AndAlso Not aRows(i1).Item("Dodatno").Equals(DBNull.Value) Then
                    aRetHead.Format.KeepWithNext = True
                    aRetHead.Format.SpaceAfter = Unit.FromCentimeter(0.1)
                    aRetHead = iTable.AddRow()
                    If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                        aCell = aRetHead.Cells(1)
                        aCell.MergeRight = iTable.Columns.Count - 2
                    Else
                        aCell = aRetHead.Cells(0)
                        aCell.MergeRight = iTable.Columns.Count - 1
                    End If
                    aCell.AddParagraph(aRows(i1).Item("Dodatno").ToString).Format.Font = FontFontDodatno.Clone()
                    If bPredlozakAvans.FakturaArtikliSlika AndAlso aRows(i1).Item("Slika").ToString.Length > 0 Then
                        If Not pomCell Is Nothing Then
                            ' MergeDown = 1 stretches the picture cell over the description row.
                            pomCell.MergeDown = 1
                        End If
                    End If
                    ' An optional line separates the item from its description. When the bottom
                    ' border is enabled, it goes under the description row, so the pair reads as
                    ' one item.
                    If bPredlozakAvans.FakturaArtikliDodatnoCrta Then
                        aCell.Borders.Top.Visible = True
                        aCell.Borders.Top.Width = Unit.FromPoint(bPredlozakAvans.FakturaArtikliDodatnoCrtaSirina)
                        aCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaArtikliDodatnoCrtaBoja.A, bPredlozakAvans.FakturaArtikliDodatnoCrtaBoja.R, bPredlozakAvans.FakturaArtikliDodatnoCrtaBoja.G, bPredlozakAvans.FakturaArtikliDodatnoCrtaBoja.B)
                    End If
                    If bPredlozakAvans.FakturaGraniceArtikli Then
                        aRetHead.Borders.Bottom.Visible = True
                        aRetHead.Borders.Bottom.Width = Unit.FromPoint(bPredlozakAvans.FakturaArtikliSirina / 2)
                        aRetHead.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.IspisFakturaBojaArtikli.A, bPredlozakAvans.IspisFakturaBojaArtikli.R, bPredlozakAvans.IspisFakturaBojaArtikli.G, bPredlozakAvans.IspisFakturaBojaArtikli.B)
                    End If
                    ' The description row ends with half the item spacing, while the item row
                    ' above it keeps only 0.1 cm.
                    aRetHead.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakAvans.FakturaArtikliRazmak / 2)
                Else
                    If bPredlozakAvans.FakturaGraniceArtikli Then
                        aRetHead.Borders.Bottom.Visible = True
                        aRetHead.Borders.Bottom.Width = Unit.FromPoint(bPredlozakAvans.FakturaArtikliSirina / 2)
                        aRetHead.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.IspisFakturaBojaArtikli.A, bPredlozakAvans.IspisFakturaBojaArtikli.R, bPredlozakAvans.IspisFakturaBojaArtikli.G, bPredlozakAvans.IspisFakturaBojaArtikli.B)
                    End If
                End If
            Next

            ' HKW is the number of totals rows added below (amount, tax, total), and HKW1 is zero.
            ' The border and KeepWith calculations below use them to address the rows before the
            ' totals.
            Dim HKW As Short = 3, HKW1 As Short = 0

            'footer iznosi
            Dim aRowUkupno As MigraDoc.DocumentObjectModel.Tables.Row = aRetHead.Clone()

            ' Fiscal codes print in a fixed 7-point version of the content font.
            Dim fontZKIinJIR As New MigraDoc.DocumentObjectModel.Font(bPredlozakAvans.FakturaFontM.Name, 7)
            'ZKI i JIR ovisi o broju kolona u articima koliko
            aRowUkupno = iTable.AddRow()

            ' The ZKI code goes into a floating frame anchored to the amount row; a value of ten
            ' dashes counts as absent. The width is visinaStavke × (kBroj + 1.5), e.g. 25.88 × 3.5
            ' ≈ 90.6 mm for kBroj 2. WrapStyle.None keeps the frame from pushing the label aside.
            If Not aRow("ZK").ToString.Length = 0 AndAlso aRow("ZK").ToString <> "----------" Then
                aFTxtFrame = aRowUkupno.Cells(0).AddTextFrame
                aParagraph = aFTxtFrame.AddParagraph("ZKI = " & aRow("ZK").ToString)
                aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                aParagraph.Format.Font = fontZKIinJIR.Clone()
                aParagraph.Format.Alignment = ParagraphAlignment.Left
                aFTxtFrame.Width = Unit.FromMillimeter(visinaStavke * (kBroj + 1.5))
                aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                aFTxtFrame.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.None
            End If

            ' Merging cell 0 right by kBroj lets the label fill the leading columns while the
            ' amount goes into the last column.
            aRowUkupno.Cells(0).MergeRight = kBroj

            aParagraph = aRowUkupno.Cells(0).AddParagraph(bTrenutniJezik.IznosUkupno)
            aParagraph.Format.Font = FontUkupnoNoBold.Clone()
            aParagraph.Format.Alignment = ParagraphAlignment.Right
            aRowUkupno.Cells(0).VerticalAlignment = VerticalAlignment.Center

            ' The converted amount is shown only for records that set inoValutaIspisana, and only
            ' while the operator defaults to the foreign currency in mode 3.
            Dim _InozemnaValuta As Boolean = False
            If inoValutaIspisana AndAlso bOpcijeOperater.InozemniValutaZadano AndAlso bOpcijeOperater.InozemniPitajValutaNacin = 3 Then _InozemnaValuta = True

            ' StriktnoRacunanje prints amounts with FakturaCijenaDecimala decimals instead of 2.
            ' The converted value is rounded to 2 places first in both modes.
            If bOpcijeTvrtka.StriktnoRacunanje Then
                If _InozemnaValuta Then
                    ' The conversion divides by the rate per unit, unless the currency is smaller
                    ' than the base one, in which case it multiplies. Example: Iznos 750.00, Tecaj
                    ' 7.5 and TecajJedinica 1 give 750 / 7.5 = 100.00; a Tecaj of 750 per 100
                    ' units gives the same rate of 7.5. A zero Tecaj or TecajJedinica makes the
                    ' Decimal division throw.
                    If _ValutaManjaOdOsnovne = False Then
                        tempPrice = Math.Round(CDec(aRow("Iznos")) / (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    Else
                        tempPrice = Math.Round(CDec(aRow("Iznos")) * (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    End If
                    ' The foreign amount comes first in the combined font, then two tabs, then the
                    ' base amount with its currency label.
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph
                    aParagraph.AddFormattedText(FormatNumber(tempPrice, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PrintValuta).Font = FontInoKombinirani.Clone()
                    aParagraph.AddTab()
                    aParagraph.AddTab()
                    aParagraph.AddFormattedText(FormatNumber(aRow("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta).Font = FontUkupnoNoBold.Clone()
                Else
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph(FormatNumber(aRow("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta)
                End If
            Else
                If _InozemnaValuta Then
                    If _ValutaManjaOdOsnovne = False Then
                        tempPrice = Math.Round(CDec(aRow("Iznos")) / (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    Else
                        tempPrice = Math.Round(CDec(aRow("Iznos")) * (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    End If
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph
                    aParagraph.AddFormattedText(FormatNumber(tempPrice, 2) & " " & PrintValuta).Font = FontInoKombinirani.Clone()
                    aParagraph.AddTab()
                    aParagraph.AddTab()
                    aParagraph.AddFormattedText(FormatNumber(aRow("Iznos"), 2) & " " & PriznataValuta).Font = FontUkupnoNoBold.Clone()
                Else
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph(FormatNumber(aRow("Iznos"), 2) & " " & PriznataValuta)
                End If
            End If
            ' The paragraph format is set to the totals font after the optional runs, which keep
            ' their own fonts.
            aParagraph.Format.Font = FontUkupnoNoBold.Clone()
            aParagraph.Format.Alignment = ParagraphAlignment.Right

            ' The tax row repeats the amount row's layout with the JIR code and Pdv. Its frame is
            ' half a unit wider than the ZKI frame.
            aRowUkupno = iTable.AddRow()
            If Not aRow("JIR").ToString.Length = 0 AndAlso aRow("JIR").ToString <> "----------" Then
                aFTxtFrame = aRowUkupno.Cells(0).AddTextFrame
                aParagraph = aFTxtFrame.AddParagraph("JIR = " & aRow("JIR").ToString)
                aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                aParagraph.Format.Font = fontZKIinJIR.Clone()
                aParagraph.Format.Alignment = ParagraphAlignment.Left
                aFTxtFrame.Width = Unit.FromMillimeter(visinaStavke * (kBroj + 2))
                aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                aFTxtFrame.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.None
            End If


            aRowUkupno.Cells(0).MergeRight = kBroj

            aParagraph = aRowUkupno.Cells(0).AddParagraph(bTrenutniJezik.PorezUkupno)
            aParagraph.Format.Font = FontUkupnoNoBold.Clone()
            aParagraph.Format.Alignment = ParagraphAlignment.Right
            aRowUkupno.Cells(0).VerticalAlignment = VerticalAlignment.Center

            If bOpcijeTvrtka.StriktnoRacunanje Then
                If _InozemnaValuta Then
                    If _ValutaManjaOdOsnovne = False Then
                        tempPrice = Math.Round(CDec(aRow("Pdv")) / (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    Else
                        tempPrice = Math.Round(CDec(aRow("Pdv")) * (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    End If
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph
                    aParagraph.AddFormattedText(FormatNumber(tempPrice, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PrintValuta).Font = FontInoKombinirani.Clone()
                    aParagraph.AddTab()
                    aParagraph.AddTab()
                    aParagraph.AddFormattedText(FormatNumber(aRow("Pdv"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta).Font = FontUkupnoNoBold.Clone()
                Else
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph(FormatNumber(aRow("Pdv"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta)
                End If
            Else
                If _InozemnaValuta Then
                    If _ValutaManjaOdOsnovne = False Then
                        tempPrice = Math.Round(CDec(aRow("Pdv")) / (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    Else
                        tempPrice = Math.Round(CDec(aRow("Pdv")) * (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    End If
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph
                    aParagraph.AddFormattedText(FormatNumber(tempPrice, 2) & " " & PrintValuta).Font = FontInoKombinirani.Clone()
                    aParagraph.AddTab()
                    aParagraph.AddTab()
                    aParagraph.AddFormattedText(FormatNumber(aRow("Pdv"), 2) & " " & PriznataValuta).Font = FontUkupnoNoBold.Clone()
                Else
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph(FormatNumber(aRow("Pdv"), 2) & " " & PriznataValuta)
                End If
            End If
            aParagraph.Format.Font = FontUkupnoNoBold.Clone()
            aParagraph.Format.Alignment = ParagraphAlignment.Right

            ' The grand-total row puts its label in the column before the last, not in a merged
            ' cell 0.
            aRowUkupno = iTable.AddRow()
            aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 2).AddParagraph(bTrenutniJezik.DokumentUkupno)
            aParagraph.Format.Font = FontUkupnoNoBold.Clone()
            aParagraph.Format.Alignment = ParagraphAlignment.Right
            ' With the dual-currency display options on and no foreign amount on this record, the
            ' label gets two extra lines: the total-currency text and the rate text.
            ' PriznataValuta is compared with the base code under Option Compare Text, so case
            ' does not matter.
            If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso _
                bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanRacuniPredujam AndAlso _
                Not inoValutaIspisana Then
                If PriznataValuta = kGlavna.DajParametarOsnovneValute("Oznaka", aRow("Datum")) Then
                    aParagraph.AddFormattedText(vbNewLine & _
                                        kGlavna.ValutaUkupnoString(aRow("Datum")) & vbNewLine & _
                                        bOpcijeTvrtka.EuroRujanOpcije.EuroTecajString _
                                        ).Font = FontContent.Clone()
                End If
            End If

            If bOpcijeTvrtka.StriktnoRacunanje Then
                If _InozemnaValuta Then
                    If _ValutaManjaOdOsnovne = False Then
                        tempPrice = Math.Round(CDec(aRow("Ukupno")) / (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    Else
                        tempPrice = Math.Round(CDec(aRow("Ukupno")) * (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    End If
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph
                    aParagraph.AddFormattedText(FormatNumber(tempPrice, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PrintValuta).Font = FontInoKombinirani.Clone()
                    aParagraph.AddTab()
                    aParagraph.AddTab()
                    aParagraph.AddFormattedText(FormatNumber(aRow("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta).Font = FontUkupnoNoBold.Clone()
                Else
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph(FormatNumber(aRow("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta)
                End If
            Else
                If _InozemnaValuta Then
                    If _ValutaManjaOdOsnovne = False Then
                        tempPrice = Math.Round(CDec(aRow("Ukupno")) / (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    Else
                        tempPrice = Math.Round(CDec(aRow("Ukupno")) * (CDec(aRow("Tecaj")) / CDec(aRow("TecajJedinica"))), 2)
                    End If
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph
                    aParagraph.AddFormattedText(FormatNumber(tempPrice, 2) & " " & PrintValuta).Font = FontInoKombinirani.Clone()
                    aParagraph.AddTab()
                    aParagraph.AddTab()
                    aParagraph.AddFormattedText(FormatNumber(aRow("Ukupno"), 2) & " " & PriznataValuta).Font = FontUkupnoNoBold.Clone()
                Else
                    aParagraph = aRowUkupno.Cells(iTable.Columns.Count - 1).AddParagraph(FormatNumber(aRow("Ukupno"), 2) & " " & PriznataValuta)
                End If
            End If
            aParagraph.Format.Font = FontUkupnoNoBold.Clone()
            aParagraph.Format.Alignment = ParagraphAlignment.Right

            ' The matching amount lines: the total converted at the fixed rate with two decimals,
            ' labelled EUR or HRK depending on the record year, then the fixed rate with five
            ' decimals.
            If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso _
                bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanRacuniPredujam AndAlso _
                Not inoValutaIspisana Then
                If PriznataValuta = kGlavna.DajParametarOsnovneValute("Oznaka", aRow("Datum")) Then
                    aParagraph.AddFormattedText(vbNewLine & _
                                        FormatNumber(RacunajFiksniTecajEuro(aRow("Ukupno"), CDate(aRow("Datum")).Year), 2) & IIf(CDate(aRow("Datum")).Year < 2023, " EUR", " HRK") & vbNewLine & _
                                        FormatNumber(bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 5) _
                                        ).Font = FontContent.Clone()
                End If
            End If

            ' aRetHead still points to the last item or description row, or to the header when
            ' there are no items. KeepWith 3 keeps that row on the same page as the three totals
            ' rows.
            aRetHead.KeepWith = HKW

            'QR Barkod za fiskalizaciju
            Dim qriFisk As String = String.Empty, filename As String = String.Empty
            ' The fiscal QR payload prefers the JIR and falls back to the ZKI. The query carries
            ' the code, the date and time as yyyyMMdd_HHmm, and the total with dots and commas
            ' stripped, so 1,234.50 becomes 123450. The bitmap file in the temp folder is named
            ' after the code.
            If aRow("JIR").ToString.Length > 0 AndAlso aRow("JIR").ToString <> "----------" Then
                filename = aRow("JIR").ToString & ".bmp"
                qriFisk = "https://porezna.gov.hr/rn?jir=" & aRow("JIR").ToString & "&datv=" & Format(aRow("Datum"), "yyyyMMdd_HHmm") & "&izn=" & FormatNumber(aRow("Ukupno"), 2).Replace(".".ToCharArray, "").Replace(",".ToCharArray, "")
            ElseIf aRow("ZK").ToString.Length > 0 Then
                filename = aRow("ZK").ToString & ".bmp"
                qriFisk = "https://porezna.gov.hr/rn?zki=" & aRow("ZK").ToString & "&datv=" & Format(aRow("Datum"), "yyyyMMdd_HHmm") & "&izn=" & FormatNumber(aRow("Ukupno"), 2).Replace(".".ToCharArray, "").Replace(",".ToCharArray, "")
            End If
            If qriFisk.Length > 0 Then
                Dim qrCode As New QRBarkodGenerator(qriFisk, True)
                Dim bmp As System.Drawing.Image = qrCode.Encode(120)
                bmp.Save(System.IO.Path.GetTempPath & filename, System.Drawing.Imaging.ImageFormat.Bmp)
                ' The image is added only if the file now exists. Its height and width are both
                ' set to FiskalQRWidth centimetres, which keeps it square.
                If System.IO.File.Exists(System.IO.Path.GetTempPath & filename) Then
                    Dim aImage2 As MigraDoc.DocumentObjectModel.Shapes.Image = aSection.AddImage(System.IO.Path.GetTempPath & filename)
                    aImage2.WrapFormat.DistanceTop = Unit.FromMillimeter(2)
                    aImage2.WrapFormat.DistanceTop = Unit.FromMillimeter(2)
                    aImage2.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                    aImage2.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                    aImage2.SetValue("Height", Unit.FromCentimeter(bOpcijeTvrtka.FiskalQRWidth))
                    aImage2.SetValue("Width", Unit.FromCentimeter(bOpcijeTvrtka.FiskalQRWidth))
                End If
            End If

            ' A positive template gap after the content adds one spacer paragraph; otherwise two
            ' empty paragraphs give the default spacing. The last of them receives the amount in
            ' words.
            If bPredlozakAvans.FakturaRazmakNakonContent > 0 Then
                aParagraph = aSection.AddParagraph
                aParagraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakAvans.FakturaRazmakNakonContent)
            Else
                aSection.AddParagraph()
                aParagraph = aSection.AddParagraph
            End If

            If bPredlozakAvans.FakturaIspisSlovima Then
                ' KuneString gets the total and IDValuta, so the words follow the currency chosen
                ' for this record.
                aParagraph.AddText("slovima : " & KuneString(aRow("Ukupno"), IDValuta))
            Else
                aParagraph.AddText(String.Empty)
            End If

            ' Position 3 prints the payment method left-aligned and higher positions
            ' right-aligned, below the amount in words. Otherwise an empty paragraph keeps the
            ' spacing.
            If bPredlozakAvans.FakturaNacinPlacanja = True And bPredlozakAvans.FakturaNacinPlacanjaPozicija > 2 Then
                aParagraph = aSection.AddParagraph(bTrenutniJezik.NacinPlacanja & aRow("NacinPlacanja").ToString)
                aParagraph.Format.Font = FontContent.Clone()
                If bPredlozakAvans.FakturaNacinPlacanjaPozicija = 3 Then
                    aParagraph.Format.Alignment = ParagraphAlignment.Left
                Else
                    aParagraph.Format.Alignment = ParagraphAlignment.Right
                End If
                aParagraph.Format.SpaceAfter = Unit.FromCentimeter(0)
                aParagraph.Format.SpaceBefore = Unit.FromCentimeter(0)
            Else
                aSection.AddParagraph()
            End If

            ' Table borders: top of the header row, the line between header and first item, the
            ' bottom of the last item row, and the left and right sides of header and items. With
            ' a header, two items and three totals (6 rows), the bottom edge is on row 6 - 4 = 2
            ' and the sides cover 6 - 3 = 3 rows.
            If bPredlozakAvans.FakturaGraniceTop Then
                iTable.SetEdge(0, 0, iTable.Columns.Count, 1, MigraDoc.DocumentObjectModel.Tables.Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaVrhSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.IspisFakturaBojaVrh.A, bPredlozakAvans.IspisFakturaBojaVrh.R, bPredlozakAvans.IspisFakturaBojaVrh.G, bPredlozakAvans.IspisFakturaBojaVrh.B))
            End If

            If bPredlozakAvans.FakturaGraniceGore Then
                iTable.SetEdge(0, 1, iTable.Columns.Count, 1, MigraDoc.DocumentObjectModel.Tables.Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaGornjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.FakturaBojaGore.A, bPredlozakAvans.FakturaBojaGore.R, bPredlozakAvans.FakturaBojaGore.G, bPredlozakAvans.FakturaBojaGore.B))
            End If

            If bPredlozakAvans.FakturaGraniceDole Then
                iTable.SetEdge(0, iTable.Rows.Count - (HKW - HKW1 + 1), iTable.Columns.Count, 1, MigraDoc.DocumentObjectModel.Tables.Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaDonjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakAvans.IspisFakturaBojaDole.A, bPredlozakAvans.IspisFakturaBojaDole.R, bPredlozakAvans.IspisFakturaBojaDole.G, bPredlozakAvans.IspisFakturaBojaDole.B))
            End If

            If bPredlozakAvans.FakturaGraniceRubovi Then
                iTable.SetEdge(0, 0, 1, iTable.Rows.Count - (HKW - HKW1), MigraDoc.DocumentObjectModel.Tables.Edge.Left, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaRuboviSirina / 2), Colors.Black)
                iTable.SetEdge(iTable.Columns.Count - 1, 0, 1, iTable.Rows.Count - (HKW - HKW1), MigraDoc.DocumentObjectModel.Tables.Edge.Right, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaRuboviSirina / 2), Colors.Black)
            End If
            aSection.AddParagraph()
            ' The tax recapitulation is skipped for records printed in their own foreign currency.
            ' Its three quarter-width columns span three quarters of sirina. Its borders reuse the
            ' item table widths but are drawn in black.
            If bPredlozakAvans.IspisRekapitulacijaPoreza And Not jeStranaValuta Then
                Dim aRows1 As DataRow() = kPrintanje.TablicaArtikli1.Select("IDFakture = " & aRow("ID").ToString)
                If aRows1.Length > 0 Then
                    iTable = aSection.AddTable()

                    With iTable.Columns
                        iTable.AddColumn(Unit.FromMillimeter(sirina / 4))
                        iTable.AddColumn(Unit.FromMillimeter(sirina / 4)).Format.Alignment = ParagraphAlignment.Right
                        iTable.AddColumn(Unit.FromMillimeter(sirina / 4)).Format.Alignment = ParagraphAlignment.Right
                    End With

                    aRetHead = iTable.AddRow
                    aRetHead.Cells(0).AddParagraph("Porez").Format.Font = FontUkupno.Clone()
                    aRetHead.Cells(1).AddParagraph("Osnovica").Format.Font = FontUkupno.Clone()
                    aRetHead.Cells(2).AddParagraph("Iznos").Format.Font = FontUkupno.Clone()
                    ' Each tax row shows the name, base and tax amount. The tax is rounded before
                    ' formatting, to FakturaCijenaDecimala places under StriktnoRacunanje and to 2
                    ' otherwise.
                    For iRek As Integer = 0 To aRows1.Length - 1
                        Dim row1 As DataRow = aRows1(iRek)
                        aRetHead = iTable.AddRow
                        aRetHead.Cells(0).AddParagraph(row1("Naziv").ToString).Format.Font = FontContent.Clone()

                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            aRetHead.Cells(1).AddParagraph(FormatNumber(row1("Osnovica"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta).Format.Font = FontContent.Clone()
                            aRetHead.Cells(2).AddParagraph(FormatNumber(Math.Round(CDec(row1("Porez")), bOpcijeTvrtka.FakturaCijenaDecimala), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & PriznataValuta).Format.Font = FontContent.Clone()
                        Else
                            aRetHead.Cells(1).AddParagraph(FormatNumber(row1("Osnovica"), 2) & " " & PriznataValuta).Format.Font = FontContent.Clone()
                            aRetHead.Cells(2).AddParagraph(FormatNumber(Math.Round(CDec(row1("Porez")), 2), 2) & " " & PriznataValuta).Format.Font = FontContent.Clone
                        End If
                    Next
                    iTable.SetEdge(0, 0, iTable.Columns.Count, 1, MigraDoc.DocumentObjectModel.Tables.Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaVrhSirina / 2), Colors.Black)
                    iTable.SetEdge(0, 1, iTable.Columns.Count, 1, MigraDoc.DocumentObjectModel.Tables.Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaGornjaSirina / 2), Colors.Black)
                    iTable.SetEdge(0, iTable.Rows.Count - 1, iTable.Columns.Count, 1, MigraDoc.DocumentObjectModel.Tables.Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakAvans.FakturaDonjaSirina / 2), Colors.Black)
                End If
                aParagraph = aSection.AddParagraph
            End If
            ' Positions 4 and up place the barcode after the tax recapitulation, right-aligned at
            ' 5.
            If _IspisPDF417 AndAlso bPredlozakAvans.PDFBarcode AndAlso bPredlozakAvans.PDFBarcodePozicija > 3 Then
                pdfIMG = aSection.AddImage(System.IO.Path.GetTempPath & opTempFile)
                If bPredlozakAvans.PDFBarcodeMarginTop > 0 Then pdfIMG.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakAvans.PDFBarcodeMarginTop)
                If bPredlozakAvans.PDFBarcodeMarginBottom > 0 Then pdfIMG.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakAvans.PDFBarcodeMarginBottom)
                pdfIMG.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                pdfIMG.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                If bPredlozakAvans.PDFBarcodePozicija = 5 Then
                    pdfIMG.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                End If
            End If
            If bPredlozakAvans.FakturaPredujamTekstPoslijeArtikala.Length > 0 Then
                ' The text after the items is expanded the same way as the text before them.
                Dim txt As String = kGlavna.DokumentDajKomentar(bPredlozakAvans.FakturaPredujamTekstPoslijeArtikala, aRow, Racun, Tipovi.Class1.ArtikalDodatnoParent.Predujam)
                aSection.AddParagraph(txt)
            End If
            aSection.AddParagraph()

            'pecat
            If bPredlozakAvans.FakturaPECAT And System.IO.File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakAvans.PecatPathString)) Then
                Dim bmp As MigraDoc.DocumentObjectModel.Shapes.Image = aSection.AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakAvans.PecatPathString))
                Dim lWidth1 As Double, Width1 As Double, Height1 As Double
                ' Auto size applies the template's centimetres. Otherwise the natural size is read
                ' from the file in points and converted to centimetres, and the image keeps that
                ' size.
                If bPredlozakAvans.FakturaAutoPecatSize Then
                    lWidth1 = bPredlozakAvans.FakturaPecatSirina
                    Height1 = bPredlozakAvans.FakturaPecatVisina
                    bmp.SetValue("Height", Unit.FromCentimeter(bPredlozakAvans.FakturaPecatVisina))
                    bmp.SetValue("Width", Unit.FromCentimeter(bPredlozakAvans.FakturaPecatSirina))
                Else
                    Dim mr As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakAvans.PecatPathString))
                    lWidth1 = XUnit.FromPoint(mr.Size.Width).Centimeter
                    Height1 = XUnit.FromPoint(mr.Size.Height).Centimeter
                    mr.Dispose()
                End If
                ' Position 0 aligns the stamp's right edge with the right margin: 170 mm is 17 cm,
                ' so a 4 cm stamp gets Left 13 cm. Position 1 centres it (8.5 - 2 = 6.5 cm), and
                ' position 2 puts it at the left margin. WrapStyle.Through lets text run under it.
                Select Case bPredlozakAvans.FakturaPecatPozicija
                    Case 0
                        Width1 = Unit.FromMillimeter(sirina).Centimeter
                        bmp.Left = Unit.FromCentimeter(Width1 - lWidth1)
                    Case 1
                        Width1 = Unit.FromMillimeter(sirina).Centimeter
                        bmp.Left = Unit.FromCentimeter((Width1 / 2) - (lWidth1 / 2))
                    Case 2
                        bmp.Left = Unit.FromMillimeter(0)
                End Select
                bmp.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                bmp.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                bmp.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.Through
            End If
            aSection.AddParagraph()

            ' The director's signature frame sits at the right, half of sirina wide, with its text
            ' centred and without wrapping the flow.
            If bPredlozakAvans.FakturaPotpisDirektora AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                aFTxtFrame = aSection.AddTextFrame()
                aParagraph = aFTxtFrame.AddParagraph(bOpcijeTvrtka.PotpisDirektor)
                aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin

                aParagraph.Format.Font = FontContent.Clone()
                aParagraph.Format.Alignment = ParagraphAlignment.Center

                aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                aFTxtFrame.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.None
                aFTxtFrame.Width = Unit.FromMillimeter(sirina / 2)
                aFTxtFrame.MarginTop = Unit.FromMillimeter(0)
            End If
            aSection.AddParagraph()
            ' Two signature frames, left and right, each as wide as the measured underline in the
            ' content font. When the director's signature is printed, both get a top margin equal
            ' to its measured height, so they sit below it.
            If bPredlozakAvans.FakturaRobuPreuzeo Then
                msFont.Font = FontContent.Clone()
                aFTxtFrame = aSection.AddTextFrame()
                aFTxtFrame.Width = Unit.FromMillimeter(msFont.MeasureString("_______________________________", UnitType.Millimeter).Width)
                aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                aFTxtFrame.Top = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Top, MigraDoc.DocumentObjectModel.Shapes.TopPosition)
                aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Left, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                aFTxtFrame.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.None

                aParagraph.Format.Font = FontContent.Clone
                If bPredlozakAvans.FakturaPotpisDirektora AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                    aFTxtFrame.MarginTop = Unit.FromMillimeter(msFont.MeasureString(bOpcijeTvrtka.PotpisDirektor, UnitType.Millimeter).Height)
                End If
                aParagraph = aFTxtFrame.AddParagraph("Robu preuzeo :")
                aParagraph.AddLineBreak()
                aParagraph.AddLineBreak()
                aParagraph.AddText("_______________________________")
                aParagraph.Format.Alignment = ParagraphAlignment.Center

                aFTxtFrame = aSection.AddTextFrame()
                aFTxtFrame.Width = Unit.FromMillimeter(msFont.MeasureString("_______________________________", UnitType.Millimeter).Width)
                aFTxtFrame.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Paragraph
                aFTxtFrame.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
                aFTxtFrame.Top = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Top, MigraDoc.DocumentObjectModel.Shapes.TopPosition)
                aFTxtFrame.Left = CType(MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right, MigraDoc.DocumentObjectModel.Shapes.LeftPosition)
                aFTxtFrame.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.None

                aParagraph.Format.Font = FontContent.Clone
                If bPredlozakAvans.FakturaPotpisDirektora AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                    aFTxtFrame.MarginTop = Unit.FromMillimeter(msFont.MeasureString(bOpcijeTvrtka.PotpisDirektor, UnitType.Millimeter).Height)
                End If

                aParagraph = aFTxtFrame.AddParagraph("Robu predao :" & vbNewLine & vbNewLine & "_______________________________")
                aParagraph.Format.Alignment = ParagraphAlignment.Center
            End If
            ' FakturaFooter draws the footer and returns its height in millimetres, which becomes
            ' the section's bottom margin.
            aSection.PageSetup.BottomMargin = Unit.FromMillimeter(FakturaFooter(aSection, msFont, sirina, FontFooter))
        Next

        Dim renderer As PdfDocumentRenderer
        Dim rtfRenderer As RtfDocumentRenderer

        Try
            ' An existing output file is deleted first. If it is locked, the exception reaches the
            ' Catch and the method returns False.
            If System.IO.File.Exists(_filename) Then
                System.IO.File.Delete(_filename)
            End If

            ' file_format 0 renders PDF with the Unicode-enabled renderer; any other value writes
            ' RTF.
            If file_format = 0 Then
                renderer = New PdfDocumentRenderer(True)
                renderer.Document = Doc
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                rtfRenderer = New RtfDocumentRenderer()
                rtfRenderer.Render(Doc, _filename, Nothing)
            End If

            ' pokreni opens the finished file through OtvoriDatoteku.
            If pokreni Then OtvoriDatoteku(_filename)
            ret = True
        Catch oex As Exception
            MsgBox(oex.Message)
            ret = False
        End Try

        Return ret
    End Function

End Class
