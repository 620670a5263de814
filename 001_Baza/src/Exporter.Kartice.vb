' Builds a stock-card report with one card per article row of kPrintanje.Tablica, lays it out with
' MigraDoc, writes it as PDF or RTF and then opens the file. Page format and orientation come from
' the passed printer settings, fonts and colours come from bPredlozakFaktura and bOpcijeOperater,
' and column widths are measured from sample strings in the small report font. Each card prints a
' heading, the article code and unit, then a table with a two-row header followed by the article's
' movements from kPrintanje.TablicaArtikli, with running quantity and value balances. _SveNaJednu
' chooses between one shared section headed by OstaloHeader and one section per card headed by
' FakturaHeader, and _SviZapisi chooses between all records and a date-limited period.
Imports System.Data.SQLite
Imports System.Drawing.Printing
Imports System.IO
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering

Partial Public Class Exporter
    Implements IDisposable

#Region "Kartice"
    ''' <summary>
    ''' Returns True once the file has been written and passed to OtvoriDatoteku. Returns False
    ''' after a message box when deletion, rendering, saving or opening throws. A file_format of 0
    ''' selects PDF and any other value selects RTF. Exceptions raised while the document is being
    ''' built, such as a failed CDec on a row value, happen before the Try block and reach the
    ''' caller.
    ''' </summary>
    Public Function ExportKartice(ByVal file_format As Integer, ByVal _filename As String, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _SviZapisi As Boolean, ByVal _SveNaJednu As Boolean, ByVal _PostavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal kPrintanje As Printanje) As Boolean
        Dim dok As New Document
        dok.Info.Author = "inFarkturiranje"
        dok.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.invoice-app.example"

        ' Only orientation is taken from the printer here; the page size follows from the paper
        ' kind below.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            dok.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            dok.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        ' postavljanje veličine papira
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            ' Rotated, transverse, extra, plus and small variants of a paper kind are grouped with
            ' their base MigraDoc format. A kind with no assignment in this Select keeps whatever
            ' PageFormat the document already had.
            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                dok.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2
                dok.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                dok.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                dok.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                dok.DefaultPageSetup.PageFormat = PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
                dok.DefaultPageSetup.PageFormat = PageFormat.B5
            Case PaperKind.Ledger
                dok.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case PaperKind.Legal, PaperKind.LegalExtra
                dok.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
                dok.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Standard11x17
                dok.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case PaperKind.Tabloid
        End Select

        Dim page_width_unit As Unit
        Dim page_height_unit As Unit

        ' GetPageSize fills the two Unit variables by reference for the chosen format. They are
        ' then written back as PageWidth and PageHeight so the explicit sizes match that format.
        PageSetup.GetPageSize(dok.DefaultPageSetup.PageFormat, page_width_unit, page_height_unit)

        dok.DefaultPageSetup.PageHeight = page_height_unit
        dok.DefaultPageSetup.PageWidth = page_width_unit

        ' definiranje stilova dokumenta
        Dim F_Predlozak As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        ' The template header font copies name, size, style flags and the ARGB header colour from
        ' bPredlozakFaktura. It is passed to DefinirajStilove and later loaded into the text
        ' measurer for the header helpers.
        F_Predlozak.Bold = bPredlozakFaktura.FakturaFontV.Bold
        F_Predlozak.Underline = bPredlozakFaktura.FakturaFontV.Underline
        F_Predlozak.Italic = bPredlozakFaktura.FakturaFontV.Italic
        F_Predlozak.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)
        Dim F_Standard_V As New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        F_Standard_V.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        F_Standard_V.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        F_Standard_V.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        F_Standard_V.Color = Colors.Black
        Dim F_Standard_M As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        F_Standard_M.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        F_Standard_M.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        F_Standard_M.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        F_Standard_M.Color = Colors.Black
        ' F_Bold reuses the small report font but forces bold; it is applied only to the
        ' carried-forward opening row of each card.
        Dim F_Bold As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        F_Bold.Bold = True
        F_Bold.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        F_Bold.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        F_Bold.Color = Colors.Black

        ' The footer colour is reused below as the top-border colour of the footer paragraph.
        Dim F_Footer As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        F_Footer.Bold = bPredlozakFaktura.FakturaFontF.Bold
        F_Footer.Underline = bPredlozakFaktura.FakturaFontF.Underline
        F_Footer.Italic = bPredlozakFaktura.FakturaFontF.Italic
        F_Footer.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' This runs before any section is added, so whatever it sets on the document is already in
        ' place for the sections, paragraphs and tables built below.
        DefinirajStilove(dok, _PostavkePrintera, F_Predlozak, F_Standard_M, F_Footer)

        Dim x_Sirina As Double
        Dim y_Visina As Double

        ' GetPageSize returns portrait dimensions, so in landscape the printed width runs along
        ' the page height and is reduced by the left and right margins. For example, an A4 height
        ' of 297 mm with 20 mm margins on each side gives 257 mm.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            y_Visina = page_height_unit.Millimeter - (dok.DefaultPageSetup.RightMargin.Millimeter + dok.DefaultPageSetup.LeftMargin.Millimeter)
            x_Sirina = y_Visina
        Else
            ' For example, an A4 width of 210 mm with 20 mm margins on each side gives 170 mm. The
            ' margins read are those on DefaultPageSetup at this point.
            x_Sirina = page_width_unit.Millimeter - (dok.DefaultPageSetup.RightMargin.Millimeter + dok.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        dok.Info.Title = "Kartice artikala"
        dok.Info.Subject = "Kartice artikala"
        dok.Info.Author = "inFarkturiranje"

        ' The measurer starts with the small report font so the column widths fit body text. It is
        ' switched to the template font only after those widths are taken.
        Dim measure_Small As New TextMeasurement(F_Standard_M)

        Dim w_small As Double = 0

        ' The date column is as wide as today's date in dd.MM.yy plus the letters "AA", which pad
        ' the eight date characters. Movement dates are printed in the same format, so they fit
        ' this width.
        w_small = w_small + measure_Small.MeasureString(Format(Now(), "dd.MM.yy") & "AA", UnitType.Millimeter).Width

        Dim kolona_1_širina As Double
        Dim kolona_širina As Double

        ' In landscape, each numeric column is as wide as "APOTRAŽUJEA", the widest heading padded
        ' with letters. In portrait, the usable width left after the date column is split into
        ' nine equal parts. Either way, the content column gets the usable width minus eight
        ' numeric widths. For example, portrait with 170 mm usable and a 17 mm date column gives
        ' (170 − 17) / 9 = 17 mm per numeric column and 170 − 136 = 34 mm for content.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            kolona_širina = measure_Small.MeasureString("APOTRAŽUJEA", UnitType.Millimeter).Width
            kolona_1_širina = x_Sirina - (kolona_širina * 8)
        Else
            kolona_širina = (x_Sirina - w_small) / 9
            kolona_1_širina = x_Sirina - (kolona_širina * 8)
        End If

        ' Column widths are already fixed at this point, so this switch only affects what
        ' OstaloHeader or FakturaHeader measure with it.
        measure_Small.Font = F_Predlozak.Clone


        Dim secc As Section

        ' With _SveNaJednu, every card goes into this one section, so cards follow each other on
        ' pages sharing one header, and the footer is added once after the loop.
        If _SveNaJednu = True Then
            secc = dok.AddSection
            'Odredjivanje visine headera
            Dim visina_header As Double
            ' The helper's return value is treated as millimetres and becomes the section's top
            ' margin, so the margin is as tall as the header height the helper reports.
            visina_header = OstaloHeader(secc, measure_Small, x_Sirina)

            secc.PageSetup.TopMargin = Unit.FromMillimeter(visina_header)
        End If

        Dim query() As DataRow

        ' Select with no filter returns every row. The filter keeps only articles whose ImaZapise
        ' is greater than zero.
        If _SviZapisi = True Then
            query = kPrintanje.Tablica.Select()
        Else
            query = kPrintanje.Tablica.Select("ImaZapise > 0")
        End If

        For Score As Integer = 0 To query.Length - 1
            ' In per-card mode each article gets its own section, which MigraDoc starts on a new
            ' page. The section gets its own FakturaHeader height and, after the table, its own
            ' footer.
            If _SveNaJednu = False Then
                secc = dok.AddSection
                Dim visina_header As Double
                visina_header = FakturaHeader(secc, measure_Small, x_Sirina)
                secc.PageSetup.TopMargin = Unit.FromMillimeter(visina_header)
            End If

            Dim row As DataRow = query(Score)
            Dim saldo_artikla As Decimal = 0

            saldo_artikla = 0

            Dim file_name_par As Paragraph

            ' Heading1 is applied, and then the paragraph font is replaced with a clone of the
            ' large report font. Because it is a clone, forcing it black and bold does not alter
            ' F_Standard_V. The 2 cm space before separates consecutive cards when they share a
            ' section.
            file_name_par = secc.AddParagraph("KARTICA ARTIKLA :" & row("Naziv").ToString)

            file_name_par.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(2)
            file_name_par.Style = StyleNames.Heading1
            file_name_par.Format.Font = F_Standard_V.Clone
            file_name_par.Format.Font.Color = Colors.Black
            file_name_par.Format.Font.Bold = True

            ' KeepWithNext chains the heading, the optional period line and the code line to each
            ' other and to the table, so a card's title is not left alone at the foot of a page.
            file_name_par.Format.KeepWithNext = True

            ' The period line is printed only in date-limited mode, matching the movement filter
            ' built below.
            If _SviZapisi = False Then
                Dim period_par As Paragraph
                period_par = secc.AddParagraph("ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))

                period_par.Format.KeepWithNext = True

                period_par.Format.Font = F_Standard_M.Clone
                period_par.Format.Alignment = ParagraphAlignment.Left
                period_par.Format.KeepWithNext = True
            End If

            Dim par As Paragraph

            par = secc.AddParagraph("ŠIFRA : " & row("Sifra").ToString & "       MJERNA JEDINICA : " & row("Mjera").ToString)

            par.Format.Font = F_Standard_M.Clone
            par.Format.Alignment = ParagraphAlignment.Left
            par.Format.KeepWithNext = True

            Dim S_Tabela As Table

            S_Tabela = secc.AddTable

            S_Tabela.Style = "Table"

            Dim cols As Columns = S_Tabela.Columns

            Dim col As Column

            ' There are nine columns: date, content, and seven right-aligned numeric columns with
            ' indexes 2 to 8 for Ulaz, Izlaz, Stanje, Cijena, Duguje, Potražuje and Saldo.
            col = S_Tabela.AddColumn(Unit.FromMillimeter(w_small))
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_1_širina))
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_širina))
            col.Format.Alignment = ParagraphAlignment.Right
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_širina))
            col.Format.Alignment = ParagraphAlignment.Right
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_širina))
            col.Format.Alignment = ParagraphAlignment.Right
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_širina))
            col.Format.Alignment = ParagraphAlignment.Right
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_širina))
            col.Format.Alignment = ParagraphAlignment.Right
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_širina))
            col.Format.Alignment = ParagraphAlignment.Right
            col = S_Tabela.AddColumn(Unit.FromMillimeter(kolona_širina))
            col.Format.Alignment = ParagraphAlignment.Right

            Dim Score_Kolona As Integer = 0
            Dim Rowwine As Row

            Rowwine = S_Tabela.AddRow
            Rowwine.Format.Font = F_Standard_M.Clone
            Rowwine.VerticalAlignment = VerticalAlignment.Center

            Dim cell_datum As Cell
            Dim cell_sadrzaj As Cell
            Dim c_kolicina As Cell
            Dim c_cijena As Cell
            Dim c_ukupno As Cell
            Dim formated_cel As Paragraph

            Score_Kolona = 0

            ' The first header row fills cells 0, 1, 2, 5 and 6. Cells 3, 4, 7 and 8 stay empty
            ' because the MergeRight settings applied later cover them.
            cell_datum = Rowwine.Cells(Score_Kolona)
            cell_datum.AddParagraph("DATUM").Format.Font.Bold = True
            cell_datum.Borders.Left.Width = 1

            Score_Kolona = Score_Kolona + 1

            cell_sadrzaj = Rowwine.Cells(Score_Kolona)
            cell_sadrzaj.AddParagraph("SADRŽAJ").Format.Font.Bold = True
            cell_sadrzaj.Borders.Left.Width = 1

            Score_Kolona = Score_Kolona + 1

            c_kolicina = Rowwine.Cells(Score_Kolona)
            formated_cel = c_kolicina.AddParagraph("KOLIČINA")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            c_kolicina.Borders.Left.Width = 1

            ' The index jumps to 5 because cells 3 and 4 lie under the KOLIČINA group.
            Score_Kolona = 5

            c_cijena = Rowwine.Cells(Score_Kolona)
            formated_cel = c_cijena.AddParagraph("CIJENA")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            c_cijena.Borders.Left.Width = 1

            Score_Kolona = 6

            c_ukupno = Rowwine.Cells(Score_Kolona)
            formated_cel = c_ukupno.AddParagraph("VRIJEDNOST")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            c_ukupno.Borders.Left.Width = 1


            ' The second row holds only the sub-headings under the two groups. Cells 0, 1 and 5
            ' stay empty because the first row's cells are merged down over them.
            Rowwine = S_Tabela.AddRow
            Rowwine.Format.Font = F_Standard_M.Clone

            Score_Kolona = 2

            c_kolicina = Rowwine.Cells(Score_Kolona)
            formated_cel = c_kolicina.AddParagraph("Ulaz")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            c_kolicina.Borders.Left.Width = 1

            Score_Kolona = 3

            Dim c_k_ulaz As Cell
            c_k_ulaz = Rowwine.Cells(Score_Kolona)
            formated_cel = c_k_ulaz.AddParagraph("Izlaz")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            c_k_ulaz.Borders.Left.Width = 1

            Score_Kolona = 4

            Dim c_k_izlaz As Cell
            c_k_izlaz = Rowwine.Cells(Score_Kolona)
            formated_cel = c_k_izlaz.AddParagraph("Stanje")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            c_k_izlaz.Borders.Left.Width = 1


            Score_Kolona = 6

            Dim v_ulaz As Cell
            v_ulaz = Rowwine.Cells(Score_Kolona)
            formated_cel = v_ulaz.AddParagraph("Duguje")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            v_ulaz.Borders.Left.Width = 1

            Score_Kolona = 7

            Dim v_izlaz As Cell
            v_izlaz = Rowwine.Cells(Score_Kolona)
            formated_cel = v_izlaz.AddParagraph("Potražuje")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            v_izlaz.Borders.Left.Width = 1

            Score_Kolona = 8

            Dim v_stanje As Cell
            v_stanje = Rowwine.Cells(Score_Kolona)
            formated_cel = v_stanje.AddParagraph("Saldo")
            formated_cel.Format.Font.Bold = True
            formated_cel.Format.Alignment = ParagraphAlignment.Center
            v_stanje.Borders.Left.Width = 1

            ' Merges are set on row 0 once both rows exist. MergeDown 1 joins DATUM, SADRŽAJ and
            ' CIJENA with the cells below them, and MergeRight 2 spreads KOLIČINA over columns 2–4
            ' and VRIJEDNOST over columns 6–8.
            Rowwine = S_Tabela.Rows(0)

            Rowwine.Cells(0).MergeDown = 1
            Rowwine.Cells(1).MergeDown = 1

            Rowwine.Cells(2).MergeRight = 2

            Rowwine.Cells(5).MergeDown = 1

            Rowwine.Cells(6).MergeRight = 2

            ' Rows.Count is 2 here, so this 1-point bottom edge lies under the header block.
            S_Tabela.SetEdge(0, 0, S_Tabela.Columns.Count, S_Tabela.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

            ' The running quantity and value start from the article's Pocetno and Saldo. CDec
            ' fails if either is DBNull or not numeric.
            Dim kolicina As Decimal = CDec(row("Pocetno"))
            saldo_artikla = CDec(row("Saldo"))

            Dim dr_rows() As DataRow

            ' In date-limited mode, the bounds are widened by one second each way and compared
            ' strictly, so movements stamped exactly at _DatumOd or _datumDo are still included.
            ' Vratidatum supplies the date text for the filter expression.
            Dim uvjet As String = String.Empty

            If _SviZapisi = True Then
                uvjet = "IDArtikal = " & row("ID").ToString
            Else
                uvjet = "IDArtikal = " & row("ID").ToString & " AND Datum > " & Vratidatum(_DatumOd.AddSeconds(-1), True, True) & "AND Datum < " & Vratidatum(_datumDo.AddSeconds(1), True, True)
            End If

            ' Movements are sorted by Datum, with rbr breaking ties, and the running balances
            ' below accumulate in that order.
            dr_rows = kPrintanje.TablicaArtikli.Select(uvjet, "Datum, rbr ASC")

            For o As Integer = 0 To dr_rows.Length - 1
                Dim _row As DataRow = dr_rows(o)

                ' The carried-forward row is written just before the first movement, so an article
                ' with no matching movements shows only the two header rows. The row shows the
                ' starting quantity under Stanje and the starting value under Saldo. Its label is
                ' merged across the date and content cells and aligned right.
                If o = 0 Then
                    Rowwine = S_Tabela.AddRow
                    Rowwine.Format.Font = F_Bold.Clone

                    Score_Kolona = 0

                    Rowwine.Cells(Score_Kolona).AddParagraph("Donos iz prethodnog razdoblja")

                    Score_Kolona = 4

                    Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(kolicina, 3))

                    Score_Kolona = 8

                    Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(saldo_artikla, 2))

                    Rowwine.Cells(0).MergeRight = 1
                    Rowwine.Cells(0).Format.Alignment = ParagraphAlignment.Right

                End If

                Score_Kolona = 0

                Rowwine = S_Tabela.AddRow
                Rowwine.Format.Font = F_Standard_M.Clone

                Rowwine.Cells(Score_Kolona).AddParagraph(Format(_row("Datum"), "dd.MM.yy"))

                Score_Kolona = Score_Kolona + 1

                Rowwine.Cells(Score_Kolona).AddParagraph(_row("Naziv").ToString)

                ' Vrsta -1 replaces both balances, Vrsta 0, 2 and 3 add to them in Ulaz and
                ' Duguje, and Vrsta 1 subtracts in Izlaz and Potražuje. Any other value writes no
                ' quantity or amount and leaves the balances unchanged. For example, starting from
                ' 5 units worth 10.00, a Vrsta 0 row of 3 at 2.00 gives Stanje 8 and Saldo 16.00.
                ' A following Vrsta 1 row of 4 at 2.50 then gives Stanje 4 and Saldo 6.00.
                Select Case CInt(_row("Vrsta"))
                    ' This case sets the balances instead of adding to them, so the
                    ' carried-forward figures and earlier rows stop counting. For example, Pocetno
                    ' 5 followed by a row of 10 at 2.00 gives Stanje 10 and Saldo 20.00.
                    Case -1
                        Score_Kolona = 2

                        Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(_row("Kolicina"), 3))
                        kolicina = CDec(_row("Kolicina"))
                        Score_Kolona = 6
                        Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(CDec(_row("Kolicina")) * CDec(_row("Cijena")), 2))
                        saldo_artikla = CDec(_row("Kolicina")) * CDec(_row("Cijena"))
                    Case 0, 2, 3
                        Score_Kolona = 2

                        Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(_row("Kolicina"), 3))
                        kolicina = kolicina + CDec(_row("Kolicina"))
                        Score_Kolona = 6
                        Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(CDec(_row("Kolicina")) * CDec(_row("Cijena")), 2))
                        saldo_artikla = saldo_artikla + CDec(_row("Kolicina")) * CDec(_row("Cijena"))

                    Case 1
                        Score_Kolona = 3

                        Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(_row("Kolicina"), 3))
                        kolicina = kolicina - CDec(_row("Kolicina"))
                        Score_Kolona = 7
                        Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(CDec(_row("Kolicina")) * CDec(_row("Cijena")), 2))
                        saldo_artikla = saldo_artikla - CDec(_row("Kolicina")) * CDec(_row("Cijena"))
                End Select

                ' Every movement row, whatever its Vrsta, prints the running quantity, its own
                ' Cijena and the running value. FormatNumber rounds these to 3 and 2 decimals
                ' using the regional number format.
                Score_Kolona = 4
                Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(kolicina, 3))
                Score_Kolona = 5
                Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(CDec(_row("Cijena")), 2))
                Score_Kolona = 8
                Rowwine.Cells(Score_Kolona).AddParagraph(FormatNumber(saldo_artikla, 2))

            Next

            ' Borders are set after all rows exist so they cover the data as well. The 1-point
            ' header rules under rows 0 and 1 are applied after the 0.5-point interior lines, so
            ' they replace those thinner lines.
            S_Tabela.SetEdge(0, 0, S_Tabela.Columns.Count, S_Tabela.Rows.Count, Edge.Box, BorderStyle.Single, 1)
            S_Tabela.SetEdge(0, 0, S_Tabela.Columns.Count, S_Tabela.Rows.Count, Edge.Interior, BorderStyle.Single, 0.5)
            S_Tabela.SetEdge(0, 0, S_Tabela.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)
            S_Tabela.SetEdge(0, 1, S_Tabela.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)

            ' In per-card mode each section receives its own footer paragraph inside the loop.
            If _SveNaJednu = False Then
                Dim par_f As Paragraph

                par_f = secc.Footers.Primary.AddParagraph(DajFooterStringFaktura())

                par_f.Format.Borders.Top.Color = F_Footer.Color
                par_f.Format.Alignment = ParagraphAlignment.Center
                par_f.Format.Font = F_Footer.Clone
            End If

        Next

        ' Here secc is the single shared section, so this one primary footer serves every page of
        ' the report.
        If _SveNaJednu = True Then
            Dim par_f As Paragraph

            par_f = secc.Footers.Primary.AddParagraph(DajFooterStringFaktura())

            par_f.Format.Borders.Top.Color = F_Footer.Color
            par_f.Format.Alignment = ParagraphAlignment.Center
            par_f.Format.Font = F_Footer.Clone
        End If

        ' printanje

        Try
            ' File deletion
            If System.IO.File.Exists(_filename) = True Then
                ' The existing file is removed before rendering. If it is locked, Delete throws,
                ' and the method returns False without writing anything.
                System.IO.File.Delete(_filename)
            End If
            ' File generation

            If file_format = 0 Then
                ' The renderer is created with True for Unicode output, so letters such as Š, Č
                ' and Ž in the headings can be rendered.
                Dim renderer = New PdfDocumentRenderer(True)
                renderer.Document = dok
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                Dim renderer = New RtfDocumentRenderer()
                ' The RTF renderer writes straight to _filename, with Nothing passed for the
                ' working directory.
                renderer.Render(dok, _filename, Nothing)
            End If

            ' This runs only after a successful write. An exception thrown here is still caught
            ' and returns False, even though the file already exists.
            OtvoriDatoteku(_filename)

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

#End Region

End Class
