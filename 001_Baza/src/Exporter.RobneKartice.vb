' Builds a stock-card report as a MigraDoc document and saves it as PDF or RTF. Each article row
' of kPrintanje.Tablica gets its own table of dated movements from kPrintanje.TablicaArtikli, with
' running quantity and value balances. A final table then shows totals summed across every printed
' article. Page format, orientation and fonts come from the printer settings and two settings
' objects. Those values fix the column widths, which the per-article tables and the totals table
' share.
Imports System.IO
Imports System.Data.SQLite
Imports Serilog

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports System.Drawing.Printing

Partial Public Class Exporter
    Implements System.IDisposable

    ''' <summary>
    ''' Returns True once the file is rendered, saved and handed to OtvoriDatoteku, and False after
    ''' showing a message box if rendering or saving throws. Only that final step is inside the Try,
    ''' so an exception raised while the document is built goes to the caller. _DatumOd and _datumDo
    ''' are only printed in the subtitle and filter no rows here. _SviRacuni and _SamoIzlazni pick
    ''' which movement types are listed. _UkupnoNabavnaVrijednostProdaje adds a fourth totals row.
    ''' </summary>
    Public Function ExportRobneKartice(ByVal _filename As String, ByVal file_format As Integer, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _SviRacuni As Boolean, ByVal _SamoIzlazni As Boolean, ByVal _UkupnoNabavnaVrijednostProdaje As Boolean, ByVal _PostavkePrintera As PrinterSettings, ByVal kPrintanje As Printanje) As Boolean

        Dim document As New Document() 'MigraDoc document

        document.Info.Author = "inFarkturiranje"
        document.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.invoicing.example"


        ' Orientation is taken from the printer's Landscape flag alone, separately from the paper
        ' kind mapped below.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            document.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            document.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        Dim PageHeight As MigraDoc.DocumentObjectModel.Unit
        Dim PageWidth As MigraDoc.DocumentObjectModel.Unit

        ' Rotated, transverse, extra and plus variants of a paper size all map to the same base
        ' MigraDoc format, because orientation is already set above. A paper kind not listed falls
        ' to Case Else and leaves MigraDoc's default format in place.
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
            Case PaperKind.Legal, PaperKind.LegalExtra
                document.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterExtra, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated, PaperKind.LetterSmall, PaperKind.LetterTransverse
                document.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Ledger
                document.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case PaperKind.Standard11x17
                document.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case Else
        End Select

        ' Both Unit variables are filled ByRef from the chosen format and then written back to the
        ' page setup, so the page size matches the format just selected.
        PageSetup.GetPageSize(document.DefaultPageSetup.PageFormat, PageWidth, PageHeight)

        document.DefaultPageSetup.PageHeight = PageHeight
        document.DefaultPageSetup.PageWidth = PageWidth

        ' Fonts are rebuilt as MigraDoc fonts from the settings objects: FontV gets the header
        ' colour, FontF the footer colour, and the report fonts are forced to black.
        Dim s_PredlozakFakturaFontV As Font = New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        s_PredlozakFakturaFontV.Bold = bPredlozakFaktura.FakturaFontV.Bold
        s_PredlozakFakturaFontV.Underline = bPredlozakFaktura.FakturaFontV.Underline
        s_PredlozakFakturaFontV.Italic = bPredlozakFaktura.FakturaFontV.Italic

        s_PredlozakFakturaFontV.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        ' s_LabelaIzvjestaj is used only for the main heading. s_ValueIzvjestaj is used for every
        ' other paragraph and row in the report.
        Dim s_LabelaIzvjestaj As Font = New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        s_LabelaIzvjestaj.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        s_LabelaIzvjestaj.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        s_LabelaIzvjestaj.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        s_LabelaIzvjestaj.Color = Colors.Black
        Dim s_ValueIzvjestaj As Font = New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        s_ValueIzvjestaj.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        s_ValueIzvjestaj.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        s_ValueIzvjestaj.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        s_ValueIzvjestaj.Color = Colors.Black
        Dim s_TitleIzvjestaj As Font = New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        s_TitleIzvjestaj.Bold = True
        s_TitleIzvjestaj.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        s_TitleIzvjestaj.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        s_TitleIzvjestaj.Color = Colors.Black

        Dim s_PredlozakFakturaFontF As Font = New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        s_PredlozakFakturaFontF.Bold = bPredlozakFaktura.FakturaFontF.Bold
        s_PredlozakFakturaFontF.Underline = bPredlozakFaktura.FakturaFontF.Underline
        s_PredlozakFakturaFontF.Italic = bPredlozakFaktura.FakturaFontF.Italic
        s_PredlozakFakturaFontF.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Styles such as "Heading1" and "Table", which are assigned later, are expected to exist
        ' once DefinirajStilove has run on this document.
        DefinirajStilove(document, _PostavkePrintera, s_PredlozakFakturaFontV, s_ValueIzvjestaj, s_PredlozakFakturaFontF)


        Dim TotalWidth As Double

        ' In landscape the long side (PageHeight) becomes the line width, and the left and right
        ' margins are subtracted from it.
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            TotalWidth = PageHeight.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            TotalWidth = PageWidth.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        document.Info.Title = "Robna kartica"
        document.Info.Subject = "Robna kartica"
        document.Info.Author = "inFarkturiranje"

        ' The widths are measured with the report value font, so the columns fit the text actually
        ' printed in the rows.
        Dim mSimple_Label As New TextMeasurement(s_ValueIzvjestaj)
        Dim Width1 As Double = 0
        Dim Width2 As Double
        Dim WidthD As Double

        ' The date column is as wide as today's date in dd.MM.yy format plus two extra "A"
        ' characters as padding; the width depends only on the format, not on the date.
        Width1 = Width1 + mSimple_Label.MeasureString(Format(Now(), "dd.MM.yy") & "AA", UnitType.Millimeter).Width
        ' Each table has nine columns: date (Width1), description (WidthD) and seven numeric
        ' columns (Width2). In landscape, Width2 is measured from a sample word. In portrait,
        ' TotalWidth less the date column is split into nine; for example, TotalWidth 180 and
        ' Width1 15 give Width2 18.33 and WidthD 180 − 8 × 18.33 = 33.33.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            Width2 = mSimple_Label.MeasureString("APOTRAŽUJEA", UnitType.Millimeter).Width
            WidthD = TotalWidth - Width2 * 8
        Else
            Width2 = (TotalWidth - Width1) / 9
            WidthD = TotalWidth - Width2 * 8
        End If


        ' The measurer is switched to the header font before OstaloHeader uses it. OstaloHeader
        ' returns the top margin in millimetres, which must be applied before the body paragraphs
        ' are added.
        mSimple_Label.Font = s_PredlozakFakturaFontV.Clone

        Dim section As Section = document.AddSection

        Dim _TopMargin As Double = OstaloHeader(section, mSimple_Label, TotalWidth)
        section.PageSetup.TopMargin = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_TopMargin)

        Dim arr_Dokumenti As DataRow()

        ' Select with no arguments returns every row of the table. Each row is one article, with
        ' ID, Sifra and Naziv used below.
        arr_Dokumenti = kPrintanje.Tablica.Select

        Dim ArtikliDoc As DataRow

        ' KeepWithNext on the heading and the period line keeps them on the same page as the first
        ' article table.
        Dim paragraph As Paragraph = section.AddParagraph("ROBNA KARTICA")
        paragraph.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(2)
        paragraph.Style = "Heading1"
        ' Each paragraph gets a Clone of the shared font, so setting Bold or Color on this heading
        ' does not change the template used by every other paragraph.
        paragraph.Format.Font = s_LabelaIzvjestaj.Clone
        paragraph.Format.Font.Color = Colors.Black
        paragraph.Format.Font.Bold = True
        paragraph.Format.KeepWithNext = True

        paragraph = section.AddParagraph("Za period od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_datumDo, "dd.MM.yyyy"))
        paragraph.Format.KeepWithNext = True
        paragraph.Format.Font = s_ValueIzvjestaj.Clone
        paragraph.Format.Alignment = ParagraphAlignment.Left
        paragraph.Format.KeepWithNext = True

        Dim Uvjet As String = String.Empty
        ' These two totals are declared outside the article loop, so they add up across all
        ' articles for the totals table. Quantity and value balances are reset for each article.
        Dim _UlazIznos As Decimal = 0
        Dim _Iznos As Decimal = 0

        For k As Integer = 0 To arr_Dokumenti.Length - 1 Step 1
            Dim ArtikalDoc As DataRow = arr_Dokumenti(k)
            Dim _UlazKolicina As Decimal = 0
            Dim _Kolicina As Decimal = 0

            ' The filter is a DataTable expression on the article's ID. Without _SviRacuni it
            ' keeps only Vrsta 1 rows (when _SamoIzlazni) or only Vrsta 0 rows. Either way,
            ' opening-balance rows with Vrsta −1 are then left out.
            Uvjet = "IDArtikal = " & ArtikalDoc.Item("ID").ToString

            If _SviRacuni = False Then
                If _SamoIzlazni = True Then
                    Uvjet &= " AND Vrsta = 1"
                Else
                    Uvjet &= " AND Vrsta = 0"
                End If
            End If




            ' Matching movements are sorted by Datum, so the running balances below build up in
            ' date order.
            Dim arr_ArtikliDoc As DataRow() = kPrintanje.TablicaArtikli.Select(Uvjet, "Datum")

            ' An article with no matching movements gets no table at all, not even its code and
            ' name row.
            If arr_ArtikliDoc.Length > 0 Then

                Dim table As Table = section.AddTable
                table.Style = "Table"
                Dim Col As Column
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width1))
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(WidthD))
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
                Col.Format.Alignment = ParagraphAlignment.Right
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
                Col.Format.Alignment = ParagraphAlignment.Right
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
                Col.Format.Alignment = ParagraphAlignment.Right
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
                Col.Format.Alignment = ParagraphAlignment.Right
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
                Col.Format.Alignment = ParagraphAlignment.Right
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
                Col.Format.Alignment = ParagraphAlignment.Right
                Col = table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
                Col.Format.Alignment = ParagraphAlignment.Right

                _Kolicina = 0
                Dim _SaldoIznos As Decimal = 0
                Dim col_no As Integer = 0
                ' Row 0 holds the article code and name across all nine columns, since MergeRight
                ' of Columns.Count − 1 spans to the last column.
                Dim _Row As Row = table.AddRow

                Dim _Cell As Cell = _Row.Cells(col_no)
                Dim _Para As Paragraph = _Cell.AddParagraph("ŠIFRA : " & ArtikalDoc.Item("Sifra").ToString & "      NAZIV : " & ArtikalDoc.Item("Naziv").ToString)
                _Para.Format.Font = s_ValueIzvjestaj.Clone
                _Para.Format.Alignment = ParagraphAlignment.Left
                _Cell.MergeRight = table.Columns.Count - 1

                ' KeepWith 3 ties this title row to the two header rows and the first movement
                ' row, so a title never ends a page alone.
                _Row.KeepWith = 3

                ' Row 1 holds the top header level. Quantity sits over columns 2–4, purchase price
                ' in column 5 and value over columns 6–8.
                _Row = table.AddRow
                _Row.Format.Font = s_ValueIzvjestaj.Clone
                _Row.VerticalAlignment = VerticalAlignment.Center

                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("DATUM")
                _Para.Format.Font.Bold = True

                _Cell.Borders.Left.Width = 1
                col_no = 1
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("SADRŽAJ")
                _Para.Format.Font.Bold = True

                _Cell.Borders.Left.Width = 1

                col_no = 2
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("KOLIČINA")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                col_no = 5
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("Nab. cijena")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                col_no = 6
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("VRIJEDNOST")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1


                ' Row 2 holds the sub-headers Ulaz/Izlaz/Saldo under quantity and
                ' Ulaza/Izlaza/Saldo under value. Columns 0, 1 and 5 stay empty here because row
                ' 1's cells span down into them.
                _Row = table.AddRow
                _Row.Format.Font = s_ValueIzvjestaj.Clone

                col_no = 2
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("Ulaz")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                col_no = 3
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("Izlaz")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                col_no = 4
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("Saldo")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                col_no = 6
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("Ulaza")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                col_no = 7
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("Izlaza")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                col_no = 8
                _Cell = _Row.Cells(col_no)
                _Para = _Cell.AddParagraph("Saldo")
                _Para.Format.Font.Bold = True
                _Para.Format.Alignment = ParagraphAlignment.Center

                _Cell.Borders.Left.Width = 1

                ' The merges are set on row 1 after row 2 exists. MergeDown 1 stretches DATUM,
                ' SADRŽAJ and Nab. cijena over both header rows. MergeRight 2 spreads the two
                ' group titles over their three sub-columns.
                _Row = table.Rows(1)
                _Row.Cells.Item(0).MergeDown = 1
                _Row.Cells.Item(1).MergeDown = 1
                _Row.Cells.Item(2).MergeRight = 2
                _Row.Cells.Item(5).MergeDown = 1
                _Row.Cells.Item(6).MergeRight = 2

                ' Each movement adds one row. The balance columns 4 and 8 show the running state
                ' after that row, so the last row holds the article's closing quantity and value.
                For i As Integer = 0 To arr_ArtikliDoc.Length - 1 Step 1
                    ArtikliDoc = arr_ArtikliDoc(i)

                    col_no = 0
                    _Row = table.AddRow
                    _Row.Format.Font = s_ValueIzvjestaj.Clone
                    _Row.Cells(col_no).AddParagraph(Format(ArtikliDoc.Item("Datum"), "dd.MM.yy"))
                    col_no += 1
                    _Row.Cells(col_no).AddParagraph(ArtikliDoc.Item("Naziv").ToString)

                    ' Vrsta sets both the columns used and how the balances change. Any value
                    ' other than −1, 0 or 1 prints no movement figures and leaves the balances as
                    ' they were.
                    Select Case CInt(ArtikliDoc.Item("Vrsta"))
                        ' An opening-balance row replaces the running quantity and value instead
                        ' of adding to them, and its purchase value also goes into the overall
                        ' purchase total.
                        Case -1 'stanje
                            col_no = 2
                            _Row.Cells(col_no).AddParagraph(FormatNumber(ArtikliDoc.Item("Kolicina"), 3))
                            _Kolicina = CDec(ArtikliDoc.Item("Kolicina"))

                            col_no = 6
                            _Row.Cells(col_no).AddParagraph(FormatNumber(CType(ArtikliDoc.Item("IznosNabava"), Decimal), 2))
                            _SaldoIznos = CDec(ArtikliDoc.Item("IznosNabava"))
                            _Iznos += CDec(ArtikliDoc.Item("IznosNabava"))
                        ' A receipt adds its quantity and purchase value (IznosNabava) to the
                        ' article balances and to the overall purchase total.
                        Case 0 'Ulaz
                            col_no = 2
                            _Row.Cells(col_no).AddParagraph(FormatNumber(ArtikliDoc.Item("Kolicina"), 3))
                            _Kolicina += CDec(ArtikliDoc.Item("Kolicina"))

                            col_no = 6
                            _Row.Cells(col_no).AddParagraph(FormatNumber(CType(ArtikliDoc.Item("IznosNabava"), Decimal), 2))
                            _SaldoIznos += CDec(ArtikliDoc.Item("IznosNabava"))
                            _Iznos += CDec(ArtikliDoc.Item("IznosNabava"))
                        ' An issue subtracts quantity and its sale amount (Iznos, not IznosNabava)
                        ' from the balances, and adds Iznos to _UlazIznos, which the totals table
                        ' prints as sales. For example, opening 10 at 100, receipt 5 at 50 and
                        ' issue 3 at 45 leave quantity 12 and value 105.
                        Case 1 'Izlaz
                            col_no = 3
                            _Row.Cells(col_no).AddParagraph(FormatNumber(ArtikliDoc.Item("Kolicina"), 3))
                            _Kolicina -= CDec(ArtikliDoc.Item("Kolicina"))

                            col_no = 7
                            _Row.Cells(col_no).AddParagraph(FormatNumber(CType(ArtikliDoc.Item("Iznos"), Decimal), 2))
                            _SaldoIznos -= CDec(ArtikliDoc.Item("Iznos"))
                            _UlazIznos = _UlazIznos + CDec(ArtikliDoc.Item("Iznos"))
                    End Select

                    col_no = 4
                    _Row.Cells(col_no).AddParagraph(FormatNumber(_Kolicina, 3))

                    col_no = 5
                    ' Column 5 always shows the row's own NabCijena, whatever the movement type.
                    _Row.Cells(col_no).AddParagraph(FormatNumber(CType(ArtikliDoc.Item("NabCijena"), Decimal), 2))

                    col_no = 8
                    _Row.Cells(col_no).AddParagraph(FormatNumber(_SaldoIznos, 2))

                Next

                ' Row 0 gets only a 2-point top line. Every row from 1 down gets a 1-point outer
                ' box and 0.5-point inner lines.
                table.SetEdge(0, 0, table.Columns.Count, 1, Edge.Top, BorderStyle.Single, 2)
                table.SetEdge(0, 1, table.Columns.Count, table.Rows.Count - 1, Edge.Bottom, BorderStyle.Single, 1)
                table.SetEdge(0, 1, table.Columns.Count, table.Rows.Count - 1, Edge.Box, BorderStyle.Single, 1)
                table.SetEdge(0, 1, table.Columns.Count, table.Rows.Count - 1, Edge.Interior, BorderStyle.Single, 0.5)
                ' These two bottom lines are drawn last, so the 1-point rules under header rows 1
                ' and 2 replace the thinner interior lines there.
                table.SetEdge(0, 1, table.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)
                table.SetEdge(0, 2, table.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)
            End If

        Next

        ' The totals table reuses the same nine column widths, so its value cell lines up with the
        ' last two columns of the article tables.
        Dim _Table As Table = section.AddTable
        _Table.Style = "Table"
        Dim col_ As Column
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width1))
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(WidthD))
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
        col_.Format.Alignment = ParagraphAlignment.Right
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
        col_.Format.Alignment = ParagraphAlignment.Right
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
        col_.Format.Alignment = ParagraphAlignment.Right
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
        col_.Format.Alignment = ParagraphAlignment.Right
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
        col_.Format.Alignment = ParagraphAlignment.Right
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
        col_.Format.Alignment = ParagraphAlignment.Right
        col_ = _Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(Width2))
        col_.Format.Alignment = ParagraphAlignment.Right

        Dim row1 As Row = _Table.AddRow

        Dim cell1 As Cell = row1.Cells(0)
        Dim para1 As Paragraph = cell1.AddParagraph("UKUPNO NABAVA :")
        para1.Format.Font = s_ValueIzvjestaj.Clone
        para1.Format.Alignment = ParagraphAlignment.Right
        ' MergeRight of Columns.Count − 3 (6) makes the label span columns 0–6. The amount goes in
        ' column 7, merged into column 8.
        cell1.MergeRight = _Table.Columns.Count - 3

        ' The KeepWith counts fall by one on each following row, so the three or four totals rows
        ' stay together on one page. The first row is tied to the 3 rows after it when the
        ' optional fourth row is printed, or to 2 otherwise.
        If _UkupnoNabavnaVrijednostProdaje = True Then
            row1.KeepWith = 3
        Else
            row1.KeepWith = 2
        End If

        cell1 = row1.Cells(7)
        para1 = cell1.AddParagraph(FormatNumber(_Iznos, 2))
        para1.Format.Font = s_ValueIzvjestaj.Clone
        para1.Format.Alignment = ParagraphAlignment.Right
        cell1.MergeRight = 1

        ' The sales total is _UlazIznos, the sum of Iznos over all issue rows printed across every
        ' article.
        row1 = _Table.AddRow
        cell1 = row1.Cells(0)
        para1 = cell1.AddParagraph("UKUPNO PRODAJA :")
        para1.Format.Font = s_ValueIzvjestaj.Clone
        para1.Format.Alignment = ParagraphAlignment.Right
        cell1.MergeRight = _Table.Columns.Count - 3
        If _UkupnoNabavnaVrijednostProdaje = True Then
            row1.KeepWith = 2
        Else
            row1.KeepWith = 1
        End If

        cell1 = row1.Cells(7)
        para1 = cell1.AddParagraph(FormatNumber(_UlazIznos, 2))
        para1.Format.Font = s_ValueIzvjestaj.Clone
        para1.Format.Alignment = ParagraphAlignment.Right
        cell1.MergeRight = 1

        row1 = _Table.AddRow
        cell1 = row1.Cells(0)
        para1 = cell1.AddParagraph("SVEUKUPNO (nabava - prodaja) :")
        para1.Format.Font = s_ValueIzvjestaj.Clone
        para1.Format.Alignment = ParagraphAlignment.Right
        cell1.MergeRight = _Table.Columns.Count - 3
        If _UkupnoNabavnaVrijednostProdaje = True Then
            row1.KeepWith = 1
        End If

        cell1 = row1.Cells(7)
        ' The grand balance is the purchase total minus the sales total. For example, 150
        ' purchased and 45 sold print 105.00.
        para1 = cell1.AddParagraph(FormatNumber(_Iznos - _UlazIznos, 2))
        para1.Format.Font = s_ValueIzvjestaj.Clone
        para1.Format.Alignment = ParagraphAlignment.Right
        cell1.MergeRight = 1

        If _UkupnoNabavnaVrijednostProdaje = True Then
            row1 = _Table.AddRow
            cell1 = row1.Cells(0)
            para1 = cell1.AddParagraph("NABAVNA VRIJEDNOST PRODAJE :")
            para1.Format.Font = s_ValueIzvjestaj.Clone
            para1.Format.Alignment = ParagraphAlignment.Right
            cell1.MergeRight = _Table.Columns.Count - 3
            cell1 = row1.Cells(7)
            ' This sum runs over the whole TablicaArtikli for every Vrsta 1 row, ignoring the
            ' per-article filter and which articles were printed. When no row matches, Compute
            ' returns DBNull, and that is turned into 0.
            Dim NabVrijProdajeObj As Object = kPrintanje.TablicaArtikli.Compute("SUM(IznosNabava)", "Vrsta = 1")
            Dim NabVrijProdaje As Decimal = If(IsDBNull(NabVrijProdajeObj), 0D, CDec(NabVrijProdajeObj))
            para1 = cell1.AddParagraph(FormatNumber(NabVrijProdaje, 2))
            para1.Format.Font = s_ValueIzvjestaj.Clone
            para1.Format.Alignment = ParagraphAlignment.Right

            cell1.MergeRight = 1
        End If

        Try

            ' An existing file is removed first, so a renderer failure cannot leave the previous
            ' report there looking current.
            If File.Exists(_filename) Then File.Delete(_filename)

            ' A file_format of 0 selects PDF with the Unicode flag set; any other value writes
            ' RTF.
            If (file_format = 0) Then
                Dim renderer As New PdfDocumentRenderer(True) With {.Document = document}
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                Dim renderer As New RtfDocumentRenderer()
                renderer.Render(document, _filename, Nothing)
            End If
            ' The saved file is passed to OtvoriDatoteku before the method reports success.
            OtvoriDatoteku(_filename)
            Return True
        Catch ex As System.Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function




End Class
