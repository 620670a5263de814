' Exports the in-memory table _TablaProdaja to Excel files through ExcelExportLib, one method per
' report: money amounts from the prodaja column and quantities from the kolicina column. Both
' methods follow the same path. They create a document with one three-column sheet and register
' named cell styles. They then write a title block with the period from _DatumOd to _DatumDo, one
' row per table row in the order chosen by Sortiranje, IndexSortiranja and SortAsc, a total row
' and MAX, MIN and AVG rows, and finally save to the given path. The class members they read must
' be filled before either method is called, and neither method assigns to them.
Imports System.ComponentModel

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' Builds and saves the sales-amount report. It returns True only after Save succeeds. Any
    ''' exception lands in the empty outer Catch, and the Function then ends without a Return, so it
    ''' yields the Boolean default False; callers learn of a failure only through that value.
    ''' </summary>
    Public Function ExportProdajaUslugeIznos(file_name As String) As Boolean

        Try
            Dim xlDocument As New ExcelExportLib.ExcelDocument
            Dim xlTable As ExcelExportLib.ExcelTable
            ' The sheet gets three columns in a fixed order (code, name, value) with widths 100,
            ' 175 and 130; every row below adds its cells in that same order.
            xlTable = xlDocument.AddTable("Prodaja usluga")
            xlTable.AddColumn(True, 100)
            xlTable.AddColumn(True, 175)
            xlTable.AddColumn(True, 130)

            Dim style As ExcelExportLib.ExcelCellStyle

            ' Styles are registered by name through the shared AddCellStyle and applied later by
            ' assigning the same string to a cell's cellStyle, so renaming a style means renaming
            ' every use below.
            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            ' "#,##0.00" shows two decimals with thousands grouping, so 1234.5 appears as 1,234.50
            ' under an English locale.
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            ' The Doljnja styles frame the total row with medium black borders above and below,
            ' while the Avg variants further down use thin dark gray borders for the MAX, MIN and
            ' AVG rows.
            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
            style.wrapText = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            style.numberFormat = "#,##0.00"
            style.wrapText = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.Black)

            Dim xlRow As ExcelExportLib.ExcelRow

            ' A bare AddRow leaves an empty spacer row, so the sheet opens with spacer, title,
            ' period line, spacer and then the column header row.
            xlTable.AddRow()

            xlTable.AddRow().AddCell("Pregled iznosa prodaje usluga").cellStyle = "Naslov"
            ' Both dates are formatted as two-digit day, two-digit month and four-digit year
            ' separated by dots.
            xlTable.AddRow().AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            xlTable.AddRow()

            xlRow = xlTable.AddRow()
            xlRow.AddCell("Šifra").cellStyle = "Header"
            xlRow.AddCell("Naziv").cellStyle = "Header"
            xlRow.AddCell("Iznos").cellStyle = "Header"

            Dim ukupno As Decimal
            Dim max_prodaja, min_prodaja, avg_prodaja As Decimal

            ' Each aggregate sits in its own Try. When no row passes the filter, Compute returns
            ' DBNull and CDec throws, so that one figure falls back to 0 without stopping the
            ' export.
            Try
                ' AVG counts zero amounts while MAX and MIN skip them. For prodaja values 0, 50
                ' and 150, AVG is 200 / 3 = 66.67, MAX is 150, MIN is 50 rather than 0, and SUM is
                ' 200.
                avg_prodaja = CDec(_TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL"))
            Catch ex As Exception
                avg_prodaja = 0
            End Try

            Try
                max_prodaja = CDec(_TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"))
            Catch ex As Exception
                max_prodaja = 0
            End Try

            Try
                min_prodaja = CDec(_TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"))
            Catch ex As Exception
                min_prodaja = 0
            End Try

            Try
                ' The sum over all non-null amounts feeds the UKUPNO row written after the data
                ' rows.
                ukupno = CDec(_TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL"))
            Catch ex As Exception
                ukupno = 0
            End Try

            ' An empty sort string leaves the rows in the table's own order; that happens when
            ' Sortiranje is False or IndexSortiranja is outside 0 to 2.
            Dim sort_text As String = String.Empty

            If Sortiranje Then

                ' Index 0 sorts by sifra, 1 by naziv and 2 by prodaja; when SortAsc is False, DESC
                ' is appended to reverse the order.
                Select Case IndexSortiranja

                    Case 0
                        If SortAsc Then
                            sort_text = "sifra"
                        Else
                            sort_text = "sifra DESC"
                        End If

                    Case 1
                        If SortAsc Then
                            sort_text = "naziv"
                        Else
                            sort_text = "naziv DESC"
                        End If

                    Case 2
                        If SortAsc Then
                            sort_text = "prodaja"
                        Else
                            sort_text = "prodaja DESC"
                        End If

                End Select

            End If

            ' An empty filter makes Select return every row, ordered by sort_text.
            Dim ret As DataRow() = _TablaProdaja.Select(String.Empty, sort_text)
            For Each row As DataRow In ret

                xlRow = xlTable.AddRow()

                xlRow.AddCell(row("sifra").ToString).cellStyle = "Naziv"
                xlRow.AddCell(row("naziv").ToString).cellStyle = "Naziv"
                ' The amount is written as a Decimal so the Broj2 number format applies. A DBNull
                ' here makes CDec throw, which jumps to the outer Catch before Save, so no file is
                ' written and the method returns False.
                xlRow.AddCell(CDec(row("prodaja"))).cellStyle = "Broj2"

            Next

            ' The total row leaves the code column blank but styled, so the border runs across all
            ' three columns.
            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            xlRow.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            xlRow.AddCell(ukupno).cellStyle = "HeaderKolonaDoljnjaBroj"

            xlTable.AddRow()

            ' MAX, MIN and AVG follow the total after one spacer row and show 0 wherever the
            ' matching Compute failed.
            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell(max_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell(min_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell(avg_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            xlTable.AddRow()
            xlTable.AddRow()
            ' Save comes last, so any earlier exception leaves nothing on disk; the two empty rows
            ' before it are part of the saved sheet.
            xlDocument.Save(file_name)


            ' This is the only path that returns True.
            Return True

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Follows the same layout and flow as ExportProdajaUslugeIznos but reads the kolicina column
    ''' of _TablaProdaja, and the max_prodaja, min_prodaja and avg_prodaja variables hold quantities
    ''' here. It returns True after Save, or False through the empty Catch when any step throws.
    ''' </summary>
    Public Function ExportNabavaArtikliKolicina(file_name As String) As Boolean

        Try
            Dim xlDocument As New ExcelExportLib.ExcelDocument
            Dim xlTable As ExcelExportLib.ExcelTable
            xlTable = xlDocument.AddTable("Nabava po artiklima")
            xlTable.AddColumn(True, 100)
            xlTable.AddColumn(True, 175)
            xlTable.AddColumn(True, 130)

            Dim style As ExcelExportLib.ExcelCellStyle

            ' Registers the same style names and settings as the amount export. The cells below
            ' refer to these names, so a style change should be made in both methods to keep the
            ' two reports alike.
            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.DarkGray)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
            style.wrapText = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            style.numberFormat = "#,##0.00"
            style.wrapText = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, Color.Black)

            Dim xlRow As ExcelExportLib.ExcelRow

            ' The opening rows are spacer, title, period line and spacer, the same as in the
            ' amount report.
            xlTable.AddRow()
            xlTable.AddRow().AddCell("Pregled količina nabave artikala").cellStyle = "Naslov"
            xlTable.AddRow().AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            xlTable.AddRow()

            xlRow = xlTable.AddRow()
            xlRow.AddCell("Šifra").cellStyle = "Header"
            xlRow.AddCell("Naziv").cellStyle = "Header"
            xlRow.AddCell("Količina").cellStyle = "Header"

            Dim ukupno As Decimal
            Dim max_prodaja, min_prodaja, avg_prodaja As Decimal

            ' The aggregates follow the same zero rules as the amount report. For kolicina values
            ' 0, 4 and 8, AVG is 12 / 3 = 4, MAX is 8, MIN is 4 because zero is skipped, and SUM
            ' is 12; if no row matches, the failed CDec leaves the figure at 0.
            Try
                avg_prodaja = CDec(_TablaProdaja.Compute("AVG(kolicina)", "kolicina IS NOT NULL"))
            Catch ex As Exception
                avg_prodaja = 0
            End Try

            Try
                max_prodaja = CDec(_TablaProdaja.Compute("MAX(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0"))
            Catch ex As Exception
                max_prodaja = 0
            End Try

            Try
                min_prodaja = CDec(_TablaProdaja.Compute("MIN(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0"))
            Catch ex As Exception
                min_prodaja = 0
            End Try

            Try
                ukupno = CDec(_TablaProdaja.Compute("SUM(kolicina)", "kolicina IS NOT NULL"))
            Catch ex As Exception
                ukupno = 0
            End Try

            Dim sort_text As String = String.Empty

            ' Sorting follows the same index mapping as the amount report, except that index 2
            ' orders by kolicina.
            If Sortiranje Then

                Select Case IndexSortiranja

                    Case 0
                        If SortAsc Then
                            sort_text = "sifra"
                        Else
                            sort_text = "sifra DESC"
                        End If

                    Case 1
                        If SortAsc Then
                            sort_text = "naziv"
                        Else
                            sort_text = "naziv DESC"
                        End If

                    Case 2
                        If SortAsc Then
                            sort_text = "kolicina"
                        Else
                            sort_text = "kolicina DESC"
                        End If

                End Select

            End If

            ' Select with an empty filter again returns every row, ordered by sort_text or left in
            ' table order when sort_text is empty.
            Dim ret As DataRow() = _TablaProdaja.Select(String.Empty, sort_text)
            For Each row As DataRow In ret

                xlRow = xlTable.AddRow()

                xlRow.AddCell(row("sifra").ToString).cellStyle = "Naziv"
                xlRow.AddCell(row("naziv").ToString).cellStyle = "Naziv"
                ' A DBNull quantity makes CDec throw, so the export stops before Save and the
                ' method returns False.
                xlRow.AddCell(CDec(row("kolicina"))).cellStyle = "Broj2"

            Next

            ' The total row shows the sum of all non-null quantities under medium black borders.
            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            xlRow.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            xlRow.AddCell(ukupno).cellStyle = "HeaderKolonaDoljnjaBroj"

            xlTable.AddRow()

            ' The statistics rows come in the order MAX, MIN, AVG, each 0 when its Compute had no
            ' matching rows.
            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell(max_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell(min_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            xlRow = xlTable.AddRow()
            xlRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            xlRow.AddCell(avg_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            xlTable.AddRow()
            xlTable.AddRow()
            ' The file is written only here, after every row has been added.
            xlDocument.Save(file_name)


            ' Reached only when Save returned without throwing.
            Return True

        Catch ex As Exception
        End Try

    End Function

End Class
