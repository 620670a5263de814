' Builds a stock-status report as a MigraDoc document and writes it to a PDF or RTF file. Page
' format and orientation come from the printer settings, and fonts are copied from the
' bPredlozakFaktura and bOpcijeOperater objects of the partial class. Column widths are measured
' before any content is added, and the page header is built through OstaloHeader. A two-row merged
' header is followed by one row per row of kPrintanje.Tablica, and a second table holds the totals
' gathered in that loop. The output is saved only after the whole document is complete, and then
' the saved result is opened.
Imports MigraDoc
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel.Tables

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True once the document is saved and opened, and False when deleting, rendering or
    ''' saving throws. In that case the message is shown to the user. A file_format of 0 gives PDF
    ''' and any other value gives RTF. Exceptions thrown before the Try block, for example by CDec
    ''' on a missing amount, are not caught here and reach the caller.
    ''' </summary>
    Public Function ExportRobnoStanje(_filename As String, file_format As Integer, _DatumOd As Date, _datumDo As Date, _NabCijenaAVG As Boolean, _PostavkePrintera As PrinterSettings, kPrintanje As Printanje) As Boolean
        Dim okvir As New Document

        okvir.Info.Author = "inFarkturiranje"
        ' Chr(13) & Chr(10) puts a CR LF line break between the two parts of the metadata comment.
        okvir.Info.Comment = "inFarkturiranje 1.0" & Chr(13) & Chr(10) & "http://www.invoice-app.example"
        ' Orientation follows the printer's default page settings, so the same call gives a
        ' portrait or a landscape report depending on the printer.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            okvir.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            okvir.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Maps the System.Drawing paper kind to a MigraDoc page format, and rotated, extra, plus
        ' and transverse variants collapse to their base size. The kinds with empty cases, and any
        ' kind not listed at all, leave PageFormat at the value the new Document already carries.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case System.Drawing.Printing.PaperKind.A2
                okvir.DefaultPageSetup.PageFormat = PageFormat.A2
            Case System.Drawing.Printing.PaperKind.A3, System.Drawing.Printing.PaperKind.A3Rotated, System.Drawing.Printing.PaperKind.A3Extra, System.Drawing.Printing.PaperKind.A3ExtraTransverse, System.Drawing.Printing.PaperKind.A3Transverse
                okvir.DefaultPageSetup.PageFormat = PageFormat.A3
            Case System.Drawing.Printing.PaperKind.A4, System.Drawing.Printing.PaperKind.A4Plus, System.Drawing.Printing.PaperKind.A4Rotated, System.Drawing.Printing.PaperKind.A4Small, System.Drawing.Printing.PaperKind.A4Transverse, System.Drawing.Printing.PaperKind.A4Extra
                okvir.DefaultPageSetup.PageFormat = PageFormat.A4
            Case System.Drawing.Printing.PaperKind.A5, System.Drawing.Printing.PaperKind.A5Extra, System.Drawing.Printing.PaperKind.A5Rotated, System.Drawing.Printing.PaperKind.A5Transverse
                okvir.DefaultPageSetup.PageFormat = PageFormat.A5
            Case System.Drawing.Printing.PaperKind.A6, System.Drawing.Printing.PaperKind.A6Rotated
                okvir.DefaultPageSetup.PageFormat = PageFormat.A6
            Case System.Drawing.Printing.PaperKind.B5, System.Drawing.Printing.PaperKind.B5Envelope, System.Drawing.Printing.PaperKind.B5Extra, System.Drawing.Printing.PaperKind.B5JisRotated, System.Drawing.Printing.PaperKind.B5Transverse
                okvir.DefaultPageSetup.PageFormat = PageFormat.B5
            Case System.Drawing.Printing.PaperKind.Ledger
                okvir.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case System.Drawing.Printing.PaperKind.Legal, System.Drawing.Printing.PaperKind.LegalExtra
                okvir.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case System.Drawing.Printing.PaperKind.Letter, System.Drawing.Printing.PaperKind.LetterExtra, System.Drawing.Printing.PaperKind.LetterExtraTransverse, System.Drawing.Printing.PaperKind.LetterPlus, System.Drawing.Printing.PaperKind.LetterTransverse, System.Drawing.Printing.PaperKind.LetterRotated, System.Drawing.Printing.PaperKind.LetterSmall
                okvir.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case System.Drawing.Printing.PaperKind.Standard11x17
                okvir.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case System.Drawing.Printing.PaperKind.Tabloid
            Case System.Drawing.Printing.PaperKind.Statement
            Case System.Drawing.Printing.PaperKind.Executive
            Case System.Drawing.Printing.PaperKind.B4
            Case System.Drawing.Printing.PaperKind.Folio
            Case System.Drawing.Printing.PaperKind.Quarto
            Case System.Drawing.Printing.PaperKind.Standard10x14
            Case System.Drawing.Printing.PaperKind.TabloidExtra
            Case System.Drawing.Printing.PaperKind.APlus
            Case System.Drawing.Printing.PaperKind.BPlus
            Case System.Drawing.Printing.PaperKind.JapaneseDoublePostcard
            Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber2
            Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber3
            Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case System.Drawing.Printing.PaperKind.B4JisRotated
            Case System.Drawing.Printing.PaperKind.JapanesePostcardRotated
            Case System.Drawing.Printing.PaperKind.JapaneseDoublePostcardRotated
        End Select

        Dim _unit_w As Unit
        Dim _unit_h As Unit
        ' Reads the dimensions of the chosen format into _unit_w and _unit_h, which are then set
        ' explicitly as the page size and later used to derive the usable width.
        PageSetup.GetPageSize(okvir.DefaultPageSetup.PageFormat, _unit_w, _unit_h)

        okvir.DefaultPageSetup.PageHeight = _unit_h        ' definiraj ukupnu visinu
        okvir.DefaultPageSetup.PageWidth = _unit_w         ' definiraj ukupnu širinu

        'Postavi fontove za dokument i dokument stilove (inace je Arial, 10)
        Dim fontFakturaV As MigraDoc.DocumentObjectModel.Font
        Dim fontMedium As MigraDoc.DocumentObjectModel.Font
        Dim fontMali_Norm As MigraDoc.DocumentObjectModel.Font
        Dim fontMali_Bold As MigraDoc.DocumentObjectModel.Font

        ' Font Faktura veliki
        fontFakturaV = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        ' The MigraDoc Font constructor takes only a name and a size, so style flags and colour
        ' are copied one by one from the template font.
        fontFakturaV.Bold = bPredlozakFaktura.FakturaFontV.Bold
        fontFakturaV.Underline = bPredlozakFaktura.FakturaFontV.Underline
        fontFakturaV.Italic = bPredlozakFaktura.FakturaFontV.Italic
        ' Builds the colour from the ARGB parts of the template's header colour, keeping its
        ' alpha.
        fontFakturaV.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        ' Font IzvjestajFontV veliki
        fontMedium = New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        fontMedium.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        fontMedium.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        fontMedium.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        fontMedium.Color = Colors.Black

        ' Font IzvjestajFontM mali
        fontMali_Norm = New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        fontMali_Norm.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        fontMali_Norm.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        fontMali_Norm.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        fontMali_Norm.Color = Colors.Black

        ' Font IzvjestajFontM mali - Bold Header
        fontMali_Bold = New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        fontMali_Bold.Bold = True
        fontMali_Bold.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        fontMali_Bold.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        fontMali_Bold.Color = Colors.Black

        ' Font Pocetak
        Dim fontPocetak As MigraDoc.DocumentObjectModel.Font
        ' This font takes its face from the template's FakturaFontF and its colour from the footer
        ' colour.
        fontPocetak = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        fontPocetak.Bold = bPredlozakFaktura.FakturaFontF.Bold
        fontPocetak.Underline = bPredlozakFaktura.FakturaFontF.Underline
        fontPocetak.Italic = bPredlozakFaktura.FakturaFontF.Italic
        fontPocetak.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Definiraj stilove.
        DefinirajStilove(okvir, _PostavkePrintera, fontFakturaV, fontMali_Norm, fontPocetak)

        Dim iWidth As Double


        ' The page size stays in the portrait dimensions returned by GetPageSize, so in landscape
        ' the usable width is the page height less the left and right margins.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            iWidth = _unit_h.Millimeter - (okvir.DefaultPageSetup.RightMargin.Millimeter + okvir.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            iWidth = _unit_w.Millimeter - (okvir.DefaultPageSetup.RightMargin.Millimeter + okvir.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        ' Postavi nazive dokumenta
        okvir.Info.Title = "Robno stanje"
        okvir.Info.Subject = "Robno stanje"
        okvir.Info.Author = "inFarkturiranje"

        ' The measurer starts with the small body font, so column widths match the text the data
        ' cells will actually use.
        Dim tm As New TextMeasurement(fontMali_Norm)
        Dim lw1 As Double = 0
        Dim lw2 As Double = 0
        Dim smallWidth As Double = 0

        ' Prvi stupac - Datum
        lw1 += tm.MeasureString(Format(Now, "dd.MM.yy") & "AA" _
                  , UnitType.Millimeter).Width

        'Drugi stupac
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            ' In landscape, each of the seven numeric columns is wide enough for the measured
            ' sample word, and the name column takes the rest of the width after eight such
            ' widths.
            smallWidth = tm.MeasureString("APOTRAŽUJEA", UnitType.Millimeter).Width
            lw2 = iWidth - smallWidth * 8
        Else
            ' In portrait, the space after the first column is split into nine parts. For example,
            ' iWidth = 180 mm and lw1 = 20 mm give smallWidth ≈ 17.78 mm and lw2 = 180 − 142.22 ≈
            ' 37.78 mm.
            smallWidth = (iWidth - lw1) / 9
            lw2 = iWidth - smallWidth * 8
        End If

        ' Switches the measurer to a copy of the large header font before it is passed to
        ' OstaloHeader, so header text is measured in that font.
        tm.Font = fontFakturaV.Clone()

        Dim section As Section

        ' Prvi i osnovni Section
        section = okvir.AddSection()

        ' Zaglavlje
        Dim v_margin As Double
        ' OstaloHeader fills the section header and returns a height in millimetres, which becomes
        ' the top margin so body text starts below the header.
        v_margin = OstaloHeader(section, tm, iWidth)
        ' Postavi margine gornje
        section.PageSetup.TopMargin = Unit.FromMillimeter(v_margin)

        ' Select rows in Printanje.Tablica
        kPrintanje.Tablica.Select()

        Dim paragraph As Paragraph

        paragraph = section.AddParagraph("ROBNO STANJE")
        ' Two centimetres of space separate the title from the header area; the font set below
        ' overrides the font from the "Heading1" style.
        paragraph.Format.SpaceBefore = Unit.FromCentimeter(2)
        paragraph.Style = "Heading1"

        paragraph.Format.Font = fontMedium.Clone()
        paragraph.Format.Font.Color = Colors.Black
        paragraph.Format.Font.Bold = True

        ' Keeps the title on the same page as the period line that follows it.
        paragraph.Format.KeepWithNext = True


        Dim paragraph1 As Paragraph
        ' Both dates use four-digit years, unlike the two-digit sample used for measuring the
        ' first column.
        paragraph1 = section.AddParagraph("Za period od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_datumDo, "dd.MM.yyyy"))
        paragraph1.Format.KeepWithNext = True
        paragraph1.Format.Font = fontMali_Norm.Clone()
        paragraph1.Format.Alignment = ParagraphAlignment.Left

        paragraph1.Format.KeepWithNext = True

        Dim SifraDok As String = String.Empty

        ' Running totals of the incoming and outgoing values, filled only inside the row loop and
        ' printed in the summary table.
        Dim sum_nab_ulazi As Decimal = 0
        Dim sum_nab_izlazi As Decimal = 0

        Dim T As Table
        T = section.AddTable()
        T.Style = "Table"
        Dim _columns As Columns = T.Columns

        Dim r_col_span As Integer

        ' Nine columns: code, name, three quantity columns (in, out, balance), price, and three
        ' value columns (in, out, balance). The widths must add up the same way in the summary
        ' table below.
        T.AddColumn(Unit.FromMillimeter(lw1))
        T.AddColumn(Unit.FromMillimeter(lw2))
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right

        r_col_span = 0

        ' Zaglavlje tabele 1. red
        Dim _row As Row = T.AddRow()
        ' r_col_span holds a cell index, not a span. It steps past cells that are covered by the
        ' merges set up after both header rows exist.
        _row.Format.Font = fontMali_Norm.Clone()
        _row.VerticalAlignment = VerticalAlignment.Center

        ' Šifra artikla
        Dim _cell0 As Cell = _row.Cells(r_col_span)
        Dim paragraph2 As Paragraph = _cell0.AddParagraph("ŠIFRA")
        paragraph2.Format.Font.Bold = True
        _cell0.Borders.Left.Width = 1

        ' Naziv artikla
        r_col_span += 1
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("NAZIV")
        paragraph2.Format.Font.Bold = True
        _cell0.Borders.Left.Width = 1


        ' Količina
        r_col_span += 1
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("KOLIČINA")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Nab. cijena (nab_cijena)
        r_col_span += 3
        ' Index 2 + 3 = 5 skips cells 3 and 4, which are covered by the quantity heading merged
        ' across three columns.
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("Nab. cijena")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Nab. vrijednost (nab_iznos)
        r_col_span += 1
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("VRIJEDNOST")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1


        ' Zaglavlje tabele - 2. red
        _row = T.AddRow()
        ' The second header row starts at index 2 because cells 0 and 1 are merged down from the
        ' first row.
        _row.Format.Font = fontMali_Norm.Clone()

        ' Ulaz
        r_col_span = 2
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("Ulaz")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Izlaz
        r_col_span += 1
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("Izlaz")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Saldo
        r_col_span += 1
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("Saldo")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Vrijednost ulaza
        r_col_span += 2
        ' Index 4 + 2 = 6 skips cell 5, which holds the price heading merged down from the first
        ' row.
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("Ulaza")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Vrijednost izlaza
        r_col_span += 1
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("Izlaza")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Vrijednost saldo
        r_col_span += 1
        _cell0 = _row.Cells(r_col_span)
        paragraph2 = _cell0.AddParagraph("Saldo")
        paragraph2.Format.Font.Bold = True
        paragraph2.Format.Alignment = ParagraphAlignment.Center
        _cell0.Borders.Left.Width = 1

        ' Merge cells
        Dim _row_loc As Row
        _row_loc = T.Rows(0)
        ' MergeDown = 1 spans two rows and MergeRight = 2 spans three columns, so the quantity
        ' heading covers cells 2–4 and the value heading covers 6–8 above the sub-headings of the
        ' second row.
        _row_loc.Cells(0).MergeDown = 1    ' Sifra
        _row_loc.Cells(1).MergeDown = 1    ' Naziv
        _row_loc.Cells(2).MergeRight = 2      ' Kolicina
        _row_loc.Cells(5).MergeDown = 1    ' Nab cijena
        _row_loc.Cells(6).MergeRight = 2       ' Nab vrijednost

        Dim _dr As DataRow
        ' Adds one table row per data row. An empty table leaves only the two header rows, and
        ' both totals stay 0.
        For iRows = 0 To kPrintanje.Tablica.Rows.Count - 1
            _dr = kPrintanje.Tablica.Rows(iRows)

            ' Data rows
            r_col_span = 0
            _row = T.AddRow()
            _row.Format.Font = fontMali_Norm.Clone()

            ' Šifra
            _cell0 = _row.Cells(r_col_span)
            _cell0.AddParagraph(_dr("Sifra").ToString)     ' kolona

            ' Naziv
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            _cell0.AddParagraph(_dr("Naziv").ToString)     ' kolona

            ' Količina
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            ' FormatNumber rounds to two decimals and groups digits according to the current
            ' regional settings, so the printed text depends on the machine's culture.
            _cell0.AddParagraph(FormatNumber(_dr("Ulaz"), 2))     ' kolona

            ' Količina Izlaz
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            _cell0.AddParagraph(FormatNumber(_dr("Izlaz"), 2))     ' kolona

            ' Količina Saldo
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            _cell0.AddParagraph(FormatNumber(_dr("Stanje"), 2))     ' kolona

            ' Nab. Cijena
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            ' The same flag chooses between the AVG and plain column sets for the price and all
            ' three value columns, so each row and the totals come from one consistent set.
            If _NabCijenaAVG = True Then
                _cell0.AddParagraph(FormatNumber(_dr("NabCijenaAVG"), 2))     ' kolona
            Else
                _cell0.AddParagraph(FormatNumber(_dr("NabCijena"), 2))     ' kolona
            End If

            ' Nab. vrijednost ULAZ
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            If _NabCijenaAVG = True Then
                _cell0.AddParagraph(FormatNumber(_dr("IznosUlazAVG"), 2))     ' kolona
                ' CDec throws on a null or non-numeric value, and because this loop sits outside
                ' the Try block, that exception reaches the caller.
                sum_nab_ulazi += CDec(_dr("IznosUlazAVG"))
            Else
                _cell0.AddParagraph(FormatNumber(_dr("IznosUlaz"), 2))     ' kolona
                sum_nab_ulazi += CDec(_dr("IznosUlaz"))
            End If

            ' Nab. vrijednost IZLAZ
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            If _NabCijenaAVG = True Then
                _cell0.AddParagraph(FormatNumber(_dr("IznosIzlazAVG"), 2))     ' kolona
                sum_nab_izlazi += CDec(_dr("IznosIzlazAVG"))
            Else
                _cell0.AddParagraph(FormatNumber(_dr("IznosIzlaz"), 2))     ' kolona
                sum_nab_izlazi += CDec(_dr("IznosIzlaz"))
            End If

            ' Nab. vrijednost STANJE
            r_col_span += 1
            _cell0 = _row.Cells(r_col_span)
            ' Balance values are printed but not summed; the summary shows the difference of the
            ' in and out totals instead.
            If _NabCijenaAVG = True Then
                _cell0.AddParagraph(FormatNumber(_dr("IznosStanjeAVG"), 2))     ' kolona
            Else
                _cell0.AddParagraph(FormatNumber(_dr("IznosStanje"), 2))     ' kolona
            End If

        Next

        ' SetEdge takes a start column, start row, column count and row count. This gives the top
        ' of the first header row a border of width 2.
        T.SetEdge(0, 0, T.Columns.Count, 1,
          Edge.Top, BorderStyle.Single, 2)

        ' Starting at row 1 with Rows.Count − 1 rows reaches the last row of the table.
        T.SetEdge(0, 1, T.Columns.Count, T.Rows.Count - 1,
             Edge.Bottom, BorderStyle.Single, 1)

        T.SetEdge(0, 1, T.Columns.Count, T.Rows.Count - 1,
          Edge.Box, BorderStyle.Single, 1)

        ' Inner lines get width 0.5, lighter than the outer box set just before.
        T.SetEdge(0, 1, T.Columns.Count, T.Rows.Count - 1,
          Edge.Interior, BorderStyle.Single, 0.5)

        ' A width-1 line under the second header row separates the header from the data.
        T.SetEdge(0, 1, T.Columns.Count, 1,
         Edge.Bottom, BorderStyle.Single, 1)

        ' Row 2 exists only when at least one data row was added; the guard keeps SetEdge inside
        ' the table.
        If T.Rows.Count > 2 Then
            T.SetEdge(0, 2, T.Columns.Count, 1,
             Edge.Bottom, BorderStyle.Single, 1)
        End If

        ' Sada sumarni pregled

        ' Jedna tabela nije dovoljna zato sto se ova broji od pocetka
        T = section.AddTable()
        T.Style = "Table"

        Dim _columns5 As Columns = T.Columns

        ' The same widths as the main table keep the totals aligned under its value columns.
        T.AddColumn(Unit.FromMillimeter(lw1))
        T.AddColumn(Unit.FromMillimeter(lw2))
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right
        T.AddColumn(Unit.FromMillimeter(smallWidth)).Format.Alignment = ParagraphAlignment.Right

        ' Zaglavlje tabele
        _row = T.AddRow()

        ' UKUPNO NABAVA
        _cell0 = _row.Cells(0)
        paragraph2 = _cell0.AddParagraph("UKUPNO NABAVA :")
        paragraph2.Format.Font = fontMali_Norm.Clone()
        paragraph2.Format.Alignment = ParagraphAlignment.Right

        ' With nine columns, MergeRight = 6 joins cells 0–6 for the label, and the value in cell 7
        ' merged one to the right fills cells 7–8.
        _cell0.MergeRight = T.Columns.Count - 3
        ' KeepWith = 2 keeps this row on the same page as the two rows after it, so the three
        ' totals are not split across pages.
        _row.KeepWith = 2

        ' Vrijednost 
        _cell0 = _row.Cells(7)
        paragraph2 = _cell0.AddParagraph(FormatNumber(sum_nab_ulazi, 2))
        paragraph2.Format.Font = fontMali_Norm.Clone()
        paragraph2.Format.Alignment = ParagraphAlignment.Right
        _cell0.MergeRight = 1


        ' Zaglavlje tabele
        _row = T.AddRow()

        ' UKUPNO PRODAJA
        _cell0 = _row.Cells(0)
        paragraph2 = _cell0.AddParagraph("UKUPNO PRODAJA :")
        paragraph2.Format.Font = fontMali_Norm.Clone()
        paragraph2.Format.Alignment = ParagraphAlignment.Right

        _cell0.MergeRight = T.Columns.Count - 3
        _row.KeepWith = 1

        ' Vrijednost 
        _cell0 = _row.Cells(7)
        paragraph2 = _cell0.AddParagraph(FormatNumber(sum_nab_izlazi, 2))
        paragraph2.Format.Font = fontMali_Norm.Clone()
        paragraph2.Format.Alignment = ParagraphAlignment.Right
        _cell0.MergeRight = 1

        ' Zaglavlje tabele
        _row = T.AddRow()

        ' UKUPNO razlika Nabava Prodaja
        _cell0 = _row.Cells(0)
        paragraph2 = _cell0.AddParagraph("SVEUKUPNO (nabava - prodaja) :")
        paragraph2.Format.Font = fontMali_Norm.Clone()
        paragraph2.Format.Alignment = ParagraphAlignment.Right

        _cell0.MergeRight = T.Columns.Count - 3

        ' Vrijednost 
        _cell0 = _row.Cells(7)
        ' For example, 1500.00 in and 1200.00 out print 300.00; when outgoing value exceeds
        ' incoming, the result is negative.
        paragraph2 = _cell0.AddParagraph(FormatNumber(sum_nab_ulazi - sum_nab_izlazi, 2))
        paragraph2.Format.Font = fontMali_Norm.Clone()
        paragraph2.Format.Alignment = ParagraphAlignment.Right
        _cell0.MergeRight = 1

        Try
            ' An existing output file is removed first; if it is open elsewhere, Delete throws and
            ' the method returns False after the message.
            If System.IO.File.Exists(_filename) Then
                System.IO.File.Delete(_filename)
            End If

            ' Prepare the PDF and write it to a file...
            If file_format = 0 Then
                Dim printer As PdfDocumentRenderer
                ' True asks the renderer for Unicode output, so characters such as Š and Č in the
                ' data can be written.
                printer = New PdfDocumentRenderer(True)
                printer.Document = okvir

                printer.RenderDocument()
                printer.Save(_filename)
            Else
                Dim rtf As New RtfDocumentRenderer
                ' Nothing is passed as the working directory for the RTF renderer.
                rtf.Render(okvir, _filename, Nothing)
            End If

            ' Reached only after the output is written, so a failed save never tries to open the
            ' file.
            OtvoriDatoteku(_filename)
            Return True
        Catch ex As Exception
            ' Shows only the exception message to the user; the caller learns of the failure
            ' through the False result.
            MsgBox(ex.Message)
            Return False
        End Try
    End Function


End Class
