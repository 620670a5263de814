' Two report builders turn the in-memory DataTables of a Baza.Printanje object into ExcelExportLib
' documents: a services sales ledger from TablicaArtikli, and a daily takings overview from
' Tablica with one column per payment type. Each method first registers named cell styles in the
' shared ExcelCellStyle collection. It then writes heading rows, a carry-over row computed with
' DataTable.Compute, one row per selected record sorted by Datum, and closing total rows, with
' every cell picking its style by name. The finished document is saved to file_name, or, when that
' name is empty, left in the ByRef exDokument with a copy of the style collection in out_styles.
' Any exception ends in a critical message box and a False result.
Imports System.Data.SQLite
Imports Baza.ExportExcel
Imports ExcelExportLib
Partial Public Class ExportExcel

    ''' <summary>
    ''' Builds the six-column services ledger. When _SviZapisi is True, every row of TablicaArtikli
    ''' is listed with no carry-over. Otherwise only the rows from _DatumOd to _datumDo are listed,
    ''' after a carry-over row that sums the same year's earlier amounts. The result is True once
    ''' the document is built, and False after any exception has been shown to the user.
    ''' </summary>
    Public Function KnjigaProdajeUsluga(ByVal file_name As String, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _SviZapisi As Boolean, ByVal _Veleprodaja As Boolean, ByVal kPrintanje As Baza.Printanje,
                                Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean
        Try

            ' Holds the carry-over first, then grows by each listed Iznos, so by the UKUPNO row it
            ' is the carry-over plus the period total.
            Dim _convert As Decimal
            If _SviZapisi = True Then
                _convert = 0
            Else
                Try
                    ' Sums Iznos from just after the last second of the previous year up to, but
                    ' not including, midnight at the start of _DatumOd, so the carry-over covers
                    ' the start of the year until the day before the period. Vratidatum only
                    ' supplies the text placed in the filter expression.
                    _convert = kPrintanje.TablicaArtikli.Compute("SUM(Iznos)", "Datum > " & Vratidatum(New Date(_DatumOd.Year - 1, 12, 31, 23, 59, 59), False, True) & " AND Datum < (" & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & ")")
                Catch ex As Exception
                    ' Any Compute failure counts as a zero carry-over, for example when no row
                    ' matches and SUM yields DBNull, which cannot convert to Decimal.
                    _convert = 0
                End Try
            End If

            ' exDokument is assigned before anything else can fail, so after an exception the
            ' caller's reference holds a partly built document.
            exDokument = New ExcelExportLib.ExcelDocument
            Dim t = exDokument.AddTable("Promet usluga")
            ' Six columns, matching the six cells written in every header, data and total row.
            t.AddColumn(True, 75)
            t.AddColumn(True, 175)
            t.AddColumn(True, 75)
            t.AddColumn(True, 75)
            t.AddColumn(True, 75)
            t.AddColumn(True, 75)


            ' Styles are looked up by the name string later given to cellStyle, so these names and
            ' the ones assigned below must match exactly.
            Dim oStyle = ExcelCellStyle.AddCellStyle("Naslov")
            oStyle.vertical = eVerticalAlignment.Center
            oStyle.Font.Bold = True

            Dim oHead = ExcelCellStyle.AddCellStyle("MojHeader")
            oHead.vertical = eVerticalAlignment.Center
            oHead.Font.Bold = True
            oHead.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oBrojHead = ExcelCellStyle.AddCellStyle("HeaderBroj")
            oBrojHead.numberFormat = "#,##0.00"
            oBrojHead.vertical = eVerticalAlignment.Center
            oBrojHead.Font.Bold = True
            oBrojHead.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oKolonaDoljnjaText = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            oKolonaDoljnjaText.vertical = eVerticalAlignment.Center
            oKolonaDoljnjaText.Font.Bold = True
            oKolonaDoljnjaText.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)
            oKolonaDoljnjaText.AddBorder(eBorderPosition.Left, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oKolonaDoljnjaBroj = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            oKolonaDoljnjaBroj.numberFormat = "#,##0.00"
            oKolonaDoljnjaBroj.vertical = eVerticalAlignment.Center
            oKolonaDoljnjaBroj.Font.Bold = True
            oKolonaDoljnjaBroj.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)
            oKolonaDoljnjaBroj.AddBorder(eBorderPosition.Left, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oDatum = ExcelCellStyle.AddCellStyle("Datum")
            oDatum.numberFormat = "dd.MM.yyyy"
            oDatum.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            Dim oNaziv = ExcelCellStyle.AddCellStyle("Naziv")
            oNaziv.wrapText = True
            oNaziv.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            Dim oBrojevi = ExcelCellStyle.AddCellStyle("Brojevi")
            oBrojevi.wrapText = True
            oBrojevi.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            Dim oBrojevi2 = ExcelCellStyle.AddCellStyle("Broj2")
            oBrojevi2.numberFormat = "#,##0.00"
            oBrojevi2.wrapText = True
            oBrojevi2.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            ' The first AddRow is left empty as a blank top row, and the title goes into the
            ' second.
            Dim row = t.AddRow
            row = t.AddRow
            row.AddCell("Knjiga prometa usluga").cellStyle = "Naslov"
            row = t.AddRow
            If _Veleprodaja = True Then
                row.AddCell("SUSTAV : VELEPRODAJA").cellStyle = "Naslov"
            Else
                row.AddCell("SUSTAV : MALOPRODAJA").cellStyle = "Naslov"
            End If
            ' The period line appears only for a filtered report, because an unfiltered one has no
            ' date range.
            If _SviZapisi = False Then
                row = t.AddRow
                row.AddCell("ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            End If

            row = t.AddRow
            row.AddCell("Datum").cellStyle = "MojHeader"
            row.AddCell("Naziv usluge").cellStyle = "MojHeader"
            row.AddCell("Brojevi računa").cellStyle = "MojHeader"
            row.AddCell("Količina").cellStyle = "MojHeader"
            row.AddCell("Cijena").cellStyle = "MojHeader"
            row.AddCell("Iznos").cellStyle = "MojHeader"

            Dim arrSelectult As DataRow()
            If _SviZapisi = True Then
                ' An empty filter selects every row, and the rows are still sorted by Datum.
                arrSelectult = kPrintanje.TablicaArtikli.Select(String.Empty, "Datum")
            Else
                ' The period starts at 00:00 of the start day, where the carry-over ends; the end
                ' bound is moved one day outward to keep the end day.
                arrSelectult = kPrintanje.TablicaArtikli.Select("Datum >= " & Vratidatum(_DatumOd, False, True) & " AND Datum < " & Vratidatum(_datumDo.AddDays(1), False, True), "Datum")
            End If

            ' The carry-over row puts its amount under the Iznos column and leaves the other
            ' columns as bordered blanks.
            row = t.AddRow
            row.AddCell(String.Empty).cellStyle = "MojHeader"
            row.AddCell("Donos iz prethodnog razdoblja").cellStyle = "MojHeader"
            row.AddCell(String.Empty).cellStyle = "MojHeader"
            row.AddCell(String.Empty).cellStyle = "MojHeader"
            row.AddCell(String.Empty).cellStyle = "MojHeader"
            row.AddCell(_convert).cellStyle = "HeaderBroj"

            For i1 As Integer = 0 To arrSelectult.Length - 1
                Dim current = arrSelectult(i1)

                row = t.AddRow
                ' CDate and CDec throw on a DBNull or non-numeric value, so one incomplete row
                ' aborts the whole export through the outer Catch.
                row.AddCell(eDateType.Date, CDate(current("Datum"))).cellStyle = "Datum"
                row.AddCell(current("Naziv").ToString).cellStyle = "Naziv"
                row.AddCell(current("Brojevi").ToString).cellStyle = "Brojevi"
                row.AddCell(CDec(current("Kolicina"))).cellStyle = "Broj2"
                row.AddCell(CDec(current("Cijena"))).cellStyle = "Broj2"
                row.AddCell(CDec(current("Iznos"))).cellStyle = "Broj2"
                ' Example: a carry-over of 1,000.00 and rows of 200.00 and 50.00 give 1,250.00 in
                ' the UKUPNO row.
                _convert += CDec(current("Iznos"))
            Next

            row = t.AddRow
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell(_convert).cellStyle = "HeaderKolonaDoljnjaBroj"

            ' Two trailing empty rows close the sheet.
            row = t.AddRow
            row = t.AddRow

            ' A non-empty name writes the file. An empty name skips saving and copies the shared
            ' styles, so the caller can render exDokument itself.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
                For Each item In ExcelCellStyle.styles
                    out_styles.Add(item.Key, item.Value)
                Next

            End If

            Return True
        Catch ex As Exception
            ' Errors are reported to the user directly instead of being rethrown, so callers only
            ' see False.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the daily takings overview. Each row of Tablica from _DatumOd onward becomes one
    ''' line: Datum, Broj, one amount per column from index 3 on, and Ukupno. Below the rows come
    ''' totals for the listed rows and totals over the whole table.
    ''' </summary>
    Public Function DnevniUtrzak(ByVal file_name As String, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _Veleprodaja As Boolean, ByVal kPrintanje As Baza.Printanje,
                                Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean
        Try


            exDokument = New ExcelExportLib.ExcelDocument
            Dim t = exDokument.AddTable("Dnevni utržak")
            ' Sheet columns are Datum, Broj, and one 100-wide column for each Tablica column from
            ' index 2 on. For a table of Count columns that is Count sheet columns, the same
            ' number of cells each data row writes.
            t.AddColumn(True, 125)
            t.AddColumn(True, 55)
            For i As Integer = 2 To kPrintanje.Tablica.Columns.Count - 1
                t.AddColumn(True, 100)

            Next
            ' The same style names as in KnjigaProdajeUsluga are registered again, here with
            ' right-aligned numbers and centred dates.
            Dim oStyle3 = ExcelCellStyle.AddCellStyle("Naslov")
            oStyle3.vertical = eVerticalAlignment.Center
            oStyle3.Font.Bold = True

            Dim oHead3 = ExcelCellStyle.AddCellStyle("MojHeader")
            oHead3.vertical = eVerticalAlignment.Center
            oHead3.Font.Bold = True
            oHead3.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oBrojHead3 = ExcelCellStyle.AddCellStyle("HeaderBroj")
            oBrojHead3.horizontal = eHorizontalAlignment.Right
            oBrojHead3.numberFormat = "#,##0.00"
            oBrojHead3.vertical = eVerticalAlignment.Center
            oBrojHead3.Font.Bold = True
            oBrojHead3.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oKolonaDoljnjaText3 = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            oKolonaDoljnjaText3.vertical = eVerticalAlignment.Center
            oKolonaDoljnjaText3.Font.Bold = True
            oKolonaDoljnjaText3.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)
            oKolonaDoljnjaText3.AddBorder(eBorderPosition.Left, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oKolonaDoljnjaBroj3 = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            oKolonaDoljnjaBroj3.horizontal = eHorizontalAlignment.Right
            oKolonaDoljnjaBroj3.numberFormat = "#,##0.00"
            oKolonaDoljnjaBroj3.vertical = eVerticalAlignment.Center
            oKolonaDoljnjaBroj3.Font.Bold = True
            oKolonaDoljnjaBroj3.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)
            oKolonaDoljnjaBroj3.AddBorder(eBorderPosition.Left, eBorderStyle.Continuous, eBorderWeight.medium, Drawing.Color.Black)

            Dim oDatum3 = ExcelCellStyle.AddCellStyle("Datum")
            oDatum3.horizontal = eHorizontalAlignment.Center
            oDatum3.numberFormat = "dd.MM.yyyy"
            oDatum3.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            Dim oNaziv3 = ExcelCellStyle.AddCellStyle("Naziv")
            oNaziv3.wrapText = True
            oNaziv3.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            Dim oBrojevi3 = ExcelCellStyle.AddCellStyle("Brojevi")
            oBrojevi3.wrapText = True
            oBrojevi3.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            Dim oBrojevi23 = ExcelCellStyle.AddCellStyle("Broj2")
            oBrojevi23.horizontal = eHorizontalAlignment.Right
            oBrojevi23.numberFormat = "#,##0.00"
            oBrojevi23.wrapText = True
            oBrojevi23.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.thin, Drawing.Color.Black)

            Dim row = t.AddRow
            row = t.AddRow
            row.AddCell("PREGLED DNEVNIH UTRŽAKA PREMA NAČINU PLAĆANJA").cellStyle = "Naslov"
            row = t.AddRow
            row = t.AddRow
            If _Veleprodaja = True Then
                row.AddCell("SUSTAV : VELEPRODAJA").cellStyle = "Naslov"
            Else
                row.AddCell("SUSTAV : MALOPRODAJA").cellStyle = "Naslov"
            End If
            row = t.AddRow
            ' The accounting-period line always starts on 1 January of the _DatumOd year, whatever
            ' the requested start day.
            row.AddCell("ISPIS PO OBRAČUNSKOM PERIODU OD " & Format(New Date(_DatumOd.Year, 1, 1), "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            row = t.AddRow
            row.AddCell("ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Naslov"

            row = t.AddRow
            row.AddCell("Datum").cellStyle = "MojHeader"
            row.AddCell("Broj").cellStyle = "MojHeader"
            ' ukupnoMuh gets one zeroed slot for each column from index 3 on, plus a final slot
            ' for Ukupno. Example: with 7 table columns, slots 0 to 3 hold columns 3 to 6 and slot
            ' 4 holds Ukupno.
            Dim ukupnoMuh() As Decimal
            Dim brojac As Integer = 1
            For mm As Integer = 2 To kPrintanje.Tablica.Columns.Count - 1
                Array.Resize(ukupnoMuh, brojac)
                ukupnoMuh.SetValue(0D, brojac - 1)
                brojac += 1
            Next
            ' Header cells come from the table's own column names, so adding a payment column to
            ' Tablica adds a report column without any change here.
            For mm As Integer = 3 To kPrintanje.Tablica.Columns.Count - 1
                row.AddCell(kPrintanje.Tablica.Columns.Item(mm).ColumnName).cellStyle = "MojHeader"
            Next
            row.AddCell("Ukupno").cellStyle = "MojHeader"
            ' Takes rows later than one second before midnight of _DatumOd, that is, from the
            ' start day on. The filter has no upper bound, and _datumDo appears only in the
            ' printed headings.
            Dim arrSelectult As DataRow() = kPrintanje.Tablica.Select("Datum > " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True), "Datum")

            row = t.AddRow
            Dim _cell As ExcelExportLib.ExcelCell = row.AddCell("Donos iz prethodnog razdoblja")
            _cell.cellStyle = "MojHeader"
            ' The label spans the Datum and Broj columns, and SkipCell(1) moves past the covered
            ' column so the next amount lands in column 3.
            _cell._cellMergeAcros = 1
            row.SkipCell(1)
            Dim ukupno As Decimal
            For mm As Integer = 3 To kPrintanje.Tablica.Columns.Count - 1

                Try
                    ' Column names are bracketed so that names with spaces or special characters
                    ' still parse in the Compute expression. The sum takes every earlier row in
                    ' Tablica, not only those of the current year.
                    ukupno = kPrintanje.Tablica.Compute("SUM([" & kPrintanje.Tablica.Columns.Item(mm).ColumnName & "])",
                            "[" & kPrintanje.Tablica.Columns.Item(mm).ColumnName &
                            "] IS NOT NULL AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True))
                Catch ex As Exception
                    ' A failed Compute, such as a DBNull sum when no earlier rows exist, is shown
                    ' as zero.
                    ukupno = 0
                End Try

                row.AddCell(ukupno).cellStyle = "HeaderBroj"
            Next
            ' The Ukupno carry-over is computed on its own, because the loop above stops before
            ' the column written as the last cell.
            Try
                ukupno = kPrintanje.Tablica.Compute("SUM([Ukupno])",
                        "[Ukupno] IS NOT NULL AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True))
            Catch ex As Exception
                ukupno = 0
            End Try
            row.AddCell(ukupno).cellStyle = "HeaderBroj"
            For i1 As Integer = 0 To arrSelectult.Length - 1
                Dim current = arrSelectult(i1)
                row = t.AddRow
                row.AddCell(eDateType.Date, CDate(current("Datum"))).cellStyle = "Datum"
                row.AddCell(current("Broj").ToString).cellStyle = "Naziv"

                For mm As Integer = 3 To kPrintanje.Tablica.Columns.Count - 1

                    ' Amounts go both into the sheet and into the running totals, and slot mm - 3
                    ' keeps column 3 in slot 0.
                    row.AddCell(CDec(arrSelectult(i1).Item(mm))).cellStyle = "Broj2"
                    ukupnoMuh(mm - 3) += CDec(arrSelectult(i1).Item(mm))
                Next
                row.AddCell(CDec(arrSelectult(i1).Item("Ukupno"))).cellStyle = "Broj2"
                ' The last slot collects Ukupno for the listed rows only, so the UKUPNO row
                ' excludes the carry-over.
                ukupnoMuh(ukupnoMuh.Length - 1) += CDec(arrSelectult(i1).Item("Ukupno"))
            Next
            row = t.AddRow
            ' The label spans the first two columns, as in the carry-over row, so the totals line
            ' up under their headers.
            _cell = row.AddCell("UKUPNO")
            _cell.cellStyle = "HeaderKolonaDoljnjaText"
            _cell._cellMergeAcros = 1
            row.SkipCell(1)
            row.cells(row.cells.Count - 1)._cellMergeAcros = 1

            For mm As Integer = 3 To kPrintanje.Tablica.Columns.Count - 1

                row.AddCell(ukupnoMuh(mm - 3)).cellStyle = "HeaderKolonaDoljnjaBroj"
            Next
            ' Example: listed Ukupno values of 120.00 and 80.00 give 200.00 here, whatever the
            ' carry-over was.
            row.AddCell(ukupnoMuh(ukupnoMuh.Length - 1)).cellStyle = "HeaderKolonaDoljnjaBroj"
            row = t.AddRow
            _cell = row.AddCell("UKUPNO OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy"))
            _cell.cellStyle = "HeaderKolonaDoljnjaText"
            _cell._cellMergeAcros = 1
            row.SkipCell(1)
            ' This row applies no date filter, so each column is summed over every row of Tablica,
            ' including rows before _DatumOd.
            For mm As Integer = 3 To kPrintanje.Tablica.Columns.Count - 1
                Try
                    ukupno = kPrintanje.Tablica.Compute("SUM([" & kPrintanje.Tablica.Columns.Item(mm).ColumnName & "])",
                            "[" & kPrintanje.Tablica.Columns.Item(mm).ColumnName &
                            "] IS NOT NULL")
                Catch ex As Exception
                    ukupno = 0
                End Try

                row.AddCell(ukupno).cellStyle = "HeaderKolonaDoljnjaBroj"
            Next
            ' The grand Ukupno also spans the whole table, and a failed Compute shows zero.
            Try
                ukupno = kPrintanje.Tablica.Compute("SUM([Ukupno])",
                        "[Ukupno] IS NOT NULL")
            Catch ex As Exception
                ukupno = 0
            End Try
            row.AddCell(ukupno).cellStyle = "HeaderKolonaDoljnjaBroj"
            row = t.AddRow

            ' Output follows the same rule as the ledger: save when a name is given, otherwise
            ' hand back the document and a copy of the styles.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
                For Each item In ExcelCellStyle.styles
                    out_styles.Add(item.Key, item.Value)
                Next

            End If

            Return True
        Catch ex As Exception
            ' Any failure, including a DBNull amount in a listed row, is shown to the user, and
            ' the method returns False.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            Return False
        End Try
    End Function

End Class
