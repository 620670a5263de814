' Builds a MigraDoc register of received invoices for a date range from the rows of
' kPrintanje.Tablica, then saves it as PDF or RTF. ExportURA does all the work in one pass. It
' maps the printer's paper and orientation onto the page setup, builds fonts, lets DefinirajURAIRA
' prepare the document, and derives the column widths from the usable width. Opening balances come
' from DataTable.Compute over rows dated before the range. Each printed row in the range is added
' onto those same running totals, and subtracting the saved openings gives the period totals. The
' class-level ImaVisePdva is set here and decides which rate labels and base and tax amounts
' appear.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.Rendering
Imports System.Drawing.Drawing2D
Imports System.IO
Imports MigraDoc.RtfRendering
Imports HorizontalAlignment = MigraDoc.DocumentObjectModel.Tables.HorizontalAlignment
Imports VerticalAlignment = MigraDoc.DocumentObjectModel.Tables.VerticalAlignment
Imports System.Drawing.Printing
Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True once the file is rendered and passed to OtvoriDatoteku, and False when
    ''' rendering or saving throws. Exceptions raised while the document is built are not caught
    ''' here. A file_format of 0 gives PDF and any other value gives RTF. _Margine chooses between
    ''' the document's margins and the printer's hard margins. _Naziv adds the company line, and
    ''' _Header chooses OstaloHeader over a small corner frame. Filtering uses only the calendar day
    ''' of _DatumOd and _datumDo.
    ''' </summary>
    Public Function ExportURA(ByVal _filename As String, ByVal file_format As Integer, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _Margine As Boolean, ByVal _Naziv As Boolean, ByVal _Header As Boolean, ByVal _PostavkePrintera As PrinterSettings, kPrintanje As Printanje) As Boolean
        Dim document As New Document
        document.Info.Author = "inFarkturiranje"
        document.Info.Comment = "inFarkturiranje 1.0" & ControlChars.NewLine & "http://www.vendor-site.example"
        ' The MigraDoc orientation follows the printer's default page settings. The width
        ' calculation further down branches on the same Landscape flag.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then document.DefaultPageSetup.Orientation = Orientation.Landscape Else document.DefaultPageSetup.Orientation = Orientation.Portrait
        Dim _pagewidth As Unit
        Dim _pageheight As Unit
        ' Rotated, transverse, extra and plus variants collapse to their base format. Kinds with
        ' an empty branch, and kinds not listed at all, leave PageFormat at whatever value it
        ' already holds. GetPageSize below then reads that existing format.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case PaperKind.A4, PaperKind.A4Extra, PaperKind.A4Plus, PaperKind.A4Rotated, PaperKind.A4Small, PaperKind.A4Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2
                document.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated, PaperKind.A3Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Extra, PaperKind.A5Rotated, PaperKind.A5Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                document.DefaultPageSetup.PageFormat = PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Extra, PaperKind.B5JisRotated, PaperKind.B5Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.B5
            Case PaperKind.Ledger
                document.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case PaperKind.Legal, PaperKind.LegalExtra
                document.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterExtra, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated, PaperKind.LetterSmall, PaperKind.LetterTransverse
                document.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Standard11x17
                document.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case PaperKind.Tabloid
            Case PaperKind.Executive
            Case PaperKind.Folio
            Case PaperKind.APlus
            Case PaperKind.BPlus
            Case PaperKind.B4
            Case PaperKind.B4JisRotated
            Case PaperKind.JapaneseDoublePostcard
            Case PaperKind.JapaneseDoublePostcardRotated
            Case PaperKind.JapaneseEnvelopeChouNumber3
            Case PaperKind.JapaneseEnvelopeChouNumber4
            Case PaperKind.JapaneseEnvelopeKakuNumber2
            Case PaperKind.JapaneseEnvelopeKakuNumber3
            Case PaperKind.JapanesePostcardRotated
            Case PaperKind.Quarto
            Case PaperKind.Standard10x14
            Case PaperKind.Statement
            Case PaperKind.TabloidExtra
        End Select
        ' GetPageSize returns the format's dimensions into the two ByRef units. Writing them back
        ' explicitly keeps the setup consistent with the chosen format. The landscape branch of
        ' the width calculation uses the height as the across-page size.
        PageSetup.GetPageSize(document.DefaultPageSetup.PageFormat, _pagewidth, _pageheight)
        document.DefaultPageSetup.PageHeight = _pageheight
        document.DefaultPageSetup.PageWidth = _pagewidth
        ' Copies the template's header font, and its header colour, into a MigraDoc Font. The
        ' System.Drawing colour is passed as alpha, red, green and blue. This font goes to
        ' DefinirajURAIRA and later becomes the font used for measuring.
        Dim FontVelikiSvimBoldazlo As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        FontVelikiSvimBoldazlo.Bold = bPredlozakFaktura.FakturaFontV.Bold
        FontVelikiSvimBoldazlo.Underline = bPredlozakFaktura.FakturaFontV.Underline
        FontVelikiSvimBoldazlo.Italic = bPredlozakFaktura.FakturaFontV.Italic
        FontVelikiSvimBoldazlo.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)
        ' The medium report font from the operator options, forced to black. It is used only for
        ' the title paragraph.
        Dim FontSrednjiCrni As New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        FontSrednjiCrni.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        FontSrednjiCrni.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        FontSrednjiCrni.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        FontSrednjiCrni.Color = Colors.Black
        ' The small report font is used for the body rows. The bold variant below keeps its name,
        ' size and styles but is always bold; it serves the first header row and the two totals
        ' rows.
        Dim FontMaliCrni As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        FontMaliCrni.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        FontMaliCrni.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        FontMaliCrni.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        FontMaliCrni.Color = Colors.Black
        Dim FontMaliCrniBold As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        FontMaliCrniBold.Bold = True
        FontMaliCrniBold.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        FontMaliCrniBold.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        FontMaliCrniBold.Color = Colors.Black

        ' Footer font and colour from the template. In this method it is only passed on to
        ' DefinirajURAIRA.
        Dim FontVeliki As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FontVeliki.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FontVeliki.Underline = bPredlozakFaktura.FakturaFontF.Underline
        FontVeliki.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FontVeliki.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' This must run before the width calculation. With _Margine True, cw is taken from
        ' DefaultPageSetup's left and right margins as they stand after this call.
        DefinirajURAIRA(document, _PostavkePrintera, FontVelikiSvimBoldazlo, FontMaliCrni, FontVeliki)
        ' cw is the usable width in millimetres. HardMarginX and HardMarginY are hundredths of an
        ' inch, hence the division by 100 and Unit.FromInch, and they are doubled to cover both
        ' sides. Landscape subtracts from the page height, using HardMarginY. Example: portrait A4
        ' with 20 mm left and right margins gives cw = 210 − 40 = 170 mm.
        Dim cw As Double
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            If _Margine = True Then
                cw = _pageheight.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                cw = _pageheight.Millimeter - (Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginY * 2 / 100)).Millimeter
            End If
        Else
            If _Margine = True Then
                cw = _pagewidth.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                cw = _pagewidth.Millimeter - (Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX * 2 / 100)).Millimeter
            End If
        End If
        document.Info.Title = "Knjiga ulaznih računa"
        document.Info.Subject = "Knjiga ulaznih računa"
        document.Info.Author = "inFarkturiranje"

        ' Created with the small font, but its Font is then swapped for a clone of the header
        ' font. Every measurement after that uses the header font: the height OstaloHeader returns
        ' and the one-line frame height.
        Dim mrMalicrni As New TextMeasurement(FontMaliCrni)
        ' CW4 is one unit, a fifteenth of cw, and CW3 to CW10 are cumulative left edges. The
        ' columns take half a unit for Rbr., one each for number and date, 2.5 for the supplier,
        ' one for the ID, and nine single units after that. That makes 15 units, so the table
        ' fills cw exactly. Example: cw = 180 mm gives CW4 = 12 mm, a 6 mm Rbr. column and a 30 mm
        ' supplier column.
        Dim CW4 As Double = cw / 15 'sirina ulazne
        Dim CW3 As Double = 0 'rbr.
        Dim CW5 As Double = CW3 + CW4 / 2 'Broj računa 
        Dim CW6 As Double = CW5 + CW4 'Datum izdavanja računa 
        Dim CW7 As Double = CW6 + CW4 'Partner rn
        Dim CW8 As Double = CW7 + CW4 * 2.5 'Maticni Partner rn
        Dim CW10 As Double = CW8 + CW4

        mrMalicrni.Font = FontVelikiSvimBoldazlo.Clone()

        ' Counts rows in the inclusive day range (midnight to 23:59:59 of the end day) that have a
        ' positive base at 22 and at 23. If Compute throws, for instance because a column is
        ' missing, the count is taken as 0.
        Dim _Broj23 As Integer
        Dim _Broj22 As Integer
        Try
            _Broj22 = kPrintanje.Tablica.Compute("COUNT(Osnovica22)", "Osnovica22 IS NOT NULL AND Osnovica22 > 0 AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Datum <= " & Vratidatum(New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59), True, True))
        Catch ex As Exception
            _Broj22 = 0
        End Try
        Try
            _Broj23 = kPrintanje.Tablica.Compute("COUNT(Osnovica23)", "Osnovica23 IS NOT NULL AND Osnovica23 > 0 AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Datum <= " & Vratidatum(New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59), True, True))
        Catch ex As Exception
            _Broj23 = 0
        End Try
        ' ImaVisePdva becomes 0 when only 22 bases were found, 1 when only 23 bases were found, 2
        ' when both were found and 3 when neither was. Example: three rows with Osnovica22 > 0 and
        ' none with Osnovica23 give counts 3 and 0, so ImaVisePdva is 0 and both rate headers read
        ' 22%.
        If _Broj22 > 0 Then
            If _Broj23 > 0 Then
                ImaVisePdva = 2
            Else
                ImaVisePdva = 0
            End If
        Else
            If _Broj23 > 0 Then
                ImaVisePdva = 1
            Else
                ImaVisePdva = 3
            End If
        End If
        ' Each *Do value starts as the balance before the range and grows row by row in the loop.
        ' The *Pocetno values keep that starting balance, and for the two combined tax figures
        ' _porezdo22 and _porezKupto22 do the same job. The period row subtracts the kept value
        ' from the final running total.
        Dim _porezdo23 As Decimal
        Dim _porezdo22 As Decimal
        Dim _porezKupto23 As Decimal
        Dim _porezKupto22 As Decimal
        Dim _porez10ne As Decimal
        Dim _porez10Da As Decimal
        Dim _PorezUkupnoDo As Decimal
        Dim _SveukupnoDo As Decimal
        Dim _Osnovica0Do As Decimal
        Dim _Osnovica10Do As Decimal
        Dim _Osnovica22Do As Decimal
        Dim _porez10nePocetno As Decimal
        Dim _porez10DaPocetno As Decimal
        Dim _PorezUkupnoPocetno As Decimal
        Dim _SveukupnoPocetno As Decimal
        Dim _Osnovica0Pocetno As Decimal
        Dim _Osnovica10Pocetno As Decimal
        Dim _Osnovica22Pocetno As Decimal
        ' Every opening sum covers rows dated before midnight of the start day. When no row
        ' matches, Compute's SUM yields DBNull, the conversion to Decimal throws and the Catch
        ' sets 0. Rows with Placeno below 1 form the cannot-deduct opening.
        Try
            _porezdo23 = kPrintanje.Tablica.Compute("SUM(Porez23)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Placeno < 1 AND Porez23 IS NOT NULL")
        Catch ex As Exception
            _porezdo23 = 0
        End Try
        ' The 22 and 23 taxes are kept as one figure, so the Porez22 sum is added onto the Porez23
        ' sum. If there is nothing to add, CDec of DBNull throws and the figure keeps its 23 part.
        Try
            _porezdo23 += CDec(kPrintanje.Tablica.Compute("SUM(Porez22)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Placeno < 1 AND Porez22 IS NOT NULL"))
        Catch ex As Exception
        End Try
        ' Snapshot of the opening cannot-deduct tax. The final running total minus this gives the
        ' period amount in column 14.
        _porezdo22 = _porezdo23
        Try
            ' The same pair of sums for rows with Placeno = 1, which form the can-deduct opening
            ' of column 13.
            _porezKupto23 = kPrintanje.Tablica.Compute("SUM(Porez23)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Placeno = 1 AND Porez23 IS NOT NULL")
        Catch ex As Exception
            _porezKupto23 = 0
        End Try
        Try
            _porezKupto23 += CDec(kPrintanje.Tablica.Compute("SUM(Porez22)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Placeno = 1 AND Porez22 IS NOT NULL"))
        Catch ex As Exception
        End Try
        _porezKupto22 = _porezKupto23
        Try
            ' The 10% tax opening is split the same way. Placeno below 1 feeds column 12 and
            ' Placeno = 1 feeds column 11.
            _porez10ne = kPrintanje.Tablica.Compute("SUM(Porez10)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Placeno < 1 AND Porez10 IS NOT NULL")
        Catch ex As Exception
            _porez10ne = 0
        End Try
        _porez10nePocetno = _porez10ne
        Try
            _porez10Da = kPrintanje.Tablica.Compute("SUM(Porez10)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Placeno = 1 AND Porez10 IS NOT NULL")
        Catch ex As Exception
            _porez10Da = 0
        End Try
        _porez10DaPocetno = _porez10Da
        Try
            ' Total tax and invoice totals are summed without a Placeno filter, because their
            ' columns are not split by deductibility.
            _PorezUkupnoDo = kPrintanje.Tablica.Compute("SUM(PorezUkupno)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND PorezUkupno IS NOT NULL")
        Catch ex As Exception
            _PorezUkupnoDo = 0
        End Try
        _PorezUkupnoPocetno = _PorezUkupnoDo
        Try
            _SveukupnoDo = kPrintanje.Tablica.Compute("SUM(Sveukupno)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Sveukupno IS NOT NULL")
        Catch ex As Exception
            _SveukupnoDo = 0
        End Try
        _SveukupnoPocetno = _SveukupnoDo
        Try
            _Osnovica0Do = kPrintanje.Tablica.Compute("SUM(Osnovica0)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Osnovica0 IS NOT NULL")
        Catch ex As Exception
            _Osnovica0Do = 0
        End Try
        _Osnovica0Pocetno = _Osnovica0Do
        Try
            _Osnovica10Do = kPrintanje.Tablica.Compute("SUM(Osnovica10)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Osnovica10 IS NOT NULL")
        Catch ex As Exception
            _Osnovica10Do = 0
        End Try
        _Osnovica10Pocetno = _Osnovica10Do
        Try
            ' Column 8 holds both rates, so its opening adds the Osnovica23 and Osnovica22 sums.
            ' An empty second sum is ignored in the same way as for the taxes.
            _Osnovica22Do = kPrintanje.Tablica.Compute("SUM(Osnovica23)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Osnovica23 IS NOT NULL")
        Catch ex As Exception
            _Osnovica22Do = 0
        End Try
        Try
            _Osnovica22Do += CDec(kPrintanje.Tablica.Compute("SUM(Osnovica22)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Osnovica22 IS NOT NULL"))
        Catch ex As Exception
        End Try
        _Osnovica22Pocetno = _Osnovica22Do
        ' The whole report lives in one section. The margins set below apply to this section
        ' rather than to DefaultPageSetup.
        Dim SEC As Section = document.AddSection()
        If _Header = True Then
            ' OstaloHeader draws the header into the section and returns its height in
            ' millimetres. That height becomes the top margin, so the body starts below the
            ' header.
            Dim HeaderHGH As Double = OstaloHeader(SEC, mrMalicrni, cw)
            SEC.PageSetup.TopMargin = Unit.FromMillimeter(HeaderHGH)
        Else
            ' Without a header, a single-line frame is placed at the top of the page, on the right
            ' of the margin area. WrapStyle.Through keeps it from pushing body text down. Its
            ' height is one measured line of "A" in the header font, and its light-grey
            ' superscript hyperlink sits inside a 1 cm top margin.
            Dim Textrame3 As Shapes.TextFrame = SEC.AddTextFrame
            Textrame3.RelativeVertical = Shapes.RelativeVertical.Page
            Textrame3.RelativeHorizontal = Shapes.RelativeHorizontal.Margin
            Textrame3.Top = Shapes.ShapePosition.Top
            Textrame3.Left = Shapes.ShapePosition.Right
            Textrame3.WrapFormat.Style = Shapes.WrapStyle.Through
            Textrame3.Height = Unit.FromMillimeter(mrMalicrni.MeasureString("A", UnitType.Millimeter).Height)
            Dim PAR As Paragraph = Textrame3.AddParagraph()
            PAR.Format.Font.Color = Colors.LightGray
            PAR.Format.Alignment = ParagraphAlignment.Right
            Dim OVHLink As Hyperlink = PAR.AddHyperlink("http://www.vendor-site.example", HyperlinkType.Web)
            OVHLink.AddText("www.vendor-site.example")
            OVHLink.Font.Superscript = True
            SEC.PageSetup.TopMargin = Unit.FromCentimeter(1)
        End If
        ' The bottom margin always equals the printer's hard margin, converted from hundredths of
        ' an inch.
        SEC.PageSetup.BottomMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginY / 100)
        ' With _Margine False, the side margins are set to the printer's hard margins. This
        ' matches the branch that computed cw, so the table width equals the space between these
        ' margins.
        If _Margine = False Then
            SEC.PageSetup.LeftMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX / 100)
            SEC.PageSetup.RightMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX / 100)
        End If

        If _Naziv = True Then
            Dim c_paragraphup As Paragraph
            ' A PartnerIspisMBOIB of 0 prints the company's MB; any other value prints the OIB.
            ' The address and seat go on a second line.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                c_paragraphup = SEC.AddParagraph(bOpcijeTvrtka.NazivTvrtke & "    MB:" & bOpcijeTvrtka.MB & ControlChars.NewLine & bOpcijeTvrtka.DajPunuAdresu & ", " & bOpcijeTvrtka.Sjediste)
            Else
                c_paragraphup = SEC.AddParagraph(bOpcijeTvrtka.NazivTvrtke & "    OIB:" & bOpcijeTvrtka.OIB & ControlChars.NewLine & bOpcijeTvrtka.DajPunuAdresu & ", " & bOpcijeTvrtka.Sjediste)
            End If
        End If
        ' Tabs after the title push the superscript form label to the right, and landscape adds
        ' two more tabs for the wider line. The Heading1 style is applied first and the font is
        ' then replaced, so the explicit black bold wins over the style. KeepWithNext here and on
        ' the next two paragraphs holds the heading block on the same page as the table's first
        ' row.
        Dim c_paragraphnaslov As Paragraph = SEC.AddParagraph("KNJIGA PRIMLJENIH (ULAZNIH) RAČUNA - ZA REDOVNE ISPORUKE")
        c_paragraphnaslov.AddTab()
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            c_paragraphnaslov.AddTab()
            c_paragraphnaslov.AddTab()
        End If
        c_paragraphnaslov.Format.SpaceBefore = Unit.FromCentimeter(1)
        c_paragraphnaslov.Style = "Heading1"
        ' A clone is assigned so that the colour and bold changes that follow affect only this
        ' paragraph and not the shared font.
        c_paragraphnaslov.Format.Font = FontSrednjiCrni.Clone
        c_paragraphnaslov.Format.Font.Color = Colors.Black
        c_paragraphnaslov.Format.Font.Bold = True
        c_paragraphnaslov.Format.KeepWithNext = True
        c_paragraphnaslov.AddFormattedText("OBRAZAC U-RA").Superscript = True

        ' The printed range starts on the first of January of _DatumOd's year, not on _DatumOd
        ' itself. The end is _datumDo, formatted day.month.year.
        Dim c_paragraphgore2 As Paragraph = SEC.AddParagraph("ISPIS PO OBRAČUNSKOM PERIODU OD " & Format(New Date(_DatumOd.Year, 1, 1), "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
        c_paragraphgore2.Format.Font = FontMaliCrni.Clone
        c_paragraphgore2.Format.Alignment = ParagraphAlignment.Left
        c_paragraphgore2.Format.KeepWithNext = True

        Dim c_paragraphPraznoPrePoTableUra As Paragraph = SEC.AddParagraph
        c_paragraphPraznoPrePoTableUra.Format.Font = FontMaliCrni.Clone
        c_paragraphPraznoPrePoTableUra.Format.Alignment = ParagraphAlignment.Left

        c_paragraphPraznoPrePoTableUra.Format.KeepWithNext = True

        ' The table has 14 columns. Column 4 and all nine numeric columns are right-aligned; the
        ' first four keep the style's alignment.
        Dim tbluRalevo As Table = SEC.AddTable
        tbluRalevo.Style = "Table"
        Dim c_columnlewa As Columns = tbluRalevo.Columns
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW5 - CW3))
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW6 - CW5))
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW7 - CW6))
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW8 - CW7))
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW10 - CW8)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        tbluRalevo.AddColumn(Unit.FromMillimeter(CW4)).Format.Alignment = ParagraphAlignment.Right
        ' First header row. Only cells 0, 1, 3 and 9 get text; the merges applied later stretch
        ' these labels across the blank cells next to them.
        Dim tblrowluRalevo As Row = tbluRalevo.AddRow
        tblrowluRalevo.Format.Font = FontMaliCrniBold.Clone
        tblrowluRalevo.VerticalAlignment = VerticalAlignment.Center
        Dim tbludCell1xLijevoluCell As Cell = tblrowluRalevo.Cells(0)
        Dim tbludparagr11llluCell As Paragraph = tbludCell1xLijevoluCell.AddParagraph("Rbr.")
        tbludparagr11llluCell.Format.Font.Bold = True
        tbludparagr11llluCell.Format.Alignment = ParagraphAlignment.Center
        tbludCell1xLijevoluCell.VerticalAlignment = VerticalAlignment.Center
        tbludCell1xLijevoluCell.Borders.Left.Width = 1

        Dim tbludCell1xLijevoluCell2 As Cell = tblrowluRalevo.Cells(1)
        Dim tbludparagr11library2llluCell As Paragraph = tbludCell1xLijevoluCell2.AddParagraph("RAČUN")
        tbludparagr11library2llluCell.Format.Font.Bold = True
        tbludparagr11library2llluCell.Format.Alignment = ParagraphAlignment.Center
        tbludCell1xLijevoluCell2.VerticalAlignment = VerticalAlignment.Center
        tbludCell1xLijevoluCell2.Borders.Left.Width = 1

        Dim tbludCell1xLijevoluCell3 As Cell = tblrowluRalevo.Cells(3)
        Dim tbludparagr11library3llluCell As Paragraph = tbludCell1xLijevoluCell3.AddParagraph("DOBAVLJAČ (ISPORUČITELJ DOBARA ILI USLUGA)")
        tbludparagr11library3llluCell.Format.Font.Bold = True
        tbludCell1xLijevoluCell3.VerticalAlignment = VerticalAlignment.Center
        tbludparagr11library3llluCell.Format.Alignment = ParagraphAlignment.Center
        tbludCell1xLijevoluCell3.Borders.Left.Width = 1

        Dim tbludCell1xLijevoluCell35 As Cell = tblrowluRalevo.Cells(9)
        Dim tbludparagr11library35llluCell As Paragraph = tbludCell1xLijevoluCell35.AddParagraph("PRETPOREZ")
        tbludparagr11library35llluCell.Format.Font.Bold = True
        tbludparagr11library35llluCell.Format.Alignment = ParagraphAlignment.Center
        tbludCell1xLijevoluCell35.VerticalAlignment = VerticalAlignment.Center
        tbludCell1xLijevoluCell35.Borders.Left.Width = 1

        '2. red
        tblrowluRalevo = tbluRalevo.AddRow
        tblrowluRalevo.Format.Font = FontMaliCrni.Clone
        tblrowluRalevo.VerticalAlignment = VerticalAlignment.Center
        Dim tbludCell1xLijevoluCell4 As Cell = tblrowluRalevo.Cells(1)
        Dim tbludparagr11library4llluCell As Paragraph = tbludCell1xLijevoluCell4.AddParagraph("BROJ")
        tbludparagr11library4llluCell.Format.Alignment = ParagraphAlignment.Center
        tbludCell1xLijevoluCell4.Borders.Left.Width = 1
        Dim tbludCell1xLijevoluCell5 As Cell = tblrowluRalevo.Cells(2)
        Dim tbludparagr11library5llluCell As Paragraph = tbludCell1xLijevoluCell5.AddParagraph("DATUM")
        tbludCell1xLijevoluCell5.Borders.Left.Width = 1
        tbludparagr11library5llluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCell6 As Cell = tblrowluRalevo.Cells(3)
        Dim tbludparagr11library6llluCell As Paragraph = tbludCell1xLijevoluCell6.AddParagraph("NAZIV - ime i prezime i sjedište/prebivalište ili uobičajeno boravište")
        tbludCell1xLijevoluCell6.Borders.Left.Width = 1
        Dim tbludCell1xLijevoluCell7 As Cell = tblrowluRalevo.Cells(4)
        Dim tbludparagr11library7llluCell As Paragraph = tbludCell1xLijevoluCell7.AddParagraph("MB/JMBG" & ControlChars.NewLine & "(porezni broj)")
        tbludCell1xLijevoluCell7.Borders.Left.Width = 1
        tbludparagr11library7llluCell.Format.Alignment = ParagraphAlignment.Center

        Dim tbludCell1xLijevoluCell8 As Cell = tblrowluRalevo.Cells(5)
        Dim tbludparagr11library8llluCell As Paragraph = tbludCell1xLijevoluCell8.AddParagraph("POREZNA OSNOVICA")
        tbludCell1xLijevoluCell8.Borders.Left.Width = 1
        tbludparagr11library8llluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCelleIT As Cell = tblrowluRalevo.Cells(8)
        Dim tbludparagr11libraryeITllluCell As Paragraph = tbludCell1xLijevoluCelleIT.AddParagraph("UKUPNI IZNOS RAČUNA S POREZOM")
        tbludCell1xLijevoluCelleIT.Borders.Left.Width = 1
        tbludparagr11libraryeITllluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevolueIT As Cell = tblrowluRalevo.Cells(9)
        Dim tbludparagr11libraryeITeITeITllluCell As Paragraph = tbludCell1xLijevolueIT.AddParagraph("UKUPNO")
        tbludCell1xLijevolueIT.Borders.Left.Width = 1
        tbludparagr11libraryeITeITeITllluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCelleIT2 As Cell = tblrowluRalevo.Cells(10)
        Dim tbludparagr11libraryeIT2llluCell As Paragraph = tbludCell1xLijevoluCelleIT2.AddParagraph("10%")
        tbludCell1xLijevoluCelleIT2.Borders.Left.Width = 1
        tbludparagr11libraryeIT2llluCell.Format.Alignment = ParagraphAlignment.Center

        ' The rate label over columns 13 and 14 follows ImaVisePdva. The Select covers every value
        ' ImaVisePdva is given above, so the paragraph is always assigned before it is aligned.
        Dim tbludCell1xLijevoluCelleIT3 As Cell = tblrowluRalevo.Cells(12)
        Dim tbludparagr11libraryeIT3llluCell As Paragraph
        Select Case ImaVisePdva
            Case 0
                tbludparagr11libraryeIT3llluCell = tbludCell1xLijevoluCelleIT3.AddParagraph("22%")
            Case 1
                tbludparagr11libraryeIT3llluCell = tbludCell1xLijevoluCelleIT3.AddParagraph("23%")
            Case 2
                tbludparagr11libraryeIT3llluCell = tbludCell1xLijevoluCelleIT3.AddParagraph("22% - 23%")
            Case 3
                ' With no 22 or 23 bases in range, the label is taken from the range against a
                ' fixed cutoff date. Both ends before it give 22%, a range crossing it gives "22%
                ' - 23%", and a start on or after it gives 23%.
                If _DatumOd < New Date(2009, 8, 1) Then
                    If _datumDo < New Date(2009, 8, 1) Then
                        tbludparagr11libraryeIT3llluCell = tbludCell1xLijevoluCelleIT3.AddParagraph("22%")
                    Else
                        tbludparagr11libraryeIT3llluCell = tbludCell1xLijevoluCelleIT3.AddParagraph("22% - 23%")
                    End If
                Else
                    tbludparagr11libraryeIT3llluCell = tbludCell1xLijevoluCelleIT3.AddParagraph("23%")
                End If
        End Select
        tbludCell1xLijevoluCelleIT3.Borders.Left.Width = 1
        tbludparagr11libraryeIT3llluCell.Format.Alignment = ParagraphAlignment.Center

        ' Third header row: the sub-labels under the base group (0%, 10% and the rate label) and
        ' the can-deduct and cannot-deduct pairs under both tax groups.
        tblrowluRalevo = tbluRalevo.AddRow
        tblrowluRalevo.Format.Font = FontMaliCrni.Clone
        tblrowluRalevo.VerticalAlignment = VerticalAlignment.Center
        Dim tbludCell1xLijevoluCell9 As Cell = tblrowluRalevo.Cells(5)
        Dim tbludparagr11library9llluCell As Paragraph = tbludCell1xLijevoluCell9.AddParagraph("0%")
        tbludCell1xLijevoluCell9.Borders.Left.Width = 1
        tbludparagr11library9llluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCell9a As Cell = tblrowluRalevo.Cells(6)
        Dim tbludparagr11library9allluCell As Paragraph = tbludCell1xLijevoluCell9a.AddParagraph("10%")
        tbludCell1xLijevoluCell9a.Borders.Left.Width = 1
        tbludparagr11library9allluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCell9b As Cell = tblrowluRalevo.Cells(7)
        Dim tbludparagr11library9bllluCell As Paragraph
        Select Case ImaVisePdva
            Case 0
                tbludparagr11library9bllluCell = tbludCell1xLijevoluCell9b.AddParagraph("22%")
            Case 1
                tbludparagr11library9bllluCell = tbludCell1xLijevoluCell9b.AddParagraph("23%")
            Case 2
                tbludparagr11library9bllluCell = tbludCell1xLijevoluCell9b.AddParagraph("22% - 23%")
            Case 3
                If _DatumOd < New Date(2009, 8, 1) Then
                    If _datumDo < New Date(2009, 8, 1) Then
                        tbludparagr11library9bllluCell = tbludCell1xLijevoluCell9b.AddParagraph("22%")
                    Else
                        tbludparagr11library9bllluCell = tbludCell1xLijevoluCell9b.AddParagraph("22% - 23%")
                    End If
                Else
                    tbludparagr11library9bllluCell = tbludCell1xLijevoluCell9b.AddParagraph("23%")
                End If
        End Select
        tbludCell1xLijevoluCell9b.Borders.Left.Width = 1
        tbludparagr11library9bllluCell.Format.Alignment = ParagraphAlignment.Center

        Dim tbludCell1xLijevoluCell9c As Cell = tblrowluRalevo.Cells(10)
        Dim tbludparagr11library9cllluCell As Paragraph = tbludCell1xLijevoluCell9c.AddParagraph("MOŽE SE ODBITI")
        tbludCell1xLijevoluCell9c.Borders.Left.Width = 1
        tbludparagr11library9cllluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCell9d As Cell = tblrowluRalevo.Cells(11)
        Dim tbludparagr11library9dllluCell As Paragraph = tbludCell1xLijevoluCell9d.AddParagraph("NE MOŽE SE ODBITI")
        tbludCell1xLijevoluCell9d.Borders.Left.Width = 1
        tbludparagr11library9dllluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCell9e As Cell = tblrowluRalevo.Cells(12)
        Dim tbludparagr11library9ellluCell As Paragraph = tbludCell1xLijevoluCell9e.AddParagraph("MOŽE SE ODBITI")
        tbludCell1xLijevoluCell9e.Borders.Left.Width = 1
        tbludparagr11library9ellluCell.Format.Alignment = ParagraphAlignment.Center
        Dim tbludCell1xLijevoluCell9f As Cell = tblrowluRalevo.Cells(13)
        Dim tbludparagr11library9fllluCell As Paragraph = tbludCell1xLijevoluCell9f.AddParagraph("NE MOŽE SE ODBITI")
        tbludCell1xLijevoluCell9f.Borders.Left.Width = 1
        tbludparagr11library9fllluCell.Format.Alignment = ParagraphAlignment.Center

        'Brojevi kolona
        tblrowluRalevo = tbluRalevo.AddRow
        tblrowluRalevo.VerticalAlignment = VerticalAlignment.Center
        tblrowluRalevo.Format.Font = FontMaliCrni.Clone
        Dim CellCount As Integer
        For CellCount = 0 To 13
            If CellCount = 9 Then
                Dim tbludCell1xGOR55lluCell As Cell = tblrowluRalevo.Cells(CellCount)
                Dim tbludparagr11library9qfllluCell As Paragraph = tbludCell1xGOR55lluCell.AddParagraph("10" & ControlChars.NewLine)
                tbludparagr11library9qfllluCell.AddFormattedText("(11+12+13+14)").Superscript = True
                tbludCell1xGOR55lluCell.Borders.Left.Width = 1
                tbludparagr11library9qfllluCell.Format.Alignment = ParagraphAlignment.Center
            Else
                Dim tbludCell1xGOR55lluCell As Cell = tblrowluRalevo.Cells(CellCount)
                Dim tbludparagr11library9qfllluCell As Paragraph = tbludCell1xGOR55lluCell.AddParagraph((CellCount + 1).ToString)
                tbludCell1xGOR55lluCell.Borders.Left.Width = 1
                tbludparagr11library9qfllluCell.Format.Alignment = ParagraphAlignment.Center
            End If
        Next

        ' Merges build the three-level header. Rbr. spans rows 0 to 2, RAČUN spans columns 1–2,
        ' DOBAVLJAČ spans 3–8 and PRETPOREZ spans 9–13. In row 1, cells 1–4, 8 and 9 extend down
        ' into row 2, the base label spans 5–7, and each rate pair spans two columns.
        tblrowluRalevo = tbluRalevo.Rows.Item(0)
        tblrowluRalevo.Cells(0).MergeDown = 2
        tblrowluRalevo.Cells(1).MergeRight = 1
        tblrowluRalevo.Cells(3).MergeRight = 5
        tblrowluRalevo.Cells(9).MergeRight = 4

        tblrowluRalevo = tbluRalevo.Rows.Item(1)
        tblrowluRalevo.Cells(1).MergeDown = 1
        tblrowluRalevo.Cells(2).MergeDown = 1
        tblrowluRalevo.Cells(3).MergeDown = 1
        tblrowluRalevo.Cells(4).MergeDown = 1
        tblrowluRalevo.Cells(5).MergeRight = 2
        tblrowluRalevo.Cells(8).MergeDown = 1
        tblrowluRalevo.Cells(9).MergeDown = 1
        tblrowluRalevo.Cells(10).MergeRight = 1
        tblrowluRalevo.Cells(12).MergeRight = 1

        ' Applied while only the four header rows exist, so the range covers just the header
        ' block.
        tbluRalevo.SetEdge(0, 0, tbluRalevo.Columns.Count, tbluRalevo.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)
        ' From midnight of the start day up to, not including, midnight after the end day, the
        ' same bound the carry-over stops at. Sorting by Datum sets the printed order.
        Dim _Uracuni() As DataRow = kPrintanje.Tablica.Select("Datum >= " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(_datumDo.AddDays(1), False, True), "Datum")
        ' The carry-over row is written only when i = 0. An empty selection therefore produces no
        ' carry-over row, and the table goes straight to the two totals rows.
        For i As Integer = 0 To _Uracuni.Length - 1
            tblrowluRalevo = tbluRalevo.AddRow
            tblrowluRalevo.Format.Font = FontMaliCrni.Clone
            Dim tbludLeftCell7xGOR53 As Cell

            If i = 0 Then
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(0)
                Dim tbludparagr39xGOR As Paragraph = tbludLeftCell7xGOR53.AddParagraph("Donos iz prethodnog razdoblja")
                tbludparagr39xGOR.Format.Alignment = ParagraphAlignment.Right
                ' The carry-over row shows the opening balances. Column 12 holds the Placeno = 1
                ' tax and column 13 the Placeno below 1 tax, with 22 and 23 combined.
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(5)
                Dim tbludparagr39xGOR1 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Osnovica0Do, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(6)
                Dim tbludparagr39xGOR2 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Osnovica10Do, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(7)
                Dim tbludparagr39xGOR3 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Osnovica22Do, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(8)
                Dim tbludparagr39xGOR4 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_SveukupnoDo, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(9)
                Dim tbludparagr39xGOR5 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_PorezUkupnoDo, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(10)
                Dim tbludparagr39xGOR22 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_porez10Da, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(11)
                Dim tbludparagr39xGOR23 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_porez10ne, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(12)
                Dim tbludparagr39xGOR35 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_porezKupto23, 2, , , ))
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(13)
                Dim tbludparagr39xGOR45 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_porezdo23, 2, , , ))
                ' Cells 0 to 4 are merged so the label can run across the text columns.
                tblrowluRalevo.Cells(0).MergeRight = 4

                If _Uracuni.Length <= 0 Then
                    Exit For
                Else
                    ' After the carry-over, a fresh row is added, so the first invoice gets its
                    ' own row like the others.
                    tblrowluRalevo = tbluRalevo.AddRow
                    tblrowluRalevo.Format.Font = FontMaliCrni.Clone
                End If

            End If
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(0)
            Dim tbludparagr38xGOR As Paragraph = tbludLeftCell7xGOR53.AddParagraph(_Uracuni(i)("rbr").ToString)
            tbludparagr38xGOR.Format.Alignment = ParagraphAlignment.Right
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(1)
            Dim tbludparagr38xGOR1 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(_Uracuni(i)("Broj").ToString)
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(2)
            Dim tbludparagr38xGOR2 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(Format(_Uracuni(i)("Datum"), "dd.MM.yyyy"))
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(3)
            Dim tbludparagr38xGOR3 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(_Uracuni(i)("Partner").ToString)
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(4)
            ' A null in any optional field leaves its cell empty and adds nothing to the running
            ' totals.
            If Not _Uracuni(i)("Maticni").Equals(DBNull.Value) Then
                Dim tbludparagr38xGOR4 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(_Uracuni(i)("Maticni").ToString)

            End If
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(5)
            If Not _Uracuni(i)("Osnovica0").Equals(DBNull.Value) Then
                Dim tbludparagr38xGOR5 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Osnovica0"), 2, , , ))
                _Osnovica0Do += CDec(_Uracuni(i)("Osnovica0"))
            End If
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(6)
            If Not _Uracuni(i)("Osnovica10").Equals(DBNull.Value) Then
                Dim tbludparagr38xGOR6 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Osnovica10"), 2, , , ))
                _Osnovica10Do += CDec(_Uracuni(i)("Osnovica10"))
            End If
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(7)

            ' Column 8 follows ImaVisePdva. With 0 it shows only Osnovica22 and with 1 only
            ' Osnovica23. With 2 it prefixes the rate and prefers 23 when both are set. With 3
            ' nothing is printed or added. Whatever is printed is also added to the combined base
            ' total.
            Select Case ImaVisePdva
                Case 0
                    If Not _Uracuni(i)("Osnovica22").Equals(DBNull.Value) Then
                        Dim tbludparagr38xGOR22 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Osnovica22"), 2, , , ))
                        _Osnovica22Do += CDec(_Uracuni(i)("Osnovica22"))
                    End If
                Case 1
                    If Not _Uracuni(i)("Osnovica23").Equals(DBNull.Value) Then
                        Dim tbludparagr38xGOR22 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Osnovica23"), 2, , , ))
                        _Osnovica22Do += CDec(_Uracuni(i)("Osnovica23"))
                    End If
                Case 2
                    If Not _Uracuni(i)("Osnovica23").Equals(DBNull.Value) Then
                        Dim tbludparagr38xGOR22 As Paragraph = tbludLeftCell7xGOR53.AddParagraph("(23%) " & FormatNumber(_Uracuni(i)("Osnovica23"), 2, , , ))
                        _Osnovica22Do += CDec(_Uracuni(i)("Osnovica23"))
                    ElseIf Not _Uracuni(i)("Osnovica22").Equals(DBNull.Value) Then
                        Dim tbludparagr38xGOR22 As Paragraph = tbludLeftCell7xGOR53.AddParagraph("(22%) " & FormatNumber(_Uracuni(i)("Osnovica22"), 2, , , ))
                        _Osnovica22Do += CDec(_Uracuni(i)("Osnovica22"))
                    End If
            End Select

            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(8)
            If Not _Uracuni(i)("Sveukupno").Equals(DBNull.Value) Then
                Dim tbludparagr38xGOR4 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Sveukupno"), 2, , , ))
                _SveukupnoDo += CDec(_Uracuni(i)("Sveukupno"))
            End If
            tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(9)
            If Not _Uracuni(i)("PorezUkupno").Equals(DBNull.Value) Then
                Dim tbludparagr38xGOR5 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("PorezUkupno"), 2, , , ))
                _PorezUkupnoDo += CDec(_Uracuni(i)("PorezUkupno"))
            End If

            ' Placeno is read with CInt, so each selected row needs a non-null value there. A
            ' value of 1 puts the 10% tax under can-deduct (column 11); any other value puts it
            ' under cannot-deduct (column 12).
            If CInt(_Uracuni(i)("Placeno")) = 1 Then
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(10)
                If Not _Uracuni(i)("Porez10").Equals(DBNull.Value) Then
                    Dim tbludparagr38xGOR22 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Porez10"), 2, , , ))
                    _porez10Da += CDec(_Uracuni(i)("Porez10"))
                End If

            Else
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(11)

                If Not _Uracuni(i)("Porez10").Equals(DBNull.Value) Then
                    Dim tbludparagr38xGOR23 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Porez10"), 2, , , ))
                    _porez10ne += CDec(_Uracuni(i)("Porez10"))
                End If
            End If

            ' The 22/23 tax follows the same Placeno split into columns 13 and 14 and the same
            ' ImaVisePdva choice as the base. Continue For on a missing value ends the row, but
            ' these blocks are the last work in the body, so the only effect is that nothing is
            ' printed or added.
            If CInt(_Uracuni(i)("Placeno")) = 1 Then
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(12)
                Select Case ImaVisePdva
                    Case 0
                        If Not _Uracuni(i)("Porez22").Equals(DBNull.Value) Then
                            Dim tbludparagr38xGOR35 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Porez22"), 2, , , ))
                            _porezKupto23 += CDec(_Uracuni(i)("Porez22"))
                        Else
                            Continue For
                        End If
                    Case 1
                        If Not _Uracuni(i)("Porez23").Equals(DBNull.Value) Then
                            Dim tbludparagr38xGOR35 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Porez23"), 2, , , ))
                            _porezKupto23 += CDec(_Uracuni(i)("Porez23"))
                        Else
                            Continue For
                        End If
                    Case 2
                        If Not _Uracuni(i)("Porez23").Equals(DBNull.Value) Then
                            Dim tbludparagr38xGOR35 As Paragraph = tbludLeftCell7xGOR53.AddParagraph("(23%) " & FormatNumber(_Uracuni(i)("Porez23"), 2, , , ))
                            _porezKupto23 += CDec(_Uracuni(i)("Porez23"))
                        ElseIf Not _Uracuni(i)("Porez22").Equals(DBNull.Value) Then
                            Dim tbludparagr38xGOR35 As Paragraph = tbludLeftCell7xGOR53.AddParagraph("(22%) " & FormatNumber(_Uracuni(i)("Porez22"), 2, , , ))
                            _porezKupto23 += CDec(_Uracuni(i)("Porez22"))
                        Else
                            Continue For
                        End If
                End Select
            Else
                tbludLeftCell7xGOR53 = tblrowluRalevo.Cells(13)
                Select Case ImaVisePdva
                    Case 0
                        If Not _Uracuni(i)("Porez22").Equals((DBNull.Value)) Then
                            Dim tbludparagr38xGOR45 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Porez22"), 2, , , ))
                            _porezdo23 += CDec(_Uracuni(i)("Porez22"))
                        Else
                            Continue For
                        End If
                    Case 1
                        If Not _Uracuni(i)("Porez23").Equals((DBNull.Value)) Then
                            Dim tbludparagr38xGOR45 As Paragraph = tbludLeftCell7xGOR53.AddParagraph(FormatNumber(_Uracuni(i)("Porez23"), 2, , , ))
                            _porezdo23 += CDec(_Uracuni(i)("Porez23"))
                        Else
                            Continue For
                        End If
                    Case 2
                        If Not _Uracuni(i)("Porez23").Equals((DBNull.Value)) Then
                            Dim tbludparagr38xGOR45 As Paragraph = tbludLeftCell7xGOR53.AddParagraph("(23%) " & FormatNumber(_Uracuni(i)("Porez23"), 2, , , ))
                            _porezdo23 += CDec(_Uracuni(i)("Porez23"))
                        ElseIf Not _Uracuni(i)("Porez22").Equals((DBNull.Value)) Then
                            Dim tbludparagr38xGOR45 As Paragraph = tbludLeftCell7xGOR53.AddParagraph("(22%) " & FormatNumber(_Uracuni(i)("Porez22"), 2, , , ))
                            _porezdo23 += CDec(_Uracuni(i)("Porez22"))
                        Else
                            Continue For
                        End If
                End Select
            End If
        Next
        ' Because every running total started at its opening balance, this UKUPNO row shows
        ' carry-over plus period. Example: an opening 10% base of 1,000.00 and rows of 200.00 and
        ' 300.00 print 1,500.00.
        tblrowluRalevo = tbluRalevo.AddRow
        tblrowluRalevo.Format.Font = FontMaliCrniBold.Clone
        Dim tbludCell7xGOR53 As Cell = tblrowluRalevo.Cells(0)
        Dim tbludparagr57xGOR As Paragraph = tbludCell7xGOR53.AddParagraph("UKUPNO")
        tbludparagr57xGOR.Format.Alignment = ParagraphAlignment.Right
        tbludCell7xGOR53 = tblrowluRalevo.Cells(5)
        Dim tbludparagr57xGOR1 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_Osnovica0Do, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(6)
        Dim tbludparagr57xGOR2 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_Osnovica10Do, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(7)
        Dim tbludparagr57xGOR3 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_Osnovica22Do, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(8)
        Dim tbludparagr57xGOR4 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_SveukupnoDo, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(9)
        Dim tbludparagr57xGOR5 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_PorezUkupnoDo, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(10)
        Dim tbludparagr57xGOR22 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_porez10Da, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(11)
        Dim tbludparagr57xGOR23 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_porez10ne, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(12)
        Dim tbludparagr57xGOR35 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_porezKupto23, 2, , , ))
        tbludCell7xGOR53 = tblrowluRalevo.Cells(13)
        Dim tbludparagr57xGOR45 As Paragraph = tbludCell7xGOR53.AddParagraph(FormatNumber(_porezdo23, 2, , , ))
        tblrowluRalevo.Cells(0).MergeRight = 4

        'ukupno za razdoblje
        tblrowluRalevo = tbluRalevo.AddRow
        tblrowluRalevo.Format.Font = FontMaliCrniBold.Clone
        Dim _leftcell As Cell = tblrowluRalevo.Cells(0)
        Dim pcellllll As Paragraph = _leftcell.AddParagraph("UKUPNO ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
        pcellllll.Format.Alignment = ParagraphAlignment.Right
        _leftcell = tblrowluRalevo.Cells(5)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_Osnovica0Do - _Osnovica0Pocetno, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(6)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_Osnovica10Do - _Osnovica10Pocetno, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(7)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_Osnovica22Do - _Osnovica22Pocetno, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(8)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_SveukupnoDo - _SveukupnoPocetno, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(9)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_PorezUkupnoDo - _PorezUkupnoPocetno, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(10)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_porez10Da - _porez10DaPocetno, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(11)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_porez10ne - _porez10nePocetno, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(12)
        ' The two tax columns use the snapshots taken right after their 22 and 23 parts were
        ' combined.
        pcellllll = _leftcell.AddParagraph(FormatNumber(_porezKupto23 - _porezKupto22, 2, , , ))
        _leftcell = tblrowluRalevo.Cells(13)
        pcellllll = _leftcell.AddParagraph(FormatNumber(_porezdo23 - _porezdo22, 2, , , ))
        tblrowluRalevo.Cells(0).MergeRight = 4
        ' The box is drawn at weight 1, then the inner lines at 0.5. Finally the line under the
        ' first header row is set back to 1. The order matters because each call restyles the
        ' edges it covers.
        tbluRalevo.SetEdge(0, 0, tbluRalevo.Columns.Count, tbluRalevo.Rows.Count, Edge.Box, BorderStyle.Single, 1)
        tbluRalevo.SetEdge(0, 0, tbluRalevo.Columns.Count, tbluRalevo.Rows.Count, Edge.Horizontal Or Edge.Vertical, BorderStyle.Single, 0.5)
        tbluRalevo.SetEdge(0, 0, tbluRalevo.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)

        Try
            ' Any existing file is removed before rendering. If it cannot be deleted, for example
            ' because it is open, the Catch shows the message and returns False.
            If File.Exists(_filename) Then
                File.Delete(_filename)
            End If
            ' PdfDocumentRenderer(True) renders with Unicode text, then saves to the path. The RTF
            ' renderer writes the file directly.
            If file_format = 0 Then
                Dim renderer1 As New PdfDocumentRenderer(True) With {.Document = document}
                renderer1.RenderDocument()
                renderer1.Save(_filename)
            Else
                Dim renderer As New RtfDocumentRenderer()
                renderer.Render(document, _filename, Nothing)
            End If

            ' Runs only after a successful save, so OtvoriDatoteku always receives a file that has
            ' just been written.
            OtvoriDatoteku(_filename)
            ExportURA = True
        Catch ex As System.Exception
            MsgBox(ex.Message)
            ExportURA = False
        End Try
    End Function

End Class
