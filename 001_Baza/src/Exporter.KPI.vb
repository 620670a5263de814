' Builds a fifteen-column KPI book (KNJIGA PRIMITAKA I IZDATAKA) from kPrintanje.Tablica for a
' date range and saves it as PDF or RTF. ExportKPI sizes the page from the printer settings and
' derives every column width from the printable width. It then uses DataTable.Compute to get
' year-to-date sums from before _DatumOd, which seed a carry-forward row. Next it writes one row
' per entry in the range, adding each amount both to those year-to-date sums and to separate
' period-only sums, and ends with two total rows built from the two sets of sums. The
' payment-method ID found in kGlavna.TablicaNacinPlacanja decides which amounts land in the U
' GOTOVINI columns and which in the žiro-račun columns.
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.RtfRendering
Imports Microsoft.VisualBasic

Partial Public Class Exporter
    Implements IDisposable
#Disable Warning BC42105 ' Funkcije ubrzo ne vraćaju vrijednost
#Disable Warning BC42105 ' Funkcije ubrzo ne vraćaju vrijednost
#Disable Warning BC42105 ' Funkcije ubrzo ne vraćaju vrijednost
#Disable Warning BC42105 ' Funkcije ubrzo ne vraćaju vrijednost
#Disable Warning BC42105 ' Funkcije ubrzo ne vraćaju vrijednost
#Disable Warning BC42105 ' Funkcije ubrzo ne vraćaju vrijednost

    ''' <summary>
    ''' Returns True once the document is rendered to _filename and OtvoriDatoteku has been called.
    ''' A failure while deleting, rendering or opening shows a message box and returns False, while
    ''' exceptions raised earlier, for example from a missing column in Tablica, propagate to the
    ''' caller. file_format 0 selects PDF and any other value RTF. _Margine chooses between the
    ''' document's own margins and the printer's hard margins, _Header between OstaloHeader and a
    ''' small link frame, and _Naziv adds the company line. Carry-forward sums always start at 1
    ''' January of _DatumOd's year.
    ''' </summary>
    Public Function ExportKPI(_filename As String, file_format As Integer, _DatumOd As Date, _datumDo As Date, _Margine As Boolean, _Header As Boolean, _Naziv As Boolean, _PostavkePrintera As System.Drawing.Printing.PrinterSettings, kPrintanje As Printanje) As Boolean

        ' The MigraDoc Document that every later step fills; Info values are document metadata and
        ' are not printed on the page.
        Dim _faktura As New Document
        With _faktura
            .Info.Author = "inFarkturiranje"
            .Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.invoicing-app.example"
        End With

        'orijentacija prema postavkama prinatera
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            _faktura.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            _faktura.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        'format papira prema postavkama
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Extra, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Transverse, Drawing.Printing.PaperKind.A4Plus, Drawing.Printing.PaperKind.A4Rotated 'A4
                _faktura.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Drawing.Printing.PaperKind.A2 'A2
                _faktura.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3ExtraTransverse, Drawing.Printing.PaperKind.A3Transverse, Drawing.Printing.PaperKind.A3Rotated 'A3
                _faktura.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Extra, Drawing.Printing.PaperKind.A5Rotated, Drawing.Printing.PaperKind.A5Transverse 'A5
                _faktura.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated 'A6
                _faktura.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Extra, Drawing.Printing.PaperKind.B5JisRotated, Drawing.Printing.PaperKind.B5Transverse 'B5
                _faktura.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger 'Ledger --> Ledger
                _faktura.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra 'Legal --> Legal
                _faktura.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterExtra, Drawing.Printing.PaperKind.LetterExtraTransverse, Drawing.Printing.PaperKind.LetterPlus, Drawing.Printing.PaperKind.LetterRotated, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterTransverse
                'Letter --> Letter
                _faktura.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17 'Standard11x17  --> P11x17
                _faktura.DefaultPageSetup.PageFormat = PageFormat.P11x17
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
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber2, Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber3, Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber3, Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case Drawing.Printing.PaperKind.B4JisRotated
            Case Drawing.Printing.PaperKind.JapanesePostcardRotated, Drawing.Printing.PaperKind.JapaneseDoublePostcardRotated
        End Select


        Dim w, h As Unit
        ' GetPageSize fills w and h with the nominal dimensions of the chosen format as Units.
        ' Writing them back makes PageWidth and PageHeight explicit, and w and h are reused below,
        ' read in millimetres, to derive the printable width.
        PageSetup.GetPageSize(_faktura.DefaultPageSetup.PageFormat, w, h)
        _faktura.DefaultPageSetup.PageHeight = h
        _faktura.DefaultPageSetup.PageWidth = w

        ' Header font from the invoice template's FakturaFontV, coloured from FakturaBojaHeader
        ' with the channels passed as A, R, G, B to the MigraDoc Color constructor. It goes to
        ' DefinirajURAIRA and later becomes mjera's measuring font.
        Dim ffHeader As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        ffHeader.Bold = bPredlozakFaktura.FakturaFontV.Bold
        ffHeader.Underline = bPredlozakFaktura.FakturaFontV.Underline
        ffHeader.Italic = bPredlozakFaktura.FakturaFontV.Italic
        ffHeader.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        ' ffedit uses the operator's IzvjestajFontV with a fixed black colour; only the main title
        ' paragraph clones it.
        Dim ffedit As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        ffedit.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        ffedit.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        ffedit.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        ffedit.Color = MigraDoc.DocumentObjectModel.Colors.Black

        ' ffStavke (IzvjestajFontM, black) is the body font for the subtitles, the sub-heading and
        ' numbering rows, and every data row.
        Dim ffStavke As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        ffStavke.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        ffStavke.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        ffStavke.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        ffStavke.Color = MigraDoc.DocumentObjectModel.Colors.Black

        ' ffstavkeb is the same font forced to bold; it formats the first header row and both
        ' closing total rows.
        Dim ffstavkeb As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        ffstavkeb.Bold = True
        ffstavkeb.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        ffstavkeb.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        ffstavkeb.Color = MigraDoc.DocumentObjectModel.Colors.Black

        ' Footer font and colour from FakturaFontF and FakturaBojaFooter; in this method it is
        ' only handed to DefinirajURAIRA.
        Dim ffFooter As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        ffFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        ffFooter.Underline = bPredlozakFaktura.FakturaFontF.Underline
        ffFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        ffFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Called before any section is added and before the margins are read for the width.
        ' Anything it sets on _faktura is therefore already in place for the calculation below.
        DefinirajURAIRA(_faktura, _PostavkePrintera, ffHeader, ffStavke, ffFooter)

        ' sirina is the usable line width in millimetres and drives every column width. With
        ' _Margine, the document's left and right margins are subtracted. Without it, the
        ' printer's hard margin, which System.Drawing reports in hundredths of an inch, is doubled
        ' to cover both sides. Example: portrait A4, w = 210 mm and HardMarginX = 25 give 0.5 in =
        ' 12.7 mm, so sirina = 197.3 mm.
        Dim sirina As Double
        'čudan margine - margin=false
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            If _Margine = True Then
                sirina = h.Millimeter - (_faktura.DefaultPageSetup.RightMargin.Millimeter + _faktura.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' In landscape the format's height h serves as the line width, and the vertical
                ' hard margin is subtracted instead of the horizontal one.
                sirina = h.Millimeter - Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginY * 2 / 100).Millimeter
            End If
        Else
            If _Margine = True Then
                sirina = w.Millimeter - (_faktura.DefaultPageSetup.RightMargin.Millimeter + _faktura.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                sirina = w.Millimeter - Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX * 2 / 100).Millimeter
            End If
        End If

        _faktura.Info.Title = "Knjiga primitaka i izdataka"
        _faktura.Info.Subject = "Knjiga primitaka i izdataka"
        _faktura.Info.Author = "inFarkturiranje"

        '----- definiranje kolona -----
        Dim mjera As New TextMeasurement(ffStavke)

        ' sirina is split into 18 units. The first four columns take 0.5, 1.25, 1 and 2.5 units,
        ' three of them rounded to whole millimetres by CInt, which rounds halves to even. r1k0 to
        ' r1k5 are the cumulative left edges of the columns.
        Dim kol1 As Double
        kol1 = sirina / 18

        Dim r1k0, r1k1, r1k2, r1k3, r1k4, r1k5 As Double
        r1k0 = 0
        r1k1 = r1k0 + CInt(kol1 / 2)
        r1k2 = r1k1 + CInt(kol1 * 1.25)
        r1k3 = r1k2 + kol1
        r1k4 = r1k3 + CInt(kol1 * 2.5)
        ' kol1 is reused here as the width of each of the eleven amount columns, sharing what is
        ' left after the first four. Worked example with sirina = 190: kol1 = 10.56, r1k1 = 5,
        ' r1k2 = 18, r1k3 = 28.56, r1k4 = 54.56, then kol1 = CInt(135.44 / 11) = CInt(12.31) = 12.
        ' The widths are 5, 13, 10.56 and 26, plus eleven columns of 12, for 186.56 mm in total.
        kol1 = CInt((sirina - r1k4) / 11)
        r1k5 = r1k4 + kol1

        ' From here mjera measures in the header font; it is passed to OstaloHeader and measures
        ' the height of the link frame.
        mjera.Font = ffHeader.Clone
        Dim _max, _max_pozicija As Integer
        ' -1 remains the gotovina ID when no payment method matches or the lookup throws. Every
        ' entry whose NacinPlacanja differs from it then falls into the žiro-račun columns.
        _max_pozicija = -1
        Try
            ' _max seeds the voucher numbers printed in column 2 and grows by one per row. It is
            ' one more than the count of entries dated from 1 Jan and before _DatumOd in that year. A count of
            ' 0 or a failed Compute both start the numbering at 1.
            _max = CInt(kPrintanje.Tablica.Compute("COUNT(Datum)", "Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), True, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), True, True))) + 1
            If _max = 0 Then
                _max = 1
            End If
        Catch ex As Exception
            _max = 1
        End Try

        ' The six _PrethodnoRazdoblje sums start at zero and collect only rows inside the printed
        ' range; they feed the final UKUPNO ZA RAZDOBLJE row.
        Dim PrimiciUGotovini_PrethodnoRazdoblje As Decimal = 0
        Dim PrimiciUGotovini_zr_PrethodnoRazdoblje As Decimal = 0
        Dim PDVPrimici_PrethodnoRazdoblje As Decimal = 0
        Dim IzdaciUGotovini_PrethodnoRazdoblje As Decimal = 0
        Dim IzdaciUGotovini_zr_PrethodnoRazdoblje As Decimal = 0
        Dim PDVIzdaci_PrethodnoRazdoblje As Decimal = 0

        Try
            ' Picks the first payment method whose Naziv contains 'gotovina'; when several match,
            ' the first row returned by Select wins. Any error is swallowed and leaves
            ' _max_pozicija at -1.
            Dim _gotovina() As DataRow
            _gotovina = kGlavna.TablicaNacinPlacanja.Select("Naziv LIKE '%gotovina%'")
            If _gotovina.Length > 0 Then
                _max_pozicija = _gotovina(0).Item("ID")
            End If
        Catch ex As Exception
        End Try

        ' The six _Razdoblje sums first hold totals from 1 January up to, but not including,
        ' _DatumOd. The loop then adds each printed row to them, so the UKUPNO row shows the
        ' running total from 1 January through _datumDo.
        Dim IzdaciUGotovini_Razdoblje As Decimal = 0
        Dim IzdaciUGotovini_zr_Razdoblje As Decimal = 0
        Dim PDVIzdaci_Razdoblje As Decimal = 0
        Dim PrimiciUGotovini_Razdoblje As Decimal = 0
        Dim PrimiciUGotovini_zr_Razdoblje As Decimal = 0
        Dim PDVPrimici_Razdoblje As Decimal = 0

        'Iznos ZR
        Try
            ' Vrsta = 0 marks IZDACI; this sum takes those whose NacinPlacanja is not the gotovina
            ' ID. When no row matches, Compute returns DBNull, the implicit conversion to Decimal
            ' throws, and the catch leaves 0. A filter that fails to parse ends the same way.
            IzdaciUGotovini_zr_Razdoblje = kPrintanje.Tablica.Compute("SUM(Iznos)", "Vrsta = 0 AND NacinPlacanja <> " & _max_pozicija.ToString & " AND Iznos IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True))
        Catch ex As Exception
            IzdaciUGotovini_zr_Razdoblje = 0
        End Try
        'Iznos Gotovina
        Try
            ' Same window and Vrsta filter, limited to the gotovina method.
            IzdaciUGotovini_Razdoblje = kPrintanje.Tablica.Compute("SUM(Iznos)", "Vrsta = 0 AND NacinPlacanja = " & _max_pozicija.ToString & " AND Iznos IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True))
        Catch ex As Exception
            IzdaciUGotovini_Razdoblje = 0
        End Try
        'PDV Gotovina + Zr
        Try
            ' Porez of IZDACI entries is summed over every payment method, so one VAT figure
            ' covers both U GOTOVINI and žiro-račun.
            PDVIzdaci_Razdoblje = kPrintanje.Tablica.Compute("SUM(Porez)", "Vrsta = 0 AND Porez IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True))
        Catch ex As Exception
            PDVIzdaci_Razdoblje = 0
        End Try


        Try
            ' PRIMICI are rows with Vrsta > 0, meaning any positive value. Rows with negative
            ' Vrsta belong to neither group, here or in the loop.
            PrimiciUGotovini_Razdoblje = kPrintanje.Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL AND NacinPlacanja = " & _max_pozicija.ToString & " AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Vrsta > 0")
        Catch ex As Exception
            PrimiciUGotovini_Razdoblje = 0
        End Try
        Try
            PrimiciUGotovini_zr_Razdoblje = kPrintanje.Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL AND NacinPlacanja <> " & _max_pozicija.ToString & " AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Vrsta > 0")
        Catch ex As Exception
            PrimiciUGotovini_zr_Razdoblje = 0
        End Try
        Try
            ' VAT of PRIMICI, again over every payment method.
            PDVPrimici_Razdoblje = kPrintanje.Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Vrsta >0")
        Catch ex As Exception
            PDVPrimici_Razdoblje = 0
        End Try

        '----- PODACI -----
        Dim _section As Section
        ' One section holds the whole report. Its PageSetup margins are set directly, so they
        ' apply to this section over the document defaults.
        _section = _faktura.AddSection
        If _Header = True Then
            Dim _todo As Double
            ' OstaloHeader's return value, read as millimetres, becomes the top margin so the body
            ' starts below whatever it places.
            _todo = OstaloHeader(_section, mjera, sirina)
            _section.PageSetup.TopMargin = Unit.FromMillimeter(_todo)
        Else
            'ostalo
            Dim _tfostalo As TextFrame
            ' Without the header, a text frame at the top of the page and right of the margin
            ' carries a light-grey superscript link. WrapStyle.Through lets body text run beneath
            ' it instead of flowing around it.
            _tfostalo = _section.AddTextFrame
            With _tfostalo
                .RelativeVertical = RelativeVertical.Page
                .RelativeHorizontal = RelativeHorizontal.Margin
                .Top = ShapePosition.Top
                .Left = ShapePosition.Right
                .WrapFormat.Style = WrapStyle.Through
                Dim sa As SizeF
                ' Measuring one 'A' in mjera's current font gives a single line height, so the
                ' frame is exactly one line tall.
                sa = mjera.MeasureString("A", UnitType.Millimeter)
                .Height = Unit.FromMillimeter(sa.Height)

                Dim _paraio As Paragraph
                _paraio = _tfostalo.AddParagraph
                _paraio.Format.Font.Color = MigraDoc.DocumentObjectModel.Colors.LightGray
                _paraio.Format.Alignment = ParagraphAlignment.Right
                With _paraio.AddHyperlink("http://www.invoicing-app.example", HyperlinkType.Url)
                    .AddText("www.invoicing-app.example")
                    .Font.Superscript = True
                End With
            End With
            ' Fixed 1 cm top margin when no header is drawn.
            _section.PageSetup.TopMargin = Unit.FromCentimeter(1)
        End If
        ' The bottom margin always equals the printer's vertical hard margin, converted from
        ' hundredths of an inch.
        _section.PageSetup.BottomMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginY / 100)
        ' Without _Margine, the side margins equal the horizontal hard margin, the same amount
        ' subtracted from w when sirina was computed.
        If _Margine = False Then
            _section.PageSetup.LeftMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX / 100)
            _section.PageSetup.RightMargin = Unit.FromInch(_PostavkePrintera.DefaultPageSettings.HardMarginX / 100)
        End If
        ' Company name, MB, full address and Sjediste from bOpcijeTvrtka, on two lines joined by
        ' vbNewLine.
        If _Naziv = True Then
            With _section.AddParagraph(bOpcijeTvrtka.NazivTvrtke & "    MB:" & bOpcijeTvrtka.MB & vbNewLine & bOpcijeTvrtka.DajPunuAdresu & ", " & bOpcijeTvrtka.Sjediste)
            End With
        End If

        ' The tabs push the superscript 'OBRAZAC KPI' to the right, with two extra tabs in
        ' landscape for the wider page. The font is assigned after Style, so the ffedit clone
        ' overrides Heading1's font. KeepWithNext holds the title on the same page as the lines
        ' that follow it.
        With _section.AddParagraph("KNJIGA PRIMITAKA I IZDATAKA")
            .AddTab()
            If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
                .AddTab()
                .AddTab()
            End If
            .Format.SpaceBefore = Unit.FromCentimeter(1)
            .Style = "Heading1"
            .Format.Font = ffedit.Clone
            .Format.Font.Color = MigraDoc.DocumentObjectModel.Colors.Black
            .Format.Font.Bold = True
            .Format.KeepWithNext = True

            .AddFormattedText("OBRAZAC KPI").Superscript = True
        End With

        ' The accounting period always opens on 1 January of _DatumOd's year, matching the window
        ' of the carry-forward sums, while the next paragraph states the printed range itself.
        With _section.AddParagraph("ISPIS PO OBRAČUNSKOM PERIODU OD " & Format(New Date(_DatumOd.Year, 1, 1), "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
            .Format.Font = ffStavke.Clone
            .Format.Alignment = ParagraphAlignment.Left
            .Format.KeepWithNext = True
        End With
        With _section.AddParagraph("ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
            .Format.Font = ffStavke.Clone
            .Format.Alignment = ParagraphAlignment.Left
            .Format.KeepWithNext = True

        End With
        Dim _tabela As Table
        Dim _red As Row
        Dim _cell As Cell
        Dim _par As Paragraph
        'polja obrasca
        _tabela = _section.AddTable
        ' Fifteen columns: four descriptive ones sized from the r1k edges, then eleven
        ' right-aligned amount columns. Columns 4 to 8 belong to PRIMICI and 9 to 14 to IZDACI,
        ' and these indices are the cell indices used in every row below.
        With _tabela
            .Style = "Table"

            .AddColumn(Unit.FromMillimeter(r1k1 - r1k0)) 'Rbr
            .AddColumn(Unit.FromMillimeter(r1k2 - r1k1)) 'DatumPrimitkaIzdatka
            .AddColumn(Unit.FromMillimeter(r1k3 - r1k2)) 'BrojTemeljnice
            .AddColumn(Unit.FromMillimeter(r1k4 - r1k3)) 'OpisIsprave
            .AddColumn(Unit.FromMillimeter(r1k5 - r1k4)).Format.Alignment = ParagraphAlignment.Right 'Primici U GOTOVINI'
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Primici Na žiro račun'
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Primici U naravi'
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'PDV u primicima'
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Ukupno primici'
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Izdaci u gotovini
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Izdaci prema žiro računu
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Izdaci u naravi 
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'PDV u izdacima
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Izdaci  iz čl.22 st.1 t.1 i 5
            .AddColumn(Unit.FromMillimeter(kol1)).Format.Alignment = ParagraphAlignment.Right 'Ukupno dopušteni izdaci


            '1. red
            _red = .AddRow
            ' Header row 0 gets labels only in cells that stay visible after the merges applied
            ' further down. Cells 5, 6, 10 and 11 stay empty because cells 4 and 9 span over them.
            _red.Format.Font = ffstavkeb.Clone
            _red.VerticalAlignment = VerticalAlignment.Center
            _cell = _red.Cells(0)
            _par = _cell.AddParagraph("Rbr.")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(1)
            _par = _cell.AddParagraph("NADNEVAK PRIMITKA/IZDATKA")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(2)
            _par = _cell.AddParagraph("BROJ TEMELJNICE")
            _par.Format.Font.Bold = True
            _cell.VerticalAlignment = VerticalAlignment.Center
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(3)
            _par = _cell.AddParagraph("OPIS ISPRAVE")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(4)
            _par = _cell.AddParagraph("PRIMICI")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(7)
            _par = _cell.AddParagraph("PDV U PRIMICIMA")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(8)
            _par = _cell.AddParagraph("UKUPNO PRIMICI")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(9)
            _par = _cell.AddParagraph("IZDACI")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(12)
            _par = _cell.AddParagraph("PDV U IZDACIMA")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(13)
            _par = _cell.AddParagraph("IZDACI IZ čl.22 st.1 t.1 i 5")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            _cell = _red.Cells(14)
            _par = _cell.AddParagraph("UKUPNO DOPUŠTENI IZDACI")
            _par.Format.Font.Bold = True
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.VerticalAlignment = VerticalAlignment.Center
            _cell.Borders.Left.Width = 1

            '2. red
            _red = .AddRow
            ' Row 1 holds only the sub-headings under PRIMICI and IZDACI; its other cells are
            ' covered by the MergeDown of row 0.
            _red.Format.Font = ffStavke.Clone
            _red.VerticalAlignment = VerticalAlignment.Center
            _cell = _red.Cells(4)
            _par = _cell.AddParagraph("U GOTOVINI")
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell.Borders.Left.Width = 1
            _cell = _red.Cells(5)
            _par = _cell.AddParagraph("NA ŽIRO-RAČUN")
            _cell.Borders.Left.Width = 1
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell = _red.Cells(6)
            _par = _cell.AddParagraph("U NARAVI")
            _cell.Borders.Left.Width = 1
            _cell = _red.Cells(9)
            _par = _cell.AddParagraph("U GOTOVINI")
            _cell.Borders.Left.Width = 1
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell = _red.Cells(10)
            _par = _cell.AddParagraph("PUTEM ŽIRO-RAČUNA")
            _cell.Borders.Left.Width = 1
            _par.Format.Alignment = ParagraphAlignment.Center
            _cell = _red.Cells(11)
            _par = _cell.AddParagraph("U NARAVI")
            _cell.Borders.Left.Width = 1
            _par.Format.Alignment = ParagraphAlignment.Center

            '3. red
            _red = .AddRow
            _red.VerticalAlignment = VerticalAlignment.Center
            _red.Format.Font = ffStavke.Clone
            ' Row 2 numbers the columns 1 to 15 as ii + 1, except columns 9 and 15, which carry
            ' their formula captions instead.
            For ii As Integer = 0 To 14
                _cell = _red.Cells(ii)
                Select Case ii
                    Case 8
                        _par = _cell.AddParagraph("9 (5+6+7-8)")
                    Case 14
                        _par = _cell.AddParagraph("15 (10+11+12-13-14)")
                    Case Else
                        _par = _cell.AddParagraph((ii + 1).ToString)
                End Select
                _cell.Borders.Left.Width = 1
                _par.Format.Alignment = ParagraphAlignment.Center
            Next
            ' Merges are applied to row 0 only after all three header rows exist. MergeDown = 1
            ' joins a cell with the one below it, and MergeRight = 2 makes cells 4 and 9 each span
            ' three columns.
            _red = .Rows(0)
            _red.Cells(0).MergeDown = 1
            _red.Cells(1).MergeDown = 1
            _red.Cells(2).MergeDown = 1
            _red.Cells(3).MergeDown = 1
            _red.Cells(4).MergeRight = 2
            _red.Cells(7).MergeDown = 1
            _red.Cells(8).MergeDown = 1
            _red.Cells(9).MergeRight = 2
            _red.Cells(12).MergeDown = 1
            _red.Cells(13).MergeDown = 1
            _red.Cells(14).MergeDown = 1
            ' Rows.Count is 3 at this point, so this bottom edge is the line under the numbering
            ' row, separating the header block from the data.
            .SetEdge(0, 0, .Columns.Count, .Rows.Count, Edge.Bottom, BorderStyle.Single, 1)
        End With


        'retci
        Dim rows() As DataRow
        ' Selects entries from 00:00:00 on _DatumOd through the end of _datumDo. Both bounds are
        ' shifted by one second, so the strict > and < still include both whole days. The second
        ' argument sorts the result by Datum.
        rows = kPrintanje.Tablica.Select("Datum > " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True) & " AND Datum < " & Vratidatum(New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59).AddSeconds(1), True, True), "Datum")

        ' An empty selection skips the loop entirely. No carry-forward row is written, the UKUPNO
        ' row shows only the pre-period sums, and the period row shows zeros.
        For i As Integer = 0 To rows.Length - 1
            _red = _tabela.AddRow
            _red.Format.Font = ffStavke.Clone
            _red.VerticalAlignment = VerticalAlignment.Center

            ' Before the first entry, a 'Donos iz prethodnog razdoblja' row prints the
            ' carry-forward sums with its first four cells merged. Its totals in columns 8 and 14
            ' are U GOTOVINI + žiro-račun + Porez. A fresh row is then added so the first entry
            ' gets a row of its own.
            If i = 0 Then
                _cell = _red.Cells(0)
                _par = _cell.AddParagraph("Donos iz prethodnog razdoblja")
                _par.Format.Alignment = ParagraphAlignment.Right
                _cell.Borders.Left.Width = 1
                _cell = _red.Cells(4)
                _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_Razdoblje, 2))
                _cell = _red.Cells(5)
                _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_zr_Razdoblje, 2))
                _cell = _red.Cells(7)
                _par = _cell.AddParagraph(FormatNumber(PDVPrimici_Razdoblje, 2))
                _cell = _red.Cells(8)
                _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_Razdoblje + PrimiciUGotovini_zr_Razdoblje + PDVPrimici_Razdoblje, 2))
                _cell = _red.Cells(9)
                _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_Razdoblje, 2))
                _cell = _red.Cells(10)
                _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_zr_Razdoblje, 2))
                _cell = _red.Cells(12)
                _par = _cell.AddParagraph(FormatNumber(PDVIzdaci_Razdoblje, 2))
                _cell = _red.Cells(14)
                _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_Razdoblje + IzdaciUGotovini_zr_Razdoblje + PDVIzdaci_Razdoblje, 2))

                'spajanje prva 4 stupca
                _red.Cells(0).MergeRight = 3
                If rows.Length > 0 Then
                    _red = _tabela.AddRow
                    _red.Format.Font = ffStavke.Clone
                Else
                    Exit For
                End If
            End If
            _red.VerticalAlignment = VerticalAlignment.Center

            'rbr
            _cell = _red.Cells(0)
            ' Rbr restarts at 1 within the printed range, unlike the BROJ TEMELJNICE column.
            _par = _cell.AddParagraph((i + 1).ToString)
            _par.Format.Alignment = ParagraphAlignment.Right
            'datum
            _cell = _red.Cells(1)
            _par = _cell.AddParagraph(Format(rows(i).Item("Datum"), "dd.MM.yyyy"))
            'broj
            _cell = _red.Cells(2)
            ' BROJ TEMELJNICE continues the year's numbering from _max. Example: 12 entries dated
            ' from 1 January up to before _DatumOd give _max = 13, so the printed entries get 13,
            ' 14, 15 and onward.
            _par = _cell.AddParagraph(_max.ToString)
            _max += 1
            'tekst
            _cell = _red.Cells(3)
            ' The OPIS ISPRAVE column shows the entry's Broj field.
            _par = _cell.AddParagraph(rows(i).Item("Broj").ToString)
            'primici u gotovini, primici na žiro račun, ranije bio primici u naravi
            _cell = _red.Cells(4)
            ' A Vrsta > 0 row goes to column 4 when paid with the gotovina method and to column 5
            ' otherwise, with '---' in the other column. Each printed Iznos is added to both the
            ' _Razdoblje and _PrethodnoRazdoblje sums. A null Iznos is printed as '---' and added
            ' to neither.
            If CInt(rows(i).Item("Vrsta")) > 0 Then
                If CInt(rows(i).Item("NacinPlacanja")) = _max_pozicija Then
                    If Not rows(i).Item("Iznos").Equals(DBNull.Value) Then
                        _cell.AddParagraph(FormatNumber(rows(i).Item("Iznos"), 2))
                        PrimiciUGotovini_Razdoblje = PrimiciUGotovini_Razdoblje + CDec(rows(i).Item("Iznos"))
                        PrimiciUGotovini_PrethodnoRazdoblje = PrimiciUGotovini_PrethodnoRazdoblje + CDec(rows(i).Item("Iznos"))
                        _cell = _red.Cells(5)
                        _cell.AddParagraph("---")
                    Else
                        _cell.AddParagraph("---")
                    End If
                Else
                    _cell.AddParagraph("---")
                    _cell = _red.Cells(5)
                    If Not rows(i).Item("Iznos").Equals(DBNull.Value) Then
                        _cell.AddParagraph(FormatNumber(rows(i).Item("Iznos"), 2))
                        PrimiciUGotovini_zr_Razdoblje = PrimiciUGotovini_zr_Razdoblje + CDec(rows(i).Item("Iznos"))
                        PrimiciUGotovini_zr_PrethodnoRazdoblje = PrimiciUGotovini_zr_PrethodnoRazdoblje + CDec(rows(i).Item("Iznos"))
                    Else
                        _cell.AddParagraph("---")
                    End If
                End If
            Else
                _cell.AddParagraph("---")
                _cell = _red.Cells(5)
                _cell.AddParagraph("---")
            End If

            ' The U NARAVI columns 6 and 11 and column 13 always print '---'; no value is computed
            ' for them anywhere.
            _cell = _red.Cells(6)
            _par = _cell.AddParagraph("---")
            'pdv u primicima
            _cell = _red.Cells(7)
            ' Porez of a Vrsta > 0 row fills PDV U PRIMICIMA and is added to both VAT-on-PRIMICI
            ' sums.
            If CInt(rows(i).Item("Vrsta")) > 0 Then
                If Not rows(i).Item("Porez").Equals(DBNull.Value) Then
                    _par = _cell.AddParagraph(FormatNumber(rows(i).Item("Porez"), 2))
                    PDVPrimici_Razdoblje = PDVPrimici_Razdoblje + CDec(rows(i).Item("Porez"))
                    PDVPrimici_PrethodnoRazdoblje = PDVPrimici_PrethodnoRazdoblje + CDec(rows(i).Item("Porez"))
                Else
                    _par = _cell.AddParagraph("---")
                End If
            Else
                _par = _cell.AddParagraph("---")
            End If
            'UKUPNO PRIMICI
            _cell = _red.Cells(8)
            ' Per-row totals print the entry's own Ukupno field rather than adding the
            ' neighbouring cells, unlike the carry-forward and total rows.
            If CInt(rows(i).Item("Vrsta")) > 0 Then
                If Not rows(i).Item("Ukupno").Equals(DBNull.Value) Then
                    _par = _cell.AddParagraph(FormatNumber(rows(i).Item("Ukupno"), 2))
                Else
                    _par = _cell.AddParagraph("---")
                End If
            Else
                _par = _cell.AddParagraph("---")
            End If

            'IZDACI U GOTOVINI 
            _cell = _red.Cells(9)
            ' IZDACI mirror the PRIMICI logic for Vrsta = 0 rows: column 9 for the gotovina
            ' method, column 10 otherwise, each amount added to both expense sums.
            If CInt(rows(i).Item("Vrsta")) = 0 Then
                If CInt(rows(i).Item("NacinPlacanja")) = _max_pozicija Then
                    If Not rows(i).Item("Iznos").Equals(DBNull.Value) Then
                        _par = _cell.AddParagraph(FormatNumber(rows(i).Item("Iznos"), 2))
                        IzdaciUGotovini_Razdoblje = IzdaciUGotovini_Razdoblje + CDec(rows(i).Item("Iznos"))
                        IzdaciUGotovini_PrethodnoRazdoblje = IzdaciUGotovini_PrethodnoRazdoblje + CDec(rows(i).Item("Iznos"))
                    Else
                        _par = _cell.AddParagraph("---")
                    End If
                Else
                    _par = _cell.AddParagraph("---")
                    _cell = _red.Cells(10)
                    If Not rows(i).Item("Iznos").Equals(DBNull.Value) Then
                        _par = _cell.AddParagraph(FormatNumber(rows(i).Item("Iznos"), 2))
                        IzdaciUGotovini_zr_Razdoblje = IzdaciUGotovini_zr_Razdoblje + CDec(rows(i).Item("Iznos"))
                        IzdaciUGotovini_zr_PrethodnoRazdoblje = IzdaciUGotovini_zr_PrethodnoRazdoblje + CDec(rows(i).Item("Iznos"))
                    Else
                        _par = _cell.AddParagraph("---")
                    End If
                End If
            Else
                _par = _cell.AddParagraph("---")
                _cell = _red.Cells(10)
                _par = _cell.AddParagraph("---")
            End If
            _cell = _red.Cells(11)
            _par = _cell.AddParagraph("---")
            'PDV u izdacima
            _cell = _red.Cells(12)
            ' Porez of a Vrsta = 0 row fills PDV U IZDACIMA and is added to both VAT-on-IZDACI
            ' sums.
            If CInt(rows(i).Item("Vrsta")) = 0 Then
                If Not rows(i).Item("Porez").Equals(DBNull.Value) Then
                    _par = _cell.AddParagraph(FormatNumber(rows(i).Item("Porez"), 2))
                    PDVIzdaci_Razdoblje = PDVIzdaci_Razdoblje + CDec(rows(i).Item("Porez"))
                    PDVIzdaci_PrethodnoRazdoblje = PDVIzdaci_PrethodnoRazdoblje + CDec(rows(i).Item("Porez"))
                Else
                    _par = _cell.AddParagraph("---")
                End If
            Else
                _par = _cell.AddParagraph("---")
            End If
            'izdaci iz čl 22
            _cell = _red.Cells(13)
            _par = _cell.AddParagraph("---")

            'Ukupno dopušteni izdaci
            _cell = _red.Cells(14)
            ' Column 14 prints Ukupno only for Vrsta = 0 rows. A row with negative Vrsta therefore
            ' ends with '---' in every amount column.
            If CInt(rows(i).Item("Vrsta")) = 0 Then
                If Not rows(i).Item("Ukupno").Equals(DBNull.Value) Then
                    _par = _cell.AddParagraph(FormatNumber(rows(i).Item("Ukupno"), 2))
                Else
                    _par = _cell.AddParagraph("---")
                End If
            Else
                _par = _cell.AddParagraph("---")
            End If
        Next

        ' The UKUPNO row uses the _Razdoblje sums, which are carry-forward plus every printed
        ' entry. Example: a carry-forward of 1,000.00 in column 4 and two gotovina PRIMICI of
        ' 250.00 and 50.00 give 1,300.00 here and 300.00 in the next row.
        _red = _tabela.AddRow
        _red.Format.Font = ffstavkeb.Clone
        _red.VerticalAlignment = VerticalAlignment.Center
        _cell = _red.Cells(0)
        _par = _cell.AddParagraph("UKUPNO")
        _par.Format.Alignment = ParagraphAlignment.Right
        _cell.Borders.Left.Width = 1
        _cell = _red.Cells(4)
        _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_Razdoblje, 2))
        _cell = _red.Cells(5)
        _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_zr_Razdoblje, 2))
        _cell = _red.Cells(7)
        _par = _cell.AddParagraph(FormatNumber(PDVPrimici_Razdoblje, 2))
        _cell = _red.Cells(8)
        _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_Razdoblje + PrimiciUGotovini_zr_Razdoblje + PDVPrimici_Razdoblje, 2))
        _cell = _red.Cells(9)
        _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_Razdoblje, 2))
        _cell = _red.Cells(10)
        _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_zr_Razdoblje, 2))
        _cell = _red.Cells(12)
        _par = _cell.AddParagraph(FormatNumber(PDVIzdaci_Razdoblje, 2))
        _cell = _red.Cells(14)
        _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_Razdoblje + IzdaciUGotovini_zr_Razdoblje + PDVIzdaci_Razdoblje, 2))
        ' Merging the first four cells lets the label span the descriptive columns.
        _red.Cells(0).MergeRight = 3

        ' The UKUPNO ZA RAZDOBLJE row uses the _PrethodnoRazdoblje sums, which hold only entries
        ' from _DatumOd through _datumDo.
        _red = _tabela.AddRow
        _red.VerticalAlignment = VerticalAlignment.Center
        _red.Format.Font = ffstavkeb.Clone
        _cell = _red.Cells(0)
        _par = _cell.AddParagraph("UKUPNO ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
        _par.Format.Alignment = ParagraphAlignment.Right
        _par.Format.Alignment = ParagraphAlignment.Right
        _cell.Borders.Left.Width = 1
        _cell = _red.Cells(4)
        _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_PrethodnoRazdoblje, 2))
        _cell = _red.Cells(5)
        _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_zr_PrethodnoRazdoblje, 2))
        _cell = _red.Cells(7)
        _par = _cell.AddParagraph(FormatNumber(PDVPrimici_PrethodnoRazdoblje, 2))
        _cell = _red.Cells(8)
        _par = _cell.AddParagraph(FormatNumber(PrimiciUGotovini_PrethodnoRazdoblje + PrimiciUGotovini_zr_PrethodnoRazdoblje + PDVPrimici_PrethodnoRazdoblje, 2))
        _cell = _red.Cells(9)
        _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_PrethodnoRazdoblje, 2))
        _cell = _red.Cells(10)
        _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_zr_PrethodnoRazdoblje, 2))
        _cell = _red.Cells(12)
        _par = _cell.AddParagraph(FormatNumber(PDVIzdaci_PrethodnoRazdoblje, 2))
        _cell = _red.Cells(14)
        _par = _cell.AddParagraph(FormatNumber(IzdaciUGotovini_PrethodnoRazdoblje + IzdaciUGotovini_zr_PrethodnoRazdoblje + PDVIzdaci_PrethodnoRazdoblje, 2))
        _red.Cells(0).MergeRight = 3


        ' A width-1 box around the whole table and 0.5 interior lines. This runs after every row
        ' exists, so Rows.Count includes both total rows.
        _tabela.SetEdge(0, 0, _tabela.Columns.Count, _tabela.Rows.Count, Edge.Box, BorderStyle.Single, 1)
        _tabela.SetEdge(0, 0, _tabela.Columns.Count, _tabela.Rows.Count, Edge.Interior, BorderStyle.Single, 0.5)

        ' This runs after the Interior pass, so the line under the first header row ends at width
        ' 1 instead of 0.5.
        _tabela.SetEdge(0, 0, _tabela.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)


        'Gotovo
        Try
            ' Any existing file at _filename is deleted first. If it is locked, the exception
            ' reaches the catch below and the method returns False.
            If System.IO.File.Exists(_filename) Then
                System.IO.File.Delete(_filename)
            End If
            If file_format = 0 Then
                ' PdfDocumentRenderer(True) renders with Unicode encoding, so letters such as č, š
                ' and Ž in the labels are kept. RenderDocument lays out the pages before Save
                ' writes them.
                Dim _render As New PdfDocumentRenderer(True)
                _render.Document = _faktura
                _render.RenderDocument()
                _render.Save(_filename)
            Else
                ' The RTF renderer writes straight to _filename, with no working directory passed.
                Dim _render As New RtfDocumentRenderer()
                _render.Render(_faktura, _filename, Nothing)
            End If
            ' The saved file is opened before returning True; an exception from OtvoriDatoteku is
            ' also caught below.
            OtvoriDatoteku(_filename)
            Return True
        Catch ex As Exception
            ' Any failure in this block is shown as a message box with the exception text, and the
            ' caller sees only False.
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

End Class
