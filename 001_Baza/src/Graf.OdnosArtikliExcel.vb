' Exports the per-article purchase-versus-sales table held in _TablaProdaja to an Excel file
' through ExcelExportLib. ExportOdnosArtikli builds the sheet in a fixed order: column widths,
' named cell styles, a title block with the _DatumOd to _DatumDo period, a header row, one row per
' data row sorted by Sortiranje, IndexSortiranja and SortAsc, then total, maximum, minimum and
' average rows. All summary figures come from DataTable.Compute before any data row is written.
' The nabava column is shown negated in every row, so its statistics are negated the same way to
' match the column they sit under.
Imports System.ComponentModel

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Exportira prikazanu tablicu u excel
    ''' </summary>
    ''' <param name="file_name"></param>
    ''' <returns></returns>
    Public Function ExportOdnosArtikli(ByVal file_name As String) As Boolean
        ' Any exception here lands in the outer Catch and becomes a False return. That includes a
        ' failed cast, a failed Compute or a failed Save. The caller gets no exception detail, so
        ' it cannot tell which step failed.
        Try
            Dim edoc As New ExcelExportLib.ExcelDocument()
            Dim table As ExcelExportLib.ExcelTable = edoc.AddTable("prodaja-nabava-artikli")

            ' There are five columns, matching the five cells that every header, data and summary
            ' row adds: code, name, purchase, sale and difference. The second argument is the
            ' width, so the name column is the widest.
            table.AddColumn(True, 100)
            table.AddColumn(True, 230)
            table.AddColumn(True, 130)
            table.AddColumn(True, 130)
            table.AddColumn(True, 130)

            'naslov 
            Dim cell_style As ExcelExportLib.ExcelCellStyle
            ' Cells pick up these styles only through the name strings set on cellStyle further
            ' down. A style renamed here must also be renamed at every assignment that uses it.
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            cell_style.vertical = ExcelExportLib.eVerticalAlignment.Center
            cell_style.Font.Bold = True

            'stil headera
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            cell_style.vertical = ExcelExportLib.eVerticalAlignment.Center
            cell_style.Font.Bold = True
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            'stil headera broj
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            ' The format "#,##0.00" groups thousands and always shows two decimals, so 1234.5
            ' appears as 1,234.50.
            cell_style.numberFormat = "#,##0.00"
            cell_style.vertical = ExcelExportLib.eVerticalAlignment.Center
            cell_style.Font.Bold = True
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            'stil headera kolone (sa strane na dnu tablice)
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            cell_style.vertical = ExcelExportLib.eVerticalAlignment.Center
            cell_style.Font.Bold = True
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            'stil headera kolone broj (sa strane na dnu tablice)
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            cell_style.numberFormat = "#,##0.00"
            cell_style.vertical = ExcelExportLib.eVerticalAlignment.Center
            cell_style.Font.Bold = True
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            'stil headera kolone (sa strane na dnu tablice) prosjek
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            cell_style.vertical = ExcelExportLib.eVerticalAlignment.Center
            cell_style.Font.Bold = True
            ' The statistic-row styles use thin dark-gray borders. The total-row styles use medium
            ' black ones, which sets the MAX, MIN and AVG rows apart from the UKUPNO row.
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)

            'stil headera kolone broj (sa strane na dnu tablice) prosjek
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            cell_style.numberFormat = "#,##0.00"
            cell_style.vertical = ExcelExportLib.eVerticalAlignment.Center
            cell_style.Font.Bold = True
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)

            'stil teksta artiklag
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
            cell_style.wrapText = True
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            'stil teksta artiklag
            cell_style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            cell_style.numberFormat = "#,##0.00"
            cell_style.wrapText = True
            cell_style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            'Header info
            Dim row As ExcelExportLib.ExcelRow = table.AddRow
            row = table.AddRow
            row.AddCell("Odnos nabava-prodaja po artiklima").cellStyle = "Naslov"
            row = table.AddRow
            ' The "dd.MM.yyyy" format gives day, month and four-digit year separated by dots, with
            ' day and month padded to two digits.
            row.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            row = table.AddRow

            row = table.AddRow

            row.AddCell("Šifra").cellStyle = "Header"
            row.AddCell("Naziv").cellStyle = "Header"
            row.AddCell("Nabava").cellStyle = "Header"
            row.AddCell("Prodaja").cellStyle = "Header"
            row.AddCell("Razlika (prodaja-nabava)").cellStyle = "Header"

            Dim _nabava_avg, _nabava_min, _nabava_max, _nabava_sum As Decimal
            Dim _prodaja_avg, _prodaja_max, _prodaja_min, _prodaja_sum As Decimal
            Dim _razlika_avg, _razlika_min, _razlika_max, _razlika_sum As Decimal

            ' When no row matches, Compute returns DBNull, and CDec on DBNull throws. Each inner
            ' Catch therefore turns an empty table, or a failed expression, into a zero in the
            ' summary rows instead of aborting the export.
            Try
                ' The razlika statistics exclude only nulls, so rows with a zero difference still
                ' count toward the average, minimum and maximum.
                _razlika_avg = CDec(_TablaProdaja.Compute("AVG(razlika)", "razlika IS NOT NULL"))
            Catch ex As Exception
                _razlika_avg = Decimal.Zero
            End Try

            Try
                _razlika_max = CDec(_TablaProdaja.Compute("MAX(razlika)", "razlika IS NOT NULL"))
            Catch ex As Exception
                _razlika_max = Decimal.Zero
            End Try

            Try
                _razlika_min = CDec(_TablaProdaja.Compute("MIN(razlika)", "razlika IS NOT NULL"))
            Catch ex As Exception
                _razlika_min = Decimal.Zero
            End Try

            Try
                _razlika_sum = CDec(_TablaProdaja.Compute("SUM(razlika)", "razlika IS NOT NULL"))
            Catch ex As Exception
                _razlika_sum = Decimal.Zero
            End Try

            Try
                _prodaja_avg = CDec(_TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL"))
            Catch ex As Exception
                _prodaja_avg = Decimal.Zero
            End Try

            Try
                ' For prodaja, the maximum and minimum skip zero values, but the average and sum
                ' include them. With sales 100, 0 and 50 the results are max 100, min 50, avg 50
                ' and sum 150.
                _prodaja_max = CDec(_TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"))
            Catch ex As Exception
                _prodaja_max = Decimal.Zero
            End Try

            Try
                _prodaja_min = CDec(_TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"))
            Catch ex As Exception
                _prodaja_min = Decimal.Zero
            End Try

            Try
                _prodaja_sum = CDec(_TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL"))
            Catch ex As Exception
                _prodaja_sum = Decimal.Zero
            End Try


            Try
                ' Each nabava statistic skips zeros and is negated by the "0 -" prefix. With
                ' nabava values -120, -80 and 0, the zero is dropped and the results are avg 100,
                ' min 120, max 80 and sum 200. These match the negated values shown in the column.
                _nabava_avg = CDec(_TablaProdaja.Compute("0 - AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                _nabava_avg = Decimal.Zero
            End Try

            Try
                _nabava_min = CDec(_TablaProdaja.Compute("0 - MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                _nabava_min = Decimal.Zero
            End Try

            Try
                _nabava_max = CDec(_TablaProdaja.Compute("0 - MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                _nabava_max = Decimal.Zero
            End Try

            Try
                ' Dropping zeros does not change a sum, so this filter affects only the averages,
                ' minimums and maximums above.
                _nabava_sum = CDec(_TablaProdaja.Compute("0- SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                _nabava_sum = Decimal.Zero
            End Try


            'pregledaj sortiranje
            Dim order_by As String = String.Empty
            ' order_by stays empty when sorting is off or IndexSortiranja is outside 0 to 3. In
            ' that case rows come out in the table's own order.
            If Me.Sortiranje Then
                Select Case Me.IndexSortiranja

                    Case 0 'sifra
                        If Me.SortAsc = True Then
                            order_by = "sifra"
                        Else
                            order_by = "sifra DESC"
                        End If

                    Case 1 'naziv
                        If Me.SortAsc = True Then
                            order_by = "naziv"
                        Else
                            order_by = "naziv DESC"
                        End If

                    Case 2 'prodaja
                        If Me.SortAsc = True Then
                            order_by = "prodaja"
                        Else
                            order_by = "prodaja DESC"
                        End If

                    Case 3 'nabava
                        ' For nabava the direction is inverted because the column is displayed
                        ' negated. With values -120 and -80, "nabava DESC" yields -80 first, so
                        ' the sheet shows 80 then 120, which is ascending as displayed.
                        If Me.SortAsc = True Then
                            order_by = "nabava DESC"
                        Else
                            order_by = "nabava"
                        End If

                    Case Else

                End Select
            End If

            Dim rows As DataRow()
            ' An empty filter string selects every row, and order_by only decides their sequence.
            rows = Me._TablaProdaja.Select(String.Empty, order_by)

            For i As Integer = 0 To rows.Length - 1
                Dim r As DataRow = rows(i)

                row = table.AddRow
                row.AddCell(r("sifra").ToString).cellStyle = "Naziv"
                row.AddCell(r("naziv").ToString).cellStyle = "Naziv"
                ' CDec throws on a DBNull cell. A single null in nabava, prodaja or razlika on any
                ' row therefore sends control to the outer Catch, and the export returns False.
                ' Subtracting from zero shows nabava with its sign flipped, consistent with the
                ' negated summary figures.
                row.AddCell(Decimal.Zero - CDec(r("nabava"))).cellStyle = "Broj2"
                row.AddCell(CDec(r("prodaja"))).cellStyle = "Broj2"
                row.AddCell(CDec(r("razlika"))).cellStyle = "Broj2"
            Next

            'red sume
            row = table.AddRow
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell(_nabava_sum).cellStyle = "HeaderKolonaDoljnjaBroj"
            row.AddCell(_prodaja_sum).cellStyle = "HeaderKolonaDoljnjaBroj"
            row.AddCell(_razlika_sum).cellStyle = "HeaderKolonaDoljnjaBroj"

            'razmak
            row = table.AddRow

            'red max
            row = table.AddRow
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            ' The MAX row takes _nabava_min because the largest negated value equals the negation
            ' of the smallest stored one: -(-120) = 120 beats -(-80) = 80.
            row.AddCell(_nabava_min).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            row.AddCell(_prodaja_max).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            row.AddCell(_razlika_max).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'red min
            row = table.AddRow
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            ' By the same reasoning, the MIN row takes _nabava_max, the negation of the largest
            ' stored nabava.
            row.AddCell(_nabava_max).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            row.AddCell(_prodaja_min).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            row.AddCell(_razlika_min).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'red avg
            row = table.AddRow
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(_nabava_avg).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            row.AddCell(_prodaja_avg).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            row.AddCell(_razlika_avg).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'razmak
            row = table.AddRow

            row = table.AddRow


            ' Saving is the last step, so True is returned only after the whole sheet has been
            ' built and written to file_name.
            edoc.Save(file_name)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
