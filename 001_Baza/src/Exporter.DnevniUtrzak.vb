' Builds a daily takings report, broken down by payment method, as a MigraDoc document from the
' DataTable in kPrintanje.Tablica. It then renders the report to a PDF or RTF file and opens it.
' Page size and orientation follow the printer settings, and fonts come from bPredlozakFaktura and
' bOpcijeOperater. The single table has Datum and Broj columns, one amount column for each
' DataTable column from index 3 upward, and a final Ukupno column. Its rows run in this order:
' header, carry-forward sums from before the start date, one line per item, a total of those
' lines, and a grand total over the whole DataTable.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports Tipovi
Imports System.Drawing.Printing
Imports System.IO

Partial Public Class Exporter
    Implements IDisposable


    ''' <summary>
    ''' Returns True once the file is written and handed to OtvoriDatoteku, or False after showing
    ''' the exception message. file_format 0 gives PDF and any other value gives RTF. _DatumOd is
    ''' the cut-off between carry-forward and detail rows, while _datumDo only appears in printed
    ''' text.
    ''' </summary>
    Public Function ExportDnevniUtrzak(ByVal _filename As String, ByVal file_format As Integer, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _Veleprodaja As Boolean, ByVal _PostavkePrintera As PrinterSettings, ByVal kPrintanje As Printanje) As Boolean
        Dim _Dokument As New Document
        _Dokument.Info.Author = "inFarkturiranje"
        _Dokument.Info.Comment = "inFarkturiranje 1.0" & vbCrLf & "http://www.invoice-suite.example"
        ' Orientation is copied from the printer, and the existing landscape comment further down
        ' depends on this same flag when it computes the usable width.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            _Dokument.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            _Dokument.DefaultPageSetup.Orientation = Orientation.Portrait
        End If
        ' Every A4 variant (small, extra, transverse, rotated) maps to plain A4, and the same
        ' holds for the other families. Paper kinds with an empty Case, and kinds not listed,
        ' leave PageFormat at the Document's default.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.B5
            Case PaperKind.Ledger
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case PaperKind.Legal, PaperKind.LegalExtra
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Standard11x17
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case PaperKind.Tabloid

            Case PaperKind.Statement

            Case PaperKind.Executive

            Case PaperKind.B4

            Case PaperKind.Folio

            Case PaperKind.Quarto

            Case PaperKind.Standard10x14

            Case PaperKind.TabloidExtra

            Case PaperKind.APlus

            Case PaperKind.BPlus

            Case PaperKind.JapaneseDoublePostcard

            Case PaperKind.JapaneseEnvelopeKakuNumber2

            Case PaperKind.JapaneseEnvelopeKakuNumber3

            Case PaperKind.JapaneseEnvelopeChouNumber3

            Case PaperKind.JapaneseEnvelopeChouNumber4

            Case PaperKind.B4JisRotated

            Case PaperKind.JapanesePostcardRotated

            Case PaperKind.JapaneseDoublePostcardRotated


        End Select
        Dim _PageHeight As Unit
        Dim _PageWidth As Unit
        ' GetPageSize turns the chosen PageFormat into width and height. These are written back
        ' explicitly, so the page dimensions match the format picked above.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(_Dokument.DefaultPageSetup.PageFormat, _PageWidth, _PageHeight)
        _Dokument.DefaultPageSetup.PageHeight = _PageHeight
        _Dokument.DefaultPageSetup.PageWidth = _PageWidth
        ' The page header font and colour come from the invoice template, with the colour rebuilt
        ' channel by channel from A, R, G, B.
        Dim _FontHeader As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        _FontHeader.Bold = bPredlozakFaktura.FakturaFontV.Bold
        _FontHeader.Underline = bPredlozakFaktura.FakturaFontV.Underline
        _FontHeader.Italic = bPredlozakFaktura.FakturaFontV.Italic
        _FontHeader.Color = New Color( _
                              bPredlozakFaktura.FakturaBojaHeader.A, _
                              bPredlozakFaktura.FakturaBojaHeader.R, _
                              bPredlozakFaktura.FakturaBojaHeader.G, _
                              bPredlozakFaktura.FakturaBojaHeader.B)

        ' The report title and body fonts come from the operator's report options and are always
        ' black.
        Dim _FontNaslov As New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        _FontNaslov.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        _FontNaslov.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        _FontNaslov.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        _FontNaslov.Color = Colors.Black

        Dim _FontTekst As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        _FontTekst.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        _FontTekst.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        _FontTekst.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        _FontTekst.Color = Colors.Black

        ' The column-header font is the body font forced to bold. It is also the font used to
        ' measure column widths below.
        Dim _FontZaglavlje As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        _FontZaglavlje.Bold = True
        _FontZaglavlje.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        _FontZaglavlje.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        _FontZaglavlje.Color = Colors.Black


        Dim _FontFooter As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        _FontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        _FontFooter.Underline = bPredlozakFaktura.FakturaFontF.Underline
        _FontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        _FontFooter.Color = New Color( _
                              bPredlozakFaktura.FakturaBojaFooter.A, _
                              bPredlozakFaktura.FakturaBojaFooter.R, _
                              bPredlozakFaktura.FakturaBojaFooter.G, _
                              bPredlozakFaktura.FakturaBojaFooter.B)


        ' Margins are read after DefinirajStilove runs, so the usable width reflects whatever
        ' margins DefaultPageSetup holds at that point.
        DefinirajStilove(_Dokument, _PostavkePrintera, _FontHeader, _FontTekst, _FontFooter)
        Dim _PrintableArea As Double
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            ' GetPageSize gives portrait dimensions, so in landscape the page height runs across
            ' the page. The left and right margins are then the ones subtracted.
            _PrintableArea = _PageHeight.Millimeter - (_Dokument.DefaultPageSetup.RightMargin.Millimeter + _Dokument.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            ' In portrait the usable width is the page width minus both side margins. For example,
            ' 210 mm minus 20 and 10 mm leaves 180 mm.
            _PrintableArea = _PageWidth.Millimeter - (_Dokument.DefaultPageSetup.RightMargin.Millimeter + _Dokument.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        _Dokument.Info.Title = "Dnevni utržak"
        _Dokument.Info.Subject = "Dnevni utržak"
        _Dokument.Info.Author = "inFarkturiranje"

        ' The measurer starts with the header font for OstaloHeader and is switched to the
        ' column-header font afterwards.
        Dim _TM As New TextMeasurement(_FontHeader)
        Dim _BrojStupaca As Integer
        ' The first three DataTable columns are not printed as amount columns, so this is the
        ' number of amount columns. A count of 0 becomes 1 so the width division below never
        ' divides by zero.
        _BrojStupaca = kPrintanje.Tablica.Columns.Count - 3
        If _BrojStupaca = 0 Then
            _BrojStupaca = 1
        End If
        Dim _Velicina_stupca_iznos As Decimal

        Dim _Sekcija As Section

        Dim _Visina_zaglavlja As Double
        _Sekcija = _Dokument.AddSection()
        ' OstaloHeader draws the page header and returns its height, which is used in millimetres
        ' as the top margin so the body starts below the header.
        _Visina_zaglavlja = OstaloHeader(_Sekcija, _TM, _PrintableArea)
        _Sekcija.PageSetup.TopMargin = Unit.FromMillimeter(_Visina_zaglavlja)

        Dim _Naslov As Paragraph
        Dim _Zaglavlje As Row
        Dim _Red As Row

        ' The font is cloned so changes made later through the measurer do not reach the shared
        ' column-header font.
        _TM.Font = _FontZaglavlje.Clone


        'Velicina stupca iznosa 
        _Velicina_stupca_iznos = (Unit.FromMillimeter(_PrintableArea).Millimeter - _TM.MeasureString("AAA" & Format(Now, "dd.MM.yyyy") & "AAA", UnitType.Millimeter).Width - _TM.MeasureString("Broj  AAA", UnitType.Millimeter).Width - _TM.MeasureString("UkupnoAAAAAAAAA", UnitType.Millimeter).Width) / _BrojStupaca

        ' The main title is centred, bold, and has 6 points of space above and below.
        _Naslov = _Sekcija.AddParagraph("PREGLED DNEVNIH UTRŽAKA PREMA NAČINU PLAĆANJA")
        _Naslov.Format.Font = _FontZaglavlje.Clone
        _Naslov.Format.Alignment = ParagraphAlignment.Center
        _Naslov.Format.SpaceBefore = Unit.FromPoint(6)
        _Naslov.Format.SpaceAfter = Unit.FromPoint(6)


        ' The first period line always starts on 1 January of the start date's year. The second
        ' line shows the exact requested range, and only that second paragraph gets the body font.
        _Naslov = _Sekcija.AddParagraph("ISPIS PO OBRAČUNSKOM PERIODU OD " & Format(New Date(_DatumOd.Year, 1, 1), "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
        _Naslov = _Sekcija.AddParagraph("ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
        _Naslov.Format.Font = _FontTekst.Clone
        ' The last heading line names the sales system chosen by _Veleprodaja.
        If _Veleprodaja = True Then
            _Naslov = _Sekcija.AddParagraph("Sustav : VELEPRODAJA")
        Else
            _Naslov = _Sekcija.AddParagraph("Sustav : MALOPRODAJA")
        End If

        Dim _Tabelica As Table
        Dim kolona As Integer = 0
        Dim _Kolone As Columns


        _Tabelica = _Sekcija.AddTable

        _Kolone = _Tabelica.Columns

        ' The date column is sized to a formatted date padded with "AAA" on both sides, and the
        ' Broj column to "Broj  AAA". These are the same strings subtracted when the amount width
        ' was computed.
        _Tabelica.AddColumn(Unit.FromMillimeter(_TM.MeasureString("AAA" & Format(Now, "dd.MM.yyyy") & "AAA", UnitType.Millimeter).Width))
        _Tabelica.AddColumn(Unit.FromMillimeter(_TM.MeasureString("Broj  AAA", UnitType.Millimeter).Width))
        Dim _Sum_kolone() As Decimal
        ' Each amount column gets an equal share of the leftover width and right-aligned text. For
        ' example, 180 mm minus 30, 15 and 35 mm leaves 100 mm, which over 4 amount columns gives
        ' 25 mm each.
        For i = 3 To kPrintanje.Tablica.Columns.Count - 1
            _Tabelica.AddColumn(Unit.FromMillimeter(_Velicina_stupca_iznos)).Format.Alignment = ParagraphAlignment.Right
        Next
        _Tabelica.AddColumn(Unit.FromMillimeter(_TM.MeasureString("UkupnoAAAAAAAAA", UnitType.Millimeter).Width)).Format.Alignment = ParagraphAlignment.Right

        'NAZIVI  kolona  / Zaglavlje  tabele 
        _Zaglavlje = _Tabelica.AddRow
        ' Header cells are filled left to right with kolona as the running cell index. Amount
        ' headers reuse the DataTable column names.
        _Zaglavlje.Format.Font = _FontZaglavlje.Clone
        _Zaglavlje.Cells(kolona).AddParagraph("Datum")
        kolona = kolona + 1
        _Zaglavlje.Cells(kolona).AddParagraph("Broj")
        kolona = kolona + 1

        For i = 3 To kPrintanje.Tablica.Columns.Count - 1
            _Zaglavlje.Cells(kolona).AddParagraph(kPrintanje.Tablica.Columns.Item(i).ColumnName)
            kolona = kolona + 1
        Next
        _Zaglavlje.Cells(kolona).AddParagraph("Ukupno")
        'HEADER - linija preko 
        _Zaglavlje.Borders.Top.Visible = True
        _Zaglavlje.Borders.Bottom.Visible = True
        _Zaglavlje.Borders.Bottom.Width = 1
        _Zaglavlje.Borders.Top.Width = 1
        'HEADER TABELE
        'DONOS  IZ PRETHODNOG RAZDOBLJA
        'ovdje raèunamo red s donosom i sumu svih stupaca cijelog razdoblja
        'pravimo niz -> sumu + redak donosa
        Dim pomo As Integer = 1
        ' This loop runs Count-2 times and leaves an array of Count-2 zeros. Indexes 0 to Count-4
        ' hold the amount columns, using DataTable index minus 3, and the last index holds Ukupno.
        ' With 6 columns, amounts 3, 4 and 5 use indexes 0, 1 and 2, and Ukupno uses index 3.
        For i = 2 To kPrintanje.Tablica.Columns.Count - 1
            ReDim Preserve _Sum_kolone(0 To pomo - 1)
            _Sum_kolone.SetValue(New Decimal(0), pomo - 1)
            pomo = pomo + 1
        Next
        _Red = _Tabelica.AddRow
        _Red.Format.Font = _FontZaglavlje.Clone
        ' The label spans the Datum and Broj cells, so the sums start at cell 2.
        _Red.Cells(0).MergeRight = 1
        _Red.Cells(0).AddParagraph("Donos iz prethodnog razdoblja")
        _Red.Borders.Bottom.Visible = True
        'OVDJE RACUNAMO SUMU STUPACA VEC DIREKTNO IZ DATATABLE-a 

        kolona = 2
        Dim _SumaReda As Decimal
        For i = 3 To kPrintanje.Tablica.Columns.Count - 1
            Try
                ' Each carry-forward sum covers rows dated before a cut-off one second before
                ' midnight of _DatumOd. When no row matches, Compute returns DBNull, the Decimal
                ' assignment throws, and the Catch prints 0.00.
                _SumaReda = kPrintanje.Tablica.Compute("SUM([" & kPrintanje.Tablica.Columns.Item(i).ColumnName & "])", "[" & kPrintanje.Tablica.Columns.Item(i).ColumnName & "] IS NOT NULL AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True))
            Catch ex As Exception
                _SumaReda = 0.00
            End Try
            _Red.Cells(kolona).AddParagraph(FormatNumber(_SumaReda, 2))
            kolona = kolona + 1
        Next
        ' The carry-forward for the final column sums the DataTable column named Ukupno with the
        ' same date cut-off.
        Try
            'KOD STAUCA  UKUPNO  na kraju
            _SumaReda = kPrintanje.Tablica.Compute("SUM([Ukupno])", "[Ukupno] IS NOT NULL AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True))
        Catch ex As Exception
            _SumaReda = 0.00
        End Try

        _Red.Cells(kolona).AddParagraph(FormatNumber(_SumaReda, 2))

        Dim _RedoviStavki() As DataRow
        ' The detail rows are those after the same cut-off, sorted by Datum. The selection has
        ' only this lower bound.
        _RedoviStavki = kPrintanje.Tablica.Select("Datum > " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True), "Datum")
        For i = 0 To _RedoviStavki.Length - 1

            kolona = 0
            _Red = _Tabelica.AddRow

            _Red.Format.Font = _FontTekst.Clone

            ' Datum and Broj are read by column name, not by position.
            _Red.Cells(kolona).AddParagraph(Format(_RedoviStavki(i).Item("Datum"), "dd.MM.yyyy"))
            kolona = kolona + 1
            _Red.Cells(kolona).AddParagraph(_RedoviStavki(i).Item("Broj").ToString)
            kolona = kolona + 1

            ' ovo mi treba da bih znao do kojeg stupca idem 
            For a = 3 To kPrintanje.Tablica.Columns.Count - 1
                ' Each amount is printed with two decimals and added to its running sum at index
                ' a-3. These sums cover the detail rows only, not the carry-forward.
                _Red.Cells(kolona).AddParagraph(FormatNumber(_RedoviStavki(i).Item(a), 2))
                kolona = kolona + 1
                _Sum_kolone(a - 3) = _Sum_kolone(a - 3) + CDec(_RedoviStavki(i).Item(a))
            Next
            _Red.Cells(kolona).AddParagraph(FormatNumber(_RedoviStavki(i).Item("Ukupno"), 2))
            ' The row's Ukupno value goes into the last array slot, which the amount indexes never
            ' reach.
            _Sum_kolone(_Sum_kolone.Length - 1) = _Sum_kolone(_Sum_kolone.Length - 1) + CDec(_RedoviStavki(i).Item("Ukupno"))
            'Linija ispod zadnjeg reda
            _Red.Borders.Bottom.Visible = True

        Next
        'ODAVDJE UKUPNO  
        _Red = _Tabelica.AddRow
        ' The total row prints the running sums, so it totals only the detail lines listed above
        ' it.
        _Naslov = _Red.Cells(0).AddParagraph("UKUPNO : ")
        _Naslov.Format.Alignment = ParagraphAlignment.Right
        _Naslov.Format.Font.Bold = True
        _Red.Cells(0).MergeRight = 1
        kolona = 2

        For i = 3 To kPrintanje.Tablica.Columns.Count - 1
            _Red.Cells(kolona).AddParagraph(FormatNumber(_Sum_kolone(i - 3), 2))
            kolona = kolona + 1

        Next
        'u zadnjem redu ispisujemo zadnju sumu
        _Red.Cells(kolona).AddParagraph(FormatNumber(_Sum_kolone(_Sum_kolone.Length - 1), 2))
        _Red.Borders.Top.Visible = True
        _Red.Borders.Bottom.Visible = True
        _Red.Borders.Bottom.Width = 1
        _Red.Borders.Top.Width = 1
        'UKUPNO  OD DO 
        _Red = _Tabelica.AddRow
        _Naslov.Format.Alignment = ParagraphAlignment.Right
        _Naslov.Format.Font.Bold = True
        _Naslov = _Red.Cells(0).AddParagraph("UKUPNO OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
        _Naslov.Format.Alignment = ParagraphAlignment.Right
        _Naslov.Format.Font.Bold = True
        _Red.Cells(0).MergeRight = 1

        kolona = 2
        Dim _SumaStupca As Decimal
        ' The grand total sums every row in the DataTable with no date filter, so it covers the
        ' carry-forward plus the detail rows. A column with no values again prints 0.00 through
        ' the Catch.
        For i = 3 To kPrintanje.Tablica.Columns.Count - 1
            Try
                _SumaStupca = kPrintanje.Tablica.Compute("SUM([" & kPrintanje.Tablica.Columns.Item(i).ColumnName & "])", "[" & kPrintanje.Tablica.Columns.Item(i).ColumnName & "] IS NOT NULL")
            Catch ex As Exception
                _SumaStupca = 0.00
            End Try

            _Red.Cells(kolona).AddParagraph(FormatNumber(_SumaStupca, 2))
            kolona = kolona + 1
        Next
        Try
            'KOD STAUCA  UKUPNO  na kraju
            _SumaStupca = kPrintanje.Tablica.Compute("SUM([Ukupno])", "[Ukupno] IS NOT NULL")
        Catch ex As Exception
            _SumaStupca = 0.00
        End Try


        _Red.Cells(kolona).AddParagraph(FormatNumber(_SumaStupca, 2))

        _Red.Borders.Top.Visible = True
        _Red.Borders.Bottom.Visible = True
        _Red.Borders.Bottom.Width = 1
        _Red.Borders.Top.Width = 1

        ' The footer text comes from DajFooterStringFaktura, and the paragraph's top border takes
        ' the footer font colour.
        _Naslov = _Sekcija.Footers.Primary.AddParagraph(DajFooterStringFaktura())
        _Naslov.Format.Borders.Top.Color = _FontFooter.Color
        _Naslov.Format.Alignment = ParagraphAlignment.Center
        _Naslov.Format.Font = _FontFooter.Clone

        Try
            ' Any existing file at the path is deleted first. Any failure while deleting,
            ' rendering or saving ends in the Catch, which shows a message box and returns False.
            If File.Exists(_filename) = True Then File.Delete(_filename)
            If file_format = 0 Then

                ' The True argument asks the PDF renderer for Unicode output, which the Croatian
                ' characters in the headings need.
                Dim _DocumentRenderer As New MigraDoc.Rendering.PdfDocumentRenderer(True)
                _DocumentRenderer.Document = _Dokument


                _DocumentRenderer.RenderDocument()
                _DocumentRenderer.Save(_filename)
            Else


                ' The RTF renderer writes straight to _filename, with Nothing as the working
                ' directory argument.
                Dim PDF As New MigraDoc.RtfRendering.RtfDocumentRenderer
                PDF.Render(_Dokument, _filename, Nothing)

            End If

            OtvoriDatoteku(_filename)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function


End Class
