' Builds the I-RA ledger of issued invoices as a MigraDoc document, using the invoice and
' line-item tables held by a Printanje object, then writes it to a PDF or RTF file. The printer
' settings supply the page size, orientation and margins. Every column width is derived from one
' base width, which comes from the usable page width and the number of positive tax rates.
' Year-to-date carry-over totals are computed first, grow as each invoice row is written, and are
' snapshotted beforehand, so the closing rows can show both cumulative and period-only sums.
' DefinirajURAIRA and OstaloHeader work on the same document before the table is built.
Imports MigraDoc
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports Tipovi.Tipovi
Imports System.Security.Cryptography
Imports MigraDoc.Rendering.Printing
Imports System.IO
Imports Serilog


Partial Public Class Exporter
	Implements IDisposable


    ''' <summary>
    ''' Returns True only after the file has been rendered and OtvoriDatoteku has returned. Any
    ''' exception in that final step shows its message and returns False, while exceptions raised
    ''' while building the document are not caught and reach the caller. file_format 0 means PDF and
    ''' any other value means RTF. _sustav 0, 1 or 2 picks the system label. _Margine prefers
    ''' document margins over the printer's hard margins. _Header prefers OstaloHeader over a small
    ''' corner text frame. m_DatumIzradeRacuna changes only the date column caption.
    ''' </summary>
    Public Function ExportIRA(ByVal _filename As String, ByVal file_format As Integer, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _sustav As Integer, ByVal _Margine As Boolean, ByVal _Header As Boolean, ByVal _Naziv As Boolean, ByVal _PostavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal kPrintanje As Printanje, ByVal m_DatumIzradeRacuna As Boolean) As Boolean

        Dim Dokument As New Document
        Dokument.Info.Author = "inFarkturiranje"
        Dokument.Info.Comment = "inFarkturiranje 1.0" + vbNewLine + "http://www.invoice-maker.example"

        ' Orientation is copied from the printer's default page settings. Further down it also
        ' decides which page dimension is treated as the usable width and how many tabs follow the
        ' title.
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            Dokument.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            Dokument.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' One-centimetre placeholders; GetPageSize overwrites both with the real dimensions of the
        ' chosen format.
        Dim PageHeight As Unit = Unit.FromCentimeter(1)
        Dim PageWidth As Unit = Unit.FromCentimeter(1)


        ' Maps the printer's paper kind onto a MigraDoc page format, grouping rotated, transverse,
        ' extra, plus and small variants with their base size. Kinds with an empty case, or not
        ' listed, keep the PageFormat the document already had.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind

            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Extra, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Plus, Drawing.Printing.PaperKind.A4Rotated, Drawing.Printing.PaperKind.A4Transverse
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Drawing.Printing.PaperKind.A2
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3ExtraTransverse, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3Rotated, Drawing.Printing.PaperKind.A3Transverse
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Extra, Drawing.Printing.PaperKind.A5Rotated, Drawing.Printing.PaperKind.A5Transverse
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Extra, Drawing.Printing.PaperKind.B5JisRotated, Drawing.Printing.PaperKind.B5Transverse
                Dokument.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger
                Dokument.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra
                Dokument.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterExtra, Drawing.Printing.PaperKind.LetterPlus, Drawing.Printing.PaperKind.LetterRotated, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterExtraTransverse, Drawing.Printing.PaperKind.LetterTransverse
                Dokument.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17
                Dokument.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case Drawing.Printing.PaperKind.Tabloid
            Case Drawing.Printing.PaperKind.TabloidExtra
            Case Drawing.Printing.PaperKind.Statement
            Case Drawing.Printing.PaperKind.Executive
            Case Drawing.Printing.PaperKind.B4
            Case Drawing.Printing.PaperKind.Folio
            Case Drawing.Printing.PaperKind.Quarto
            Case Drawing.Printing.PaperKind.Standard10x14
            Case Drawing.Printing.PaperKind.APlus, Drawing.Printing.PaperKind.B4JisRotated, Drawing.Printing.PaperKind.BPlus, Drawing.Printing.PaperKind.JapaneseDoublePostcard, Drawing.Printing.PaperKind.JapaneseDoublePostcardRotated, Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber4, Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber2, Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber3, Drawing.Printing.PaperKind.JapanesePostcardRotated

        End Select

        ' GetPageSize gives the format's portrait width and height, so in landscape PageHeight is
        ' the side that runs across the page. The two assignments below pin these sizes on the
        ' default page setup.
        Dokument.DefaultPageSetup.GetPageSize(Dokument.DefaultPageSetup.PageFormat, PageWidth, PageHeight)

        Dokument.DefaultPageSetup.PageHeight = PageHeight
        Dokument.DefaultPageSetup.PageWidth = PageWidth


        ' The large font comes from the invoice template's header font and header colour. The
        ' small and medium fonts come from the operator's report fonts in black. The smaller font
        ' comes from the template's footer font and footer colour.
        Dim FakturaFontVelika As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        FakturaFontVelika.Bold = bPredlozakFaktura.FakturaFontV.Bold
        FakturaFontVelika.Underline = CType(bPredlozakFaktura.FakturaFontV.Underline, Underline)
        FakturaFontVelika.Italic = bPredlozakFaktura.FakturaFontV.Italic
        FakturaFontVelika.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim FakturaFontSitni As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        FakturaFontSitni.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        FakturaFontSitni.Underline = CType(bOpcijeOperater.IzvjestajFontV.Underline, Underline)
        FakturaFontSitni.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        FakturaFontSitni.Color = MigraDoc.DocumentObjectModel.Colors.Black

        Dim FakturaFontSrednji As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        FakturaFontSrednji.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        FakturaFontSrednji.Underline = CType(bOpcijeOperater.IzvjestajFontM.Underline, Underline)
        FakturaFontSrednji.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        FakturaFontSrednji.Color = MigraDoc.DocumentObjectModel.Colors.Black

        ' Same as FakturaFontSrednji but always bold; used for the first header row and both
        ' closing total rows.
        Dim FakturaFontSrednji1 As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        FakturaFontSrednji1.Bold = True
        FakturaFontSrednji1.Underline = CType(bOpcijeOperater.IzvjestajFontM.Underline, Underline)
        FakturaFontSrednji1.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        FakturaFontSrednji1.Color = MigraDoc.DocumentObjectModel.Colors.Black

        Dim FakturaFontManji As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FakturaFontManji.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FakturaFontManji.Underline = CType(bPredlozakFaktura.FakturaFontF.Underline, Underline)
        FakturaFontManji.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FakturaFontManji.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Called before any margins are read below, so any DefaultPageSetup margins it sets are
        ' the ones subtracted when _Margine is true.
        DefinirajURAIRA(Dokument, _PostavkePrintera, FakturaFontVelika, FakturaFontSrednji, FakturaFontManji)

        ' Holds the usable horizontal extent in millimetres; every column width is derived from
        ' it.
        Dim PrintableHeight As Double

        ' In landscape the across-page side is PageHeight, in portrait PageWidth. With _Margine
        ' the document's left and right margins are subtracted; otherwise twice the printer's hard
        ' margin, which PrinterSettings gives in hundredths of an inch. Example: portrait A4 is
        ' 210 mm wide, and HardMarginX 25 gives 25 × 2 / 100 = 0.5 in = 12.7 mm, so
        ' PrintableHeight = 197.3 mm.
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            If _Margine Then
                PrintableHeight = PageHeight.Millimeter - (Dokument.DefaultPageSetup.RightMargin.Millimeter + Dokument.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                PrintableHeight = PageHeight.Millimeter - MigraDoc.DocumentObjectModel.Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginY * 2 / 100).Millimeter
            End If

        Else
            If _Margine Then
                PrintableHeight = PageWidth.Millimeter - (Dokument.DefaultPageSetup.RightMargin.Millimeter + Dokument.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                PrintableHeight = PageWidth.Millimeter - MigraDoc.DocumentObjectModel.Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX * 2 / 100).Millimeter
            End If

        End If


        ' Per-rate accumulators keyed by the rate row's ID. rateUkupno collects sums of Osnovica
        ' and OsnovicaUkupno collects sums of Porez, each starting at the carry-over before
        ' _DatumOd. The Prethodno copies keep those starting values so the period row can subtract
        ' them.
        Dim rateUkupno As New Hashtable
        Dim OsnovicaUkupno As New Hashtable
        Dim rateUkupnoPrethodno As New Hashtable
        Dim OsnovicaUkupnoPrethodno As New Hashtable

        ' Carry-over window: Datum must be on or after 1 January of _DatumOd's year and before the
        ' start day itself.
        Dim _initdate As New DateTime(_DatumOd.Year, 1, 1, 0, 0, 0)
        Dim IznosDonosRacuni, iznosdonosOsn, IznosDonosRacuniPrethodno, iznosdonosOsnPrethodno As Decimal
        ' DataTable.Compute returns DBNull when no row matches, and converting that to Decimal
        ' throws. The Catch turns that case, or any failure of the filter expression, into a zero
        ' carry-over.
        Try

            IznosDonosRacuni = CType(kPrintanje.Tablica.Compute("SUM(IznosUkupno)", "Datum >= " & Vratidatum(_initdate, True, True) & " AND Datum < " & Vratidatum(New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND IznosUkupno IS NOT NULL"), Decimal)
        Catch ex As Exception
            IznosDonosRacuni = 0
        End Try

        ' Snapshot taken before the row loop adds invoice amounts; the period total row prints the
        ' difference.
        IznosDonosRacuniPrethodno = IznosDonosRacuni

        Try
            ' Carry-over of line-item Osnovica at a zero rate, which feeds the "not subject to
            ' tax" column.
            iznosdonosOsn = CType(kPrintanje.TablicaArtikli.Compute("SUM(Osnovica)", "Datum >= " & Vratidatum(_initdate, True, True) & " AND Datum < " & Vratidatum(New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Stopa =0"), Decimal)
        Catch ex As Exception
            iznosdonosOsn = 0
        End Try

        iznosdonosOsnPrethodno = iznosdonosOsn

        ' Positive rates sorted ascending by Stopa. This order fixes the left-to-right order of
        ' the rate column pairs, and the header repeats the same selection, so captions and values
        ' line up. Each ID must be unique, because Hashtable.Add throws on a repeated key.
        Dim rate() As DataRow = kPrintanje.TablicaArtikli1.Select("Stopa >0", "Stopa")

        For i = 0 To rate.Length - 1
            Try
                rateUkupno.Add(rate(i).Item("ID"), CType(kPrintanje.TablicaArtikli.Compute("SUM(Osnovica)", "Datum >= " & Vratidatum(_initdate, True, True) & " AND Datum < " & Vratidatum(New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND IDPorez =" + rate(i).Item("ID").ToString), Decimal))
            Catch ex As Exception
                ' Stores a boxed Integer zero; later reads convert it with CType to Decimal, so
                ' sums and formatting still work.
                rateUkupno.Add(rate(i).Item("ID"), 0)
            End Try


            rateUkupnoPrethodno.Add(rate(i).Item("ID"), CType(rateUkupno(rate(i).Item("ID")), Decimal))

            Try
                ' OsnovicaUkupno receives the Porez sum for the rate, which is printed in the
                ' right-hand column of the rate's pair.
                OsnovicaUkupno.Add(rate(i).Item("ID"), CType(kPrintanje.TablicaArtikli.Compute("SUM(Porez)", "Datum >= " & Vratidatum(_initdate, True, True) & " AND Datum < " & Vratidatum(New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND IDPorez =" + rate(i).Item("ID").ToString), Decimal))
            Catch ex As Exception
                OsnovicaUkupno.Add(rate(i).Item("ID"), 0)
            End Try

            OsnovicaUkupnoPrethodno.Add(rate(i).Item("ID"), CType(OsnovicaUkupno(rate(i).Item("ID")), Decimal))

        Next

        ' Counts the same positive-rate rows as rate, giving the number of two-column groups the
        ' table adds.
        Dim BrojStopa As Integer = kPrintanje.TablicaArtikli1.Select("Stopa > 0").Length

        Dokument.Info.Title = "Knjiga izlaznih računa"
        Dokument.Info.Subject = "Knjiga izlaznih računa"
        Dokument.Info.Author = "inFarkturiranje"

        Dim Merenje As TextMeasurement
        ' Created with the medium font but switched to a clone of the large font before any
        ' measuring takes place.
        Merenje = New TextMeasurement(FakturaFontSrednji)

        Dim sirinacelije As Double

        ' Columns 0 to 4 take 0.5 + 1 + 1 + 2.5 + 1 base widths and columns 5 to 10 take six more,
        ' 12 in all, and each rate adds two. With rates the columns therefore fill the width
        ' exactly. Example: 197.3 mm with two rates gives 197.3 / 16 ≈ 12.33 mm. Without positive
        ' rates the divisor is 14, so the table covers 12/14 of the width.
        If BrojStopa > 0 Then sirinacelije = PrintableHeight / (12 + BrojStopa * 2) Else sirinacelije = PrintableHeight / 14

        ' Cumulative left edges of columns 0 to 5; the widths of columns 0 to 4 are the
        ' differences between consecutive positions.
        Dim pozicija0 As Double = 0
        Dim pozicija1 As Double = pozicija0 + (sirinacelije / 2)
        Dim pozicija2 As Double = pozicija1 + (sirinacelije)
        Dim pozicija3 As Double = pozicija2 + (sirinacelije)
        Dim pozicija4 As Double = pozicija3 + (sirinacelije * 2.5)
        Dim pozicija5 As Double = pozicija4 + (sirinacelije)


        ' A clone keeps later font changes made through Merenje from reaching the shared large
        ' font.
        Merenje.Font = FakturaFontVelika.Clone
        Dim section As Section = Dokument.AddSection

        If _Header Then

            ' OstaloHeader draws the header and returns its lowest point in millimetres. That
            ' value becomes the top margin, so the body starts beneath the header.
            Dim MaxY As Double = OstaloHeader(section, Merenje, PrintableHeight)
            section.PageSetup.TopMargin = Unit.FromMillimeter(MaxY)

        Else

            ' Without the full header, a one-line text frame is pinned to the top right of the
            ' page and may overlap content (WrapStyle.Through). Its height is the measured height
            ' of a single letter in the large font.
            Dim footer As MigraDoc.DocumentObjectModel.Shapes.TextFrame
            footer = section.AddTextFrame
            footer.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Page
            footer.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
            footer.Top = MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Top
            footer.Left = MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right
            footer.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.Through

            Dim hoy As Drawing.SizeF
            hoy = Merenje.MeasureString("A", UnitType.Millimeter)

            footer.Height = Unit.FromMillimeter(hoy.Height)
            Dim oP As Paragraph = footer.AddParagraph()

            ' The frame's only content is a light-grey, right-aligned, superscript web link.
            oP.Format.Font.Color = MigraDoc.DocumentObjectModel.Colors.LightGray
            oP.Format.Alignment = ParagraphAlignment.Right

            Dim link As Hyperlink = oP.AddHyperlink("http://www.invoice-maker.example", HyperlinkType.Web)
            link.AddText("www.invoice-maker.example")
            link.Font.Superscript = True
            ' The top margin is fixed at one centimetre because nothing else reserves space above
            ' the body in this branch.
            section.PageSetup.TopMargin = Unit.FromCentimeter(1)

        End If

        ' The bottom margin always follows the printer's vertical hard margin, given in hundredths
        ' of an inch.
        section.PageSetup.BottomMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginY / 100)

        ' Uses the same hard margin that was subtracted when PrintableHeight was computed, so the
        ' columns fit between these margins.
        If Not _Margine Then
            section.PageSetup.LeftMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX / 100)
            section.PageSetup.RightMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX / 100)
        End If


        If _Naziv Then

            ' Company name and MB on the first line, full address and seat on the second.
            Dim NazivTvrtke As Paragraph = section.AddParagraph(bOpcijeTvrtka.NazivTvrtke + "    MB:" + bOpcijeTvrtka.MB + vbNewLine + bOpcijeTvrtka.DajPunuAdresu() + ", " + bOpcijeTvrtka.Sjediste)

        End If


        Dim thisReportTitle As Paragraph = section.AddParagraph("KNJIGA IZDANIH (IZLAZNIH) RAČUNA - ZA ISPORUKE DOBARA I USLUGA")
        ' Tabs push the superscript form label to the right; landscape adds two more because the
        ' line is wider.
        thisReportTitle.AddTab()
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            thisReportTitle.AddTab()
            thisReportTitle.AddTab()
        End If

        thisReportTitle.Format.SpaceBefore = Unit.FromCentimeter(1)
        thisReportTitle.Style = "Heading1"
        ' Heading1 provides the paragraph style, then a clone of the small font replaces its font.
        ' Cloning lets the colour and bold set next affect only this paragraph and not the shared
        ' FakturaFontSitni.
        thisReportTitle.Format.Font = FakturaFontSitni.Clone
        thisReportTitle.Format.Font.Color = MigraDoc.DocumentObjectModel.Colors.Black
        thisReportTitle.Format.Font.Bold = True
        ' KeepWithNext on the title and the following caption lines keeps them on the same page as
        ' the start of the table.
        thisReportTitle.Format.KeepWithNext = True

        Dim sf As FormattedText = thisReportTitle.AddFormattedText("OBRAZAC I-RA")
        sf.Superscript = True


        ' The first line states the accounting period from 1 January of the start year, matching
        ' the carry-over window; the second states the requested range alone.
        Dim mCompanyName As Paragraph = section.AddParagraph("ISPIS PO OBRAČUNSKOM PERIODU OD " + Format(New DateTime(_DatumOd.Year, 1, 1), "dd.MM.yyyy") + " DO " + Format(_datumDo, "dd.MM.yyyy"))
        mCompanyName.Format.Font = FakturaFontSrednji.Clone
        mCompanyName.Format.Alignment = ParagraphAlignment.Left
        mCompanyName.Format.KeepWithNext = True

        mCompanyName = section.AddParagraph("ZA RAZDOBLJE OD " + Format(_DatumOd, "dd.MM.yyyy") + " DO " + Format(_datumDo, "dd.MM.yyyy"))
        mCompanyName.Format.Font = FakturaFontSrednji.Clone
        mCompanyName.Format.Alignment = ParagraphAlignment.Left
        mCompanyName.Format.KeepWithNext = True

        Dim mCompanyName1 As String = "SUSTAV : "
        ' Values other than 0, 1 or 2 leave only the "SUSTAV : " prefix.
        Select Case _sustav
            Case 0
                mCompanyName1 = mCompanyName1 + "VELEPRODAJA"
            Case 1
                mCompanyName1 = mCompanyName1 + "MALOPRODAJA"
            Case 2
                mCompanyName1 = mCompanyName1 + "PRIMLJENI PREDUJMOVI"
        End Select

        mCompanyName = section.AddParagraph(mCompanyName1)
        mCompanyName.Format.Font = FakturaFontSrednji.Clone
        mCompanyName.Format.Alignment = ParagraphAlignment.Left
        mCompanyName.Format.KeepWithNext = True

        Dim table As Tables.Table = section.AddTable
        table.Style = "Table"

        ' Same selection and order as rate. rows keeps the rates until the invoice Select replaces
        ' it, so every header loop over rows must come before that point.
        Dim rows() As DataRow = kPrintanje.TablicaArtikli1.Select("Stopa >0", "Stopa")

        ' Columns 5 to 10 take one base width each and are right-aligned. The loop adds an
        ' Osnovica/Porez pair per rate, so rate k uses column 11 + 2k for its base and 12 + 2k for
        ' its tax.
        table.AddColumn(Unit.FromMillimeter(pozicija1 - pozicija0))
        table.AddColumn(Unit.FromMillimeter(pozicija2 - pozicija1))
        table.AddColumn(Unit.FromMillimeter(pozicija3 - pozicija2))
        table.AddColumn(Unit.FromMillimeter(pozicija4 - pozicija3))
        table.AddColumn(Unit.FromMillimeter(pozicija5 - pozicija4)).Format.Alignment = ParagraphAlignment.Right
        table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right
        table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right
        table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right
        table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right
        table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right
        table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right

        For i = 0 To rows.Length - 1
            table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right
            table.AddColumn(Unit.FromMillimeter(sirinacelije)).Format.Alignment = ParagraphAlignment.Right
        Next


        ' Prepare the header
        Dim row As MigraDoc.DocumentObjectModel.Tables.Row
        Dim cell As Cell
        Dim oPP As Paragraph

        ' Header row 0 holds the top-level captions. Cells 2, 4, 8 and 9 stay empty because the
        ' merges set at the end of the header make neighbouring cells span them.
        row = table.AddRow()
        row.Format.Font = FakturaFontSrednji1.Clone()
        row.VerticalAlignment = VerticalAlignment.Center

        cell = row.Cells(0)
        oPP = cell.AddParagraph(bTrenutniJezik.Rbr)
        oPP.Format.Font.Bold = True
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.VerticalAlignment = VerticalAlignment.Center
        cell.Borders.Left.Width = 1

        cell = row.Cells(1)
        oPP = cell.AddParagraph("RAČUN")
        oPP.Format.Font.Bold = True
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.VerticalAlignment = VerticalAlignment.Center
        cell.Borders.Left.Width = 1

        cell = row.Cells(3)
        oPP = cell.AddParagraph("KUPAC (PRIMATELJ DOBRA ILI USLUGE)")
        oPP.Format.Font.Bold = True
        cell.VerticalAlignment = VerticalAlignment.Center
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.Borders.Left.Width = 1

        cell = row.Cells(5)
        oPP = cell.AddParagraph("IZNOS (S POREZOM)")
        oPP.Format.Font.Bold = True
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.VerticalAlignment = VerticalAlignment.Center
        cell.Borders.Left.Width = 1

        cell = row.Cells(6)
        oPP = cell.AddParagraph("NE PODLIJEŽE OPOREZIVANJU")
        oPP.Format.Font.Bold = True
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.VerticalAlignment = VerticalAlignment.Center
        cell.Borders.Left.Width = 1

        cell = row.Cells(7)
        oPP = cell.AddParagraph("OSLOBOĐENO POREZA")
        oPP.Format.Font.Bold = True
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.VerticalAlignment = VerticalAlignment.Center
        cell.Borders.Left.Width = 1

        cell = row.Cells(10)
        oPP = cell.AddParagraph("0%")
        oPP.Format.Font.Bold = True
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.VerticalAlignment = VerticalAlignment.Center
        cell.Borders.Left.Width = 1

        ' The taxable caption is written only when a positive rate exists, because column 11 is
        ' created only in that case.
        If rows.Length > 0 Then
            cell = row.Cells(11)
            oPP = cell.AddParagraph("OPOREZIVO")
            oPP.Format.Font.Bold = True
            oPP.Format.Alignment = ParagraphAlignment.Center
            cell.VerticalAlignment = VerticalAlignment.Center
            cell.Borders.Left.Width = 1
        End If


        ' Header row 1 holds sub-captions, with each rate's percentage on every second column from
        ' 11.
        row = table.AddRow()
        row.Format.Font = FakturaFontSrednji.Clone()
        row.VerticalAlignment = VerticalAlignment.Center

        cell = row.Cells(1)
        oPP = cell.AddParagraph("BROJ")
        oPP.Format.Alignment = ParagraphAlignment.Center
        cell.Borders.Left.Width = 1

        cell = row.Cells(2)
        ' Only the caption changes; the value printed in this column is always the invoice's Datum
        ' field.
        If m_DatumIzradeRacuna Then
            oPP = cell.AddParagraph("DATUM")
        Else
            oPP = cell.AddParagraph("DATUM OTPREME")
        End If
        cell.Borders.Left.Width = 1
        oPP.Format.Alignment = ParagraphAlignment.Center

        cell = row.Cells(3)
        oPP = cell.AddParagraph("NAZIV - ime i prezime i sjedište/prebivalište ili uobičajeno boravište")
        cell.Borders.Left.Width = 1

        cell = row.Cells(4)
        oPP = cell.AddParagraph("OIB/MB" + vbNewLine + "(porezni broj)")
        cell.Borders.Left.Width = 1
        oPP.Format.Alignment = ParagraphAlignment.Center

        cell = row.Cells(7)
        oPP = cell.AddParagraph("IZVOZ")
        cell.Borders.Left.Width = 1
        oPP.Format.Alignment = ParagraphAlignment.Center

        cell = row.Cells(8)
        oPP = cell.AddParagraph("U TUZEMSTVU")
        cell.Borders.Left.Width = 1
        oPP.Format.Alignment = ParagraphAlignment.Center

        cell = row.Cells(9)
        oPP = cell.AddParagraph("OSTALO")
        cell.Borders.Left.Width = 1
        oPP.Format.Alignment = ParagraphAlignment.Center


        cell = row.Cells(10)
        oPP = cell.AddParagraph("VRIJEDNOST ISPORUKE")
        cell.Borders.Left.Width = 1
        oPP.Format.Alignment = ParagraphAlignment.Center

        Dim ColIndex As Integer = 11
        For j = 0 To rows.Length - 1
            cell = row.Cells(ColIndex)
            oPP = cell.AddParagraph(rows(j).Item("Stopa").ToString + "%")
            cell.Borders.Left.Width = 1
            oPP.Format.Alignment = ParagraphAlignment.Center
            ColIndex += 2
        Next
        cell.Borders.Left.Width = 1
        oPP.Format.Alignment = ParagraphAlignment.Center


        ' Header row 2 labels the two columns of each rate pair.
        row = table.AddRow()
        row.Format.Font = FakturaFontSrednji.Clone()
        row.VerticalAlignment = VerticalAlignment.Center

        ColIndex = 11
        For j = 0 To rows.Length - 1
            cell = row.Cells(ColIndex)
            oPP = cell.AddParagraph("Osnovica")
            cell.Borders.Left.Width = 1
            oPP.Format.Alignment = ParagraphAlignment.Center
            ColIndex += 1
            cell = row.Cells(ColIndex)
            oPP = cell.AddParagraph("Porez")
            cell.Borders.Left.Width = 1
            oPP.Format.Alignment = ParagraphAlignment.Center
            ColIndex += 1
        Next

        row = table.AddRow()
        row.VerticalAlignment = VerticalAlignment.Center
        row.Format.Font = FakturaFontSrednji.Clone()

        ' Header row 3 numbers the columns, with column k showing k + 1; with two rates the last
        ' pair is numbered 14 and 15.
        For j = 0 To 10
            cell = row.Cells(j)
            oPP = cell.AddParagraph((j + 1).ToString)
            cell.Borders.Left.Width = 1
            oPP.Format.Alignment = ParagraphAlignment.Center
        Next

        ColIndex = 11
        For j = 0 To rows.Length - 1
            cell = row.Cells(ColIndex)
            oPP = cell.AddParagraph((ColIndex + 1).ToString)
            cell.Borders.Left.Width = 1
            oPP.Format.Alignment = ParagraphAlignment.Center
            ColIndex += 1
            cell = row.Cells(ColIndex)
            oPP = cell.AddParagraph((ColIndex + 1).ToString)
            cell.Borders.Left.Width = 1
            oPP.Format.Alignment = ParagraphAlignment.Center
            ColIndex += 1
        Next


        ' Merges are set after all four header rows exist. In row 0, Rbr, the amount and the
        ' not-taxable caption span down through row 2. RAČUN covers columns 1–2, the customer
        ' caption 3–4, the exempt caption 7–9, and the taxable caption every rate column (2 × 2 −
        ' 1 = 3 extra cells for two rates).
        row = table.Rows(0)

        row.Cells(0).MergeDown = 2
        row.Cells(1).MergeRight = 1
        row.Cells(3).MergeRight = 1

        row.Cells(5).MergeDown = 2
        row.Cells(6).MergeDown = 2
        row.Cells(7).MergeRight = 2
        If rows.Length > 0 Then row.Cells(11).MergeRight = rows.Length * 2 - 1

        ' Row 1 captions span down into row 2, except where row 2 holds the Osnovica/Porez labels,
        ' where each rate percentage instead spans its pair.
        row = table.Rows(1)
        For j = 1 To 5
            row.Cells(j).MergeDown = 1
        Next

        For j = 7 To 10
            row.Cells(j).MergeDown = 1
        Next

        ColIndex = 11
        For j = 0 To rows.Length - 1
            row.Cells(ColIndex).MergeRight = 1
            ColIndex += 2
        Next

        ' Only the four header rows exist at this point, so this draws a line under the header
        ' block.
        table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

        'end header

        rows = kPrintanje.Tablica.Select("Datum >= " & Vratidatum(New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(_datumDo.AddDays(1), False, True), "Datum")

        ' rows now holds the invoices sorted by date, from the start day through the whole of
        ' _datumDo (the upper bound is the next day, exclusive). The first pass writes the
        ' carry-over row before its own invoice row. With no invoices the loop does not run, so
        ' neither the carry-over row nor the totals appear.
        For i = 0 To rows.Length - 1

            row = table.AddRow()
            row.Format.Font = FakturaFontSrednji.Clone()

            ' The carry-over row puts its label across columns 0–4. The year-to-date values
            ' computed before the loop fill the amount, not-taxable and rate columns.
            If i = 0 Then
                'pocetno stanje
                cell = row.Cells(0)
                oPP = cell.AddParagraph("Donos iz prethodnog razdoblja")
                oPP.Format.Alignment = ParagraphAlignment.Right
                cell.Borders.Left.Width = 1

                cell = row.Cells(5)
                oPP = cell.AddParagraph(FormatNumber(IznosDonosRacuni, 2))

                cell = row.Cells(6)
                oPP = cell.AddParagraph(FormatNumber(iznosdonosOsn, 2))

                ColIndex = 11
                For j = 0 To rate.Length - 1
                    cell = row.Cells(ColIndex)
                    oPP = cell.AddParagraph(FormatNumber(rateUkupno(rate(j).Item("ID")), 2))
                    cell.Borders.Left.Width = 1
                    oPP.Format.Alignment = ParagraphAlignment.Center

                    ColIndex += 1
                    cell = row.Cells(ColIndex)
                    oPP = cell.AddParagraph(FormatNumber(OsnovicaUkupno(rate(j).Item("ID")), 2))
                    cell.Borders.Left.Width = 1
                    oPP.Format.Alignment = ParagraphAlignment.Center

                    ColIndex += 1
                Next

                row.Cells(0).MergeRight = 4

                ' Inside the loop rows is non-empty, so this adds the row that the first invoice
                ' is written into.
                If rows.Length > 0 Then

                    row = table.AddRow()
                    row.Format.Font = FakturaFontSrednji.Clone()

                Else
                    Exit For

                End If
            End If

            cell = row.Cells(0)
            oPP = cell.AddParagraph(rows(i).Item("rbr").ToString)
            oPP.Format.Alignment = ParagraphAlignment.Right

            cell = row.Cells(1)
            oPP = cell.AddParagraph(rows(i).Item("Broj").ToString)

            cell = row.Cells(2)
            oPP = cell.AddParagraph(Format(rows(i).Item("Datum"), "dd.MM.yyyy"))

            cell = row.Cells(3)
            oPP = cell.AddParagraph(rows(i).Item("Partner").ToString)

            cell = row.Cells(4)

            ' OIB takes precedence. Maticni is used only when OIB is DBNull, and the cell stays
            ' empty when both are.
            If Not rows(i).Item("OIB").Equals(DBNull.Value) Then
                oPP = cell.AddParagraph(rows(i).Item("OIB").ToString)
            ElseIf Not rows(i).Item("Maticni").Equals(DBNull.Value) Then
                oPP = cell.AddParagraph(rows(i).Item("Maticni").ToString)
            End If

            cell = row.Cells(5)
            ' A DBNull amount leaves the cell blank and the total unchanged. Otherwise the amount
            ' is added, so IznosDonosRacuni grows from the carry-over into the year-to-date total.
            If Not rows(i).Item("IznosUkupno").Equals(DBNull.Value) Then
                oPP = cell.AddParagraph(FormatNumber(rows(i).Item("IznosUkupno"), 2))
                IznosDonosRacuni = IznosDonosRacuni + CType(rows(i).Item("IznosUkupno"), Decimal)
            End If

            Dim Osnovica As Decimal

            cell = row.Cells(6)
            ' A zero-rate value is shown and accumulated only when exactly one such line exists
            ' for the invoice. None, or several, leave the column blank and the total untouched.
            Dim rowsit() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture=" + rows(i).Item("ID").ToString + " AND Stopa = 0")

            If rowsit.Length = 1 Then
                Osnovica = CType(rowsit(0).Item("Osnovica"), Decimal)
                oPP = cell.AddParagraph(FormatNumber(Osnovica, 2))

                iznosdonosOsn += Osnovica
            Else
                Osnovica = 0
            End If


            ColIndex = 11


            ' Rates are visited in header order, and the invoice's single line for each rate fills
            ' the pair: Osnovica on the left, Porez on the right. Both values are added to the
            ' running per-rate totals. ColIndex advances by two whether or not a line was found,
            ' so later rates stay in their own columns.
            For j1 = 0 To rate.Length - 1

                Dim rowsi() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture=" + rows(i).Item("ID").ToString + " AND IDPorez =" + rate(j1).Item("ID").ToString)

                If rowsi.Length = 1 Then
                    cell = row.Cells(ColIndex)
                    oPP = cell.AddParagraph(FormatNumber(rowsi(0).Item("Osnovica"), 2))

                    rateUkupno(rate(j1).Item("ID")) = CType(rateUkupno(rate(j1).Item("ID")), Decimal) + CType(rowsi(0).Item("Osnovica"), Decimal)
                End If

                ColIndex += 1

                If rowsi.Length = 1 Then
                    cell = row.Cells(ColIndex)
                    oPP = cell.AddParagraph(FormatNumber(rowsi(0).Item("Porez"), 2))

                    OsnovicaUkupno(rate(j1).Item("ID")) = CType(OsnovicaUkupno(rate(j1).Item("ID")), Decimal) + CType(rowsi(0).Item("Porez"), Decimal)
                End If
                ColIndex += 1

            Next
        Next

        ' The closing rows appear only when invoices were printed. UKUPNO shows cumulative totals
        ' (carry-over plus period), and the next row subtracts the snapshots taken before the
        ' loop. Example: a carry-over of 1,000.00 and invoices of 250.00 and 150.00 give UKUPNO
        ' 1,400.00 and a period total of 400.00.
        If rows.Length > 0 Then

            row = table.AddRow()
            row.Format.Font = FakturaFontSrednji1.Clone()

            cell = row.Cells(0)
            oPP = cell.AddParagraph("UKUPNO")
            oPP.Format.Alignment = ParagraphAlignment.Right
            cell.Borders.Left.Width = 1

            cell = row.Cells(5)
            oPP = cell.AddParagraph(FormatNumber(IznosDonosRacuni, 2))

            cell = row.Cells(6)
            oPP = cell.AddParagraph(FormatNumber(iznosdonosOsn, 2))

            ColIndex = 11
            For j1 = 0 To rate.Length - 1
                cell = row.Cells(ColIndex)
                oPP = cell.AddParagraph(FormatNumber(rateUkupno(rate(j1).Item("ID")), 2))
                cell.Borders.Left.Width = 1
                oPP.Format.Alignment = ParagraphAlignment.Right

                ColIndex += 1
                cell = row.Cells(ColIndex)
                oPP = cell.AddParagraph(FormatNumber(OsnovicaUkupno(rate(j1).Item("ID")), 2))
                cell.Borders.Left.Width = 1
                oPP.Format.Alignment = ParagraphAlignment.Right

                ColIndex += 1
            Next


            ' The label spans columns 0 to 4, like the carry-over row.
            row.Cells(0).MergeRight = 4


            row = table.AddRow()
            row.Format.Font = FakturaFontSrednji1.Clone()

            cell = row.Cells(0)
            oPP = cell.AddParagraph("UKUPNO ZA RAZDOBLJE OD " + Format(_DatumOd, "dd.MM.yyyy") + " DO " + Format(_datumDo, "dd.MM.yyyy"))
            oPP.Format.Alignment = ParagraphAlignment.Right
            cell.Borders.Left.Width = 1

            cell = row.Cells(5)
            ' Each period figure is the running total minus its pre-loop snapshot, so it covers
            ' only invoices from _DatumOd to _datumDo.
            oPP = cell.AddParagraph(FormatNumber(IznosDonosRacuni - IznosDonosRacuniPrethodno, 2))

            cell = row.Cells(6)
            oPP = cell.AddParagraph(FormatNumber(iznosdonosOsn - iznosdonosOsnPrethodno, 2))

            ColIndex = 11
            For j1 = 0 To rate.Length - 1
                cell = row.Cells(ColIndex)
                oPP = cell.AddParagraph(FormatNumber(CType(rateUkupno(rate(j1).Item("ID")), Decimal) - CType(rateUkupnoPrethodno(rate(j1).Item("ID")), Decimal), 2))
                cell.Borders.Left.Width = 1
                oPP.Format.Alignment = ParagraphAlignment.Right
                ColIndex += 1
                cell = row.Cells(ColIndex)
                oPP = cell.AddParagraph(FormatNumber(CType(OsnovicaUkupno(rate(j1).Item("ID")), Decimal) - CType(OsnovicaUkupnoPrethodno(rate(j1).Item("ID")), Decimal), 2))
                cell.Borders.Left.Width = 1
                oPP.Format.Alignment = ParagraphAlignment.Right
                ColIndex += 1
            Next

            row.Cells(0).MergeRight = 4
        End If


        ' Table borders are drawn last so they cover every row added above: a 1-point outer box,
        ' 0.5-point inner lines, and a 1-point line under the first row.
        table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Box, BorderStyle.Single, 1)
        table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Interior, BorderStyle.Single, 0.5)
        table.SetEdge(0, 0, table.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)

        Try

            ' Any existing file at the path is deleted first. A failure here, such as a file held
            ' open elsewhere, lands in the Catch and returns False.
            If (IO.File.Exists(_filename)) Then
                IO.File.Delete(_filename)

            End If

            If file_format = 0 Then

                ' True selects Unicode text encoding, which the Croatian letters in the captions
                ' rely on. RenderDocument must run before Save writes the file.
                Dim renderer As New PdfDocumentRenderer(True) With {.Document = Dokument}

                renderer.RenderDocument()
                renderer.Save(_filename)
            Else


                ' Any other file_format writes RTF; Nothing is passed as the working directory.
                Dim j1 As New MigraDoc.RtfRendering.RtfDocumentRenderer

                j1.Render(Dokument, _filename, Nothing)

            End If

            OtvoriDatoteku(_filename)

            ' The result is set only after OtvoriDatoteku returns, so an exception thrown inside
            ' it still yields False.
            ExportIRA = True

        Catch err As Exception
            MsgBox(err.Message)
            ExportIRA = False

        End Try


    End Function

End Class
