' Builds a partner ledger report with MigraDoc and saves it as a PDF or RTF file, which is then
' opened. ExportKarticePartnera maps the printer's paper kind and orientation onto the page setup.
' It builds fonts from the invoice template and the operator's report options, and applies shared
' styles through DefinirajStilove. Each row of kPrintanje.Tablica yields a titled table: opening
' balances come from that row, and detail lines come from the matching rows of
' kPrintanje.TablicaArtikli, with running totals kept in class-level decimal fields. Partners are
' written either into one shared section or each into its own section with its own header and
' footer.
Imports System.Data.OleDb
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Fields
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.Record
Imports NPOI.HSSF.Model
Imports NPOI.HSSF.UserModel
Imports NPOI.HPSF
Imports NPOI.POIFS
Imports NPOI.Util
Imports ExcelExportLib
Imports Baza.Ispis
Imports Tipovi.Partner
Imports Tipovi.RTProgress
Partial Public Class Exporter
    Implements IDisposable


    ''' <summary>
    ''' Writes one ledger table per partner row. file_format 0 renders PDF and any other value
    ''' renders RTF. _SviZapisi True drops the period line and the carry-forward row. _SveNaJednu
    ''' True puts every partner into one section. _FilterPlacanje chooses which detail rows are
    ''' listed. It returns True once the file is saved and opened, and False after showing the
    ''' message of an exception raised while saving. Exceptions thrown while the layout is being
    ''' built are not caught here.
    ''' </summary>
    Public Function ExportKarticePartnera(ByVal _filename As String, file_format As Integer, ByVal _DatumOd As DateTime, ByVal _datumDo As DateTime, ByVal _SviZapisi As Boolean, ByVal _SveNaJednu As Boolean, ByVal _FilterPlacanje As Integer, ByVal _PostavkePrintera As System.Drawing.Printing.PrinterSettings, ByVal kPrintanje As Printanje) As Boolean
        Dim doc As New Document()
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = "inFarkturiranje 1.0" & ControlChars.NewLine & "http://www.product.example"

        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            doc.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Several printer paper variants collapse onto one MigraDoc format; for example, A4Rotated
        ' and A4Small both give PageFormat.A4.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case System.Drawing.Printing.PaperKind.A4, Printing.PaperKind.A4Small, Printing.PaperKind.A4Extra, Printing.PaperKind.A4Transverse, Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A4
            Case System.Drawing.Printing.PaperKind.A2
                doc.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra, Printing.PaperKind.A3Transverse, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Printing.PaperKind.A5, Printing.PaperKind.A5Transverse, Printing.PaperKind.A5Extra, Printing.PaperKind.A5Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Transverse, Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Printing.PaperKind.Ledger
                doc.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Printing.PaperKind.Letter, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterExtra, Printing.PaperKind.LetterTransverse, Printing.PaperKind.LetterExtraTransverse, Printing.PaperKind.LetterPlus, Printing.PaperKind.LetterRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Printing.PaperKind.Standard11x17
                doc.DefaultPageSetup.PageFormat = PageFormat.P11x17
            ' These kinds, like any kind not listed, leave the document's default page format
            ' unchanged.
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

        Dim visina As Unit, sirina As Unit
        ' GetPageSize fills the width and height for the chosen format. They are written back so
        ' that PageWidth and PageHeight are explicit, and they are reused below for the usable
        ' width.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, sirina, visina)
        doc.DefaultPageSetup.PageHeight = visina
        doc.DefaultPageSetup.PageWidth = sirina

        ' Header and footer fonts copy the invoice template, including its ARGB colours, so ledger
        ' headers match the invoice look.
        Dim fontHeader As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        fontHeader.Bold = bPredlozakFaktura.FakturaFontV.Bold
        fontHeader.Underline = bPredlozakFaktura.FakturaFontV.Underline
        fontHeader.Italic = bPredlozakFaktura.FakturaFontV.Italic
        fontHeader.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        ' Title and body fonts come from the operator's report options but are forced to black
        ' whatever colour those options hold.
        Dim fontNaslov As New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        fontNaslov.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        fontNaslov.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        fontNaslov.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        fontNaslov.Color = Colors.Black

        Dim fontOstalo As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        fontOstalo.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        fontOstalo.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        fontOstalo.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        fontOstalo.Color = Colors.Black

        ' Bold copy of the body font, used only for the carry-forward and total rows.
        Dim fontOstaloBold As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        fontOstaloBold.Bold = True
        fontOstaloBold.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        fontOstaloBold.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        fontOstaloBold.Color = Colors.Black

        Dim fontFooter As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        fontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        fontFooter.Underline = bPredlozakFaktura.FakturaFontF.Underline
        fontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        fontFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        'definiranje stilova za izvjestaj slijedi
        DefinirajStilove(doc, _PostavkePrintera, fontHeader, fontOstalo, fontFooter)

        ' duzinaRadna is the usable line length in millimetres between the left and right margins,
        ' and every column width below is derived from it.
        Dim duzinaRadna As Double
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            ' In landscape the long side runs across the page, so the usable width is taken from
            ' the page height minus the left and right margins.
            duzinaRadna = visina.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            duzinaRadna = sirina.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        '**********************************************
        'izvjestaj
        '**********************************************

        doc.Info.Title = "Kartice partnera"
        doc.Info.Subject = "Kartice partnera"
        doc.Info.Author = "inFarkturiranje"
        Dim Datum As Double
        Dim naziv As Double
        Dim ulazIznos As Double

        'potrebno izracunati maximalne sirine pojedinih varijabli koje nece raditi overflow na column width-u

        Dim measure As New TextMeasurement(fontOstalo)
        ' The date column is as wide as a dd.MM.yy date in the body font plus two extra characters
        ' of padding.
        Datum = 0 + measure.MeasureString(Format(Now, "dd.MM.yy") & "AA", UnitType.Millimeter).Width

        ' In landscape each amount column is as wide as a fixed measured label. In portrait the
        ' space left after the date column is split into eighths. The description column gets the
        ' rest after seven amount widths. Example in portrait: usable 180 mm and date 15 mm give
        ' amounts (180-15)/8 = 20.625 mm and description 180-144.375 = 35.625 mm. The eight
        ' columns then sum to 15+35.625+6×20.625 = 174.375 mm.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            ulazIznos = measure.MeasureString("AUKUPNOA", UnitType.Millimeter).Width
            naziv = duzinaRadna - (ulazIznos * 7)
        Else
            ulazIznos = (duzinaRadna - Datum) / 8
            naziv = duzinaRadna - (ulazIznos * 7)
        End If

        ' The measurer switches to the header font only after the column widths are fixed, because
        ' the header builders below measure header text with it.
        measure.Font = fontHeader.Clone

        Dim k As MigraDoc.DocumentObjectModel.Section = Nothing
        Dim visinaHeadera As Double

        ' In single-section mode one section and one header serve all partners. The header height
        ' becomes the top margin so the body starts below it.
        If _SveNaJednu Then
            k = doc.AddSection
            visinaHeadera = OstaloHeader(k, measure, duzinaRadna)
            k.PageSetup.TopMargin = Unit.FromMillimeter(visinaHeadera)
        End If

        ' Select with no arguments returns every partner row, and the loop emits one ledger per
        ' row in that order.
        Dim redovi() As DataRow = kPrintanje.Tablica.Select()

        For i = 0 To redovi.Length - 1

            ' Per-partner mode opens a fresh section for each partner, using the invoice-style
            ' header. The header's height again becomes the top margin.
            If Not _SveNaJednu Then
                k = doc.AddSection
                visinaHeadera = FakturaHeader(k, measure, duzinaRadna)
                k.PageSetup.TopMargin = Unit.FromMillimeter(visinaHeadera)
            End If
            Dim dr As DataRow = redovi(i)

            ' The partner title keeps with the next paragraph so that it is not separated from its
            ' table by a page break.
            Dim p As Paragraph = k.AddParagraph(("KARTICA PARTNERA :") & dr("Naziv").ToString)
            p.Format.SpaceBefore = Unit.FromCentimeter(2)
            p.Style = "Heading1"
            p.Format.Font = fontNaslov.Clone
            p.Format.Font.Color = Colors.Black
            p.Format.Font.Bold = True
            p.Format.KeepWithNext = True

            ' The period line appears only when the report is limited to a date range, matching
            ' the carry-forward row added below.
            If Not _SviZapisi Then
                p = k.AddParagraph("ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
                p.Format.KeepWithNext = True
                p.Format.Font = fontOstalo.Clone
                p.Format.Alignment = ParagraphAlignment.Left
                p.Format.KeepWithNext = True
            End If

            ' A subtitle is added only for positive filter values. Placeno prints the settled
            ' caption and any other positive value prints the unsettled one.
            If _FilterPlacanje > 0 Then
                If _FilterPlacanje = FilterPlacanjeMogucnosti.Placeno Then
                    p = k.AddParagraph("PODMIRENI RAČUNI")
                Else
                    p = k.AddParagraph("NEPODMIRENI RAČUNI")
                End If
                p.Format.KeepWithNext = True
                p.Format.Font = fontOstalo.Clone
                p.Format.Alignment = ParagraphAlignment.Left
                p.Format.KeepWithNext = True
            End If

            Dim table As MigraDoc.DocumentObjectModel.Tables.Table = k.AddTable
            table.Style = "Table"

            'dohvatimo sve vrijednosti
            If Not dr("UlazIznos").Equals(DBNull.Value) Then
                ' The six class-level totals are reset for each partner from this row's opening
                ' Ulaz/Izlaz columns, with DBNull read as 0. They are printed in the carry-forward
                ' row and then grow with each detail line until the total row.
                decIznosNabava = CDec(dr("UlazIznos"))
            Else
                decIznosNabava = 0
            End If

            If Not dr("UlazPorez").Equals(DBNull.Value) Then
                decPorezNabava = CDec(dr("UlazPorez"))
            Else
                decPorezNabava = 0
            End If

            If Not dr("UlazUkupno").Equals(DBNull.Value) Then
                decUkupnoNabava = CDec(dr("UlazUkupno"))
            Else
                decUkupnoNabava = 0
            End If

            If Not dr("IzlazIznos").Equals(DBNull.Value) Then
                decIznosProdaja = CDec(dr("IzlazIznos"))
            Else
                decIznosProdaja = 0
            End If

            If Not dr("IzlazPorez").Equals(DBNull.Value) Then
                decPorezProdaja = CDec(dr("IzlazPorez"))
            Else
                decPorezProdaja = 0
            End If

            If Not dr("IzlazUkupno").Equals(DBNull.Value) Then
                decUkupnoProdaja = CDec(dr("IzlazUkupno"))
            Else
                decUkupnoProdaja = 0
            End If

            'prvi red naslova
            table.AddColumn(Unit.FromMillimeter(Datum))

            ' There are eight columns: date, description, then three right-aligned input amounts
            ' (columns 2-4) and three output amounts (columns 5-7).
            table.AddColumn(Unit.FromMillimeter(naziv))

            table.AddColumn(Unit.FromMillimeter(ulazIznos)).Format.Alignment = ParagraphAlignment.Right
            table.AddColumn(Unit.FromMillimeter(ulazIznos)).Format.Alignment = ParagraphAlignment.Right
            table.AddColumn(Unit.FromMillimeter(ulazIznos)).Format.Alignment = ParagraphAlignment.Right

            table.AddColumn(Unit.FromMillimeter(ulazIznos)).Format.Alignment = ParagraphAlignment.Right
            table.AddColumn(Unit.FromMillimeter(ulazIznos)).Format.Alignment = ParagraphAlignment.Right
            table.AddColumn(Unit.FromMillimeter(ulazIznos)).Format.Alignment = ParagraphAlignment.Right

            Dim column As Integer = 0
            ' The header takes two rows. Row 0 holds the date and description captions plus two
            ' group captions, and row 1 holds the amount, tax and total captions under each group.
            Dim row As Row = table.AddRow
            row.Format.Font = fontOstalo.Clone
            row.VerticalAlignment = MigraDoc.DocumentObjectModel.Tables.VerticalAlignment.Center

            'dodaj glave

            column = 0
            Dim cell As Cell = row.Cells(column)
            p = cell.AddParagraph("DATUM")
            p.Format.Font.Bold = True
            cell.Borders.Left.Width = 1

            column = 1
            cell = row.Cells(column)
            p = cell.AddParagraph("SADRŽAJ")
            p.Format.Font.Bold = True
            cell.Borders.Left.Width = 1

            column = 2
            cell = row.Cells(column)
            p = cell.AddParagraph("POTRAŽUJE")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            ' Columns 3 and 4 of row 0 stay empty because cell 2 is merged across them below. The
            ' second group caption therefore starts at column 5.
            column = 5
            cell = row.Cells(column)
            p = cell.AddParagraph("DUGUJE")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            '--------------------------------

            row = table.AddRow
            row.Format.Font = fontOstalo.Clone
            column = 2
            cell = row.Cells(column)
            p = cell.AddParagraph("Iznos")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            column = 3
            cell = row.Cells(column)
            p = cell.AddParagraph("Porez")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            column = 4
            cell = row.Cells(column)
            p = cell.AddParagraph("Ukupno")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            column = 5
            cell = row.Cells(column)
            p = cell.AddParagraph("Iznos")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            column = 6
            cell = row.Cells(column)
            p = cell.AddParagraph("Porez")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            column = 7
            cell = row.Cells(column)
            p = cell.AddParagraph("Ukupno")
            p.Format.Font.Bold = True
            p.Format.Alignment = ParagraphAlignment.Center
            cell.Borders.Left.Width = 1

            ' mergiranje

            row = table.Rows(0)

            ' Date and description span both header rows. Each group caption spans its three
            ' amount columns: cell 2 covers 2-4 and cell 5 covers 5-7.
            row.Cells(0).MergeDown = 1

            row.Cells(1).MergeDown = 1

            row.Cells(2).MergeRight = 2

            row.Cells(5).MergeRight = 2

            ' table border
            table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)

            'sada ispunit tabelu podacima.
            Dim filter As String = String.Empty
            ' All three filters match the partner's ID. The paid and unpaid filters also test
            ' Placeno, greater than 0 or equal to 0. Any other filter value leaves the string
            ' empty, and DataTable.Select then returns every detail row of every partner.
            Select Case _FilterPlacanje
                Case FilterPlacanjeMogucnosti.PlacenoObaTipa
                    filter = "IDPartner = " & dr("ID").ToString
                Case FilterPlacanjeMogucnosti.Placeno
                    filter = "IDPartner = " & dr("ID").ToString & " AND Placeno > 0"
                Case FilterPlacanjeMogucnosti.Neplaceno
                    filter = "IDPartner = " & dr("ID").ToString & " AND Placeno = 0"
            End Select

            ' Detail rows are listed in ascending rbr order.
            Dim drr() As DataRow = kPrintanje.TablicaArtikli.Select(filter, "rbr ASC")

            For j = 0 To drr.Length - 1
                Dim dr2 As DataRow = drr(j)
                ' The carry-forward row is written just before the first detail row, so it appears
                ' only when the partner has at least one matching detail line. It shows the
                ' opening totals, before any detail line has been added.
                If Not _SviZapisi And j = 0 Then
                    row = table.AddRow
                    row.Format.Font = fontOstaloBold.Clone
                    column = 0
                    row.Cells(column).AddParagraph("Donos iz prethodnog razdoblja")
                    column = 2
                    row.Cells(column).AddParagraph(FormatNumber(decIznosNabava, 2))

                    column = 3
                    row.Cells(column).AddParagraph(FormatNumber(decPorezNabava, 2))

                    column = 4
                    row.Cells(column).AddParagraph(FormatNumber(decUkupnoNabava, 2))

                    column = 5
                    row.Cells(column).AddParagraph(FormatNumber(decIznosProdaja, 2))

                    column = 6
                    row.Cells(column).AddParagraph(FormatNumber(decPorezProdaja, 2))

                    column = 7
                    row.Cells(column).AddParagraph(FormatNumber(decUkupnoProdaja, 2))

                    ' The label spans the date and description cells and is right-aligned so it
                    ' sits next to the amounts.
                    row.Cells(0).MergeRight = 1
                    row.Cells(0).Format.Alignment = ParagraphAlignment.Right

                End If
                column = 0
                row = table.AddRow
                row.Format.Font = fontOstalo.Clone
                row.Cells(column).AddParagraph(Format(dr2("Datum"), "dd.MM.yy"))
                column += 1
                row.Cells(column).AddParagraph(dr2("Naziv").ToString)

                ' Rows whose Vrsta equals RacunUlaz go to the input columns and input totals, and
                ' every other Vrsta goes to the output side. Example: an opening UlazIznos of 100
                ' and one input row with Iznos 50 give 150 in the input amount column of the total
                ' row.
                If CInt(dr2("Vrsta")) = VrstaRacuna.RacunUlaz Then
                    column = 2
                    row.Cells(column).AddParagraph(FormatNumber(dr2("Iznos"), 2))
                    decIznosNabava += CDec(dr2("Iznos"))
                    column = 3
                    row.Cells(column).AddParagraph(FormatNumber(dr2("Porez"), 2))
                    decPorezNabava += CDec(dr2("Porez"))
                    column = 4
                    row.Cells(column).AddParagraph(FormatNumber(dr2("Ukupno"), 2))
                    decUkupnoNabava += CDec(dr2("Ukupno"))
                Else
                    column = 5
                    row.Cells(column).AddParagraph(FormatNumber(dr2("Iznos"), 2))
                    decIznosProdaja += CDec(dr2("Iznos"))
                    column = 6
                    row.Cells(column).AddParagraph(FormatNumber(dr2("Porez"), 2))
                    decPorezProdaja += CDec(dr2("Porez"))
                    column = 7
                    row.Cells(column).AddParagraph(FormatNumber(dr2("Ukupno"), 2))
                    decUkupnoProdaja += CDec(dr2("Ukupno"))
                End If
            Next

            ' The total row shows the opening values plus every listed detail amount. With no
            ' detail rows it repeats the opening balances.
            row = table.AddRow
            row.Format.Font = fontOstaloBold.Clone
            column = 0
            row.Cells(column).AddParagraph("UKUPNO")
            column = 2
            row.Cells(column).AddParagraph(FormatNumber(decIznosNabava, 2))

            column = 3
            row.Cells(column).AddParagraph(FormatNumber(decPorezNabava, 2))

            column = 4
            row.Cells(column).AddParagraph(FormatNumber(decUkupnoNabava, 2))

            column = 5
            row.Cells(column).AddParagraph(FormatNumber(decIznosProdaja, 2))

            column = 6
            row.Cells(column).AddParagraph(FormatNumber(decPorezProdaja, 2))

            column = 7
            row.Cells(column).AddParagraph(FormatNumber(decUkupnoProdaja, 2))
            row.Cells(0).MergeRight = 1
            row.Cells(0).Format.Alignment = ParagraphAlignment.Right

            ' The box and interior lines are drawn first. The thicker bottom edges of rows 0 and 1
            ' are set afterwards so they override the thin interior line under the header.
            table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Box, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
            table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Interior, MigraDoc.DocumentObjectModel.BorderStyle.Single, 0.5)
            table.SetEdge(0, 0, table.Columns.Count, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
            table.SetEdge(0, 1, table.Columns.Count, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)

            ' In per-partner mode each section gets its own footer carrying the invoice footer
            ' text, centred and in the footer font and colour.
            If Not _SveNaJednu Then
                Dim foo As Paragraph = k.Footers.Primary.AddParagraph(DajFooterStringFaktura)
                foo.Format.Borders.Top.Color = fontFooter.Color
                foo.Format.Alignment = ParagraphAlignment.Center
                foo.Format.Font = fontFooter.Clone

            End If
        Next

        ' In single-section mode the footer is attached once, to the shared section, after all
        ' partners are written.
        If _SveNaJednu Then
            Dim foo As Paragraph = k.Footers.Primary.AddParagraph(DajFooterStringFaktura)
            foo.Format.Borders.Top.Color = fontFooter.Color
            foo.Format.Alignment = ParagraphAlignment.Center
            foo.Format.Font = fontFooter.Clone
        End If

        Try
            ' Any existing file at the target path is deleted first. A failure here, for example a
            ' file locked by another program, lands in the Catch and returns False.
            If IO.File.Exists(_filename) Then IO.File.Delete(_filename)
            If file_format = 0 Then
                ' The PDF renderer lays out the document before saving it to the target path.
                Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True) With {.Document = doc}
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                Dim ifile As String = _filename
                Dim renderer2 As New RtfDocumentRenderer()
                ' The RTF renderer writes directly to the given path, and no working directory is
                ' passed.
                renderer2.Render(doc, ifile, Nothing)
            End If
            ' The finished file is opened only after a successful save, and only then does the
            ' method return True.
            OtvoriDatoteku(_filename)
            Return True
        Catch ex As Exception
            ' The exception message is shown to the user instead of being rethrown, so callers
            ' only see the False result.
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

End Class
