' Builds Excel workbooks of per-day figures from the _TablaProdaja data table, for the period
' between _DatumOd and _DatumDo. Each export method first registers named cell styles. It then
' writes a title block and a header row, computes summary values with DataTable.Compute, and
' writes one row per table row in the chosen sort order. Total, maximum, minimum and average
' footer rows follow, and the document is saved to the given path. Cells refer to styles only by
' name string, so the names set on cells must match the registered ones exactly. Both methods
' return True after a successful save and False when any step throws.
Imports System.Drawing

Partial Public Class Graf
    Implements ComponentModel.INotifyPropertyChanged, IDisposable


#Region "Properties"


#End Region

#Region "Metode"

    ''' <summary>
    ''' Writes the purchase-versus-sale sheet with four columns: date, purchases, sales and their
    ''' difference. Purchase values are negated on output, in the day rows and in the footers alike,
    ''' so the sheet shows them with the opposite sign to the stored column. Any exception,
    ''' including a failed save, lands in the empty outer catch and the function ends without a
    ''' Return, which gives the Boolean default False.
    ''' </summary>
    Public Function ExportOdnosDani(file_name As String) As Boolean
        Try

            Dim doc As New ExcelExportLib.ExcelDocument
            Dim table = doc.AddTable("prodaja-nabava-dani")
            ' Four column definitions, one for each cell written per row below; all four take the
            ' same arguments.
            table.AddColumn(True, 130)
            table.AddColumn(True, 130)
            table.AddColumn(True, 130)
            table.AddColumn(True, 130)


            Dim style As ExcelExportLib.ExcelCellStyle 'temp style

            ' Styles are created through the shared AddCellStyle by name and configured through
            ' the returned object. The single local variable is reused, so every setting after an
            ' AddCellStyle call belongs to that newly added style.
            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            ' Thousands separator and exactly two decimals, so 1234.5 is shown as 1,234.50.
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            ' The total row gets medium black borders above and below. The Avg variants, used by
            ' the MAX, MIN and AVG rows, get thin dark-gray borders instead, which sets the grand
            ' total apart from the statistics.
            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)


            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)


            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)


            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)


            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            style.numberFormat = "dd.MM.yyyy"
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            style.numberFormat = "#,##0.00"
            style.wrapText = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            Dim row As ExcelExportLib.ExcelRow

            ' A blank leading row comes first, then the title line and the period line, each in
            ' the bold Naslov style.
            table.AddRow() 'naslov prodaje
            row = table.AddRow()
            row.AddCell("Odnos nabava-prodaja po danima").cellStyle = "Naslov"

            row = table.AddRow()
            ' The period comes from the class fields _DatumOd and _DatumDo, formatted as
            ' day.month.year.
            row.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"

            table.AddRow() 'prazan red

            'header

            row = table.AddRow()
            row.AddCell("Datum").cellStyle = "Header"
            row.AddCell("Nabava").cellStyle = "Header"
            row.AddCell("Prodaja").cellStyle = "Header"
            row.AddCell("Razlika (prodaja-nabava)").cellStyle = "Header"


            Dim prodaja, prodaja_max, prodaja_min, suma_prodaje_bez_nepoznatog, nabava, nabava_avg, nabava_min, nabava_max, razlika, razlika_min, razlika_max, razlika_avg As Decimal
            Dim row_prodaje As DataRow
            Dim redovi_prodaje() As DataRow
            Dim sr As Integer
            Dim sort As String

            ' Each aggregate has its own Try, so one failure does not stop the others. Compute
            ' returns an Object that is converted implicitly to Decimal. When no row passes the
            ' filter it yields DBNull, the conversion throws, and the catch substitutes 0, so an
            ' empty table gives zeros in every footer cell.
            Try 'razlika avg
                razlika_avg = _TablaProdaja.Compute("AVG(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                razlika_avg = 0
            End Try
            Try 'razlika max
                razlika_max = _TablaProdaja.Compute("MAX(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                razlika_max = 0
            End Try
            Try 'razlika min
                razlika_min = _TablaProdaja.Compute("MIN(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                razlika_min = 0
            End Try
            Try 'razlika ukupno
                razlika = _TablaProdaja.Compute("SUM(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                razlika = 0
            End Try

            Try 'prodaja avg
                ' The sales average includes zero-sales days, while MAX and MIN below skip zeros.
                ' For sales 0, 10 and 50 the AVG is 20, the MIN is 10 rather than 0, and the MAX
                ' is 50.
                prodaja = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                prodaja = 0
            End Try
            Try 'prodaja max
                prodaja_max = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                prodaja_max = 0
            End Try
            Try 'prodaja min
                prodaja_min = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                prodaja_min = 0
            End Try

            Try 'suma 
                ' A zero row adds nothing to a sum, so this is the total over all non-null sales.
                suma_prodaje_bez_nepoznatog = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                suma_prodaje_bez_nepoznatog = 0
            End Try

            Try 'nabava avg
                ' Purchase statistics, the average included, skip zero days, unlike the sales
                ' average. They are negated inside the expression so they match the negated day
                ' cells.
                nabava_avg = _TablaProdaja.Compute("0 - AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                nabava_avg = 0
            End Try
            Try 'nabava min
                ' Negation reverses order, so 0 - MIN(nabava) is the largest displayed purchase
                ' and feeds the MAX footer row, while 0 - MAX(nabava) feeds MIN. With stored
                ' values -100 and -40, MIN is -100, shown as 100 under MAX, and -40 is shown as 40
                ' under MIN.
                nabava_min = _TablaProdaja.Compute("0 - MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                nabava_min = 0
            End Try
            Try 'nabava max
                nabava_max = _TablaProdaja.Compute("0 - MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                nabava_max = 0
            End Try

            Try 'nabava ukupno
                ' Excluding zero rows does not change a sum, so this is the negated total of all
                ' non-null purchases.
                nabava = _TablaProdaja.Compute("0- SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                nabava = 0
            End Try

            ' An empty sort string leaves Select returning rows in the table's own order. That
            ' also happens when Sortiranje is off or IndexSortiranja matches no case.
            sort = String.Empty
            If Sortiranje Then
                Select Case IndexSortiranja
                    Case 0
                        If SortAsc Then
                            sort = "datum"
                        Else
                            sort = "datum DESC"
                        End If
                    Case 1
                        If SortAsc Then
                            sort = "prodaja"
                        Else
                            sort = "prodaja DESC"
                        End If
                    Case 2
                        If SortAsc Then
                            ' Purchases are shown negated, so sorting the stored value descending
                            ' gives ascending displayed values. Stored -40 then -100 appear as 40
                            ' then 100, which is why these two branches are the reverse of the
                            ' other cases.
                            sort = "nabava DESC"
                        Else
                            sort = "nabava"
                        End If
                End Select
            End If

            ' An empty filter selects every row; only the sort expression shapes the result.
            redovi_prodaje = _TablaProdaja.Select(String.Empty, sort)

            For sr = 0 To redovi_prodaje.Length - 1
                row_prodaje = redovi_prodaje(sr)

                Dim row_prodaje_real As ExcelExportLib.ExcelRow = table.AddRow()

                With row_prodaje_real
                    ' datum is converted with CDate, and nabava, prodaja and razlika with CDec. A
                    ' null in any of them throws, which ends the whole export through the outer
                    ' catch with a False result.
                    .AddCell(ExcelExportLib.eDateType.Date, CDate(row_prodaje("datum"))).cellStyle = "Datum"
                    ' Negated here to match the negated purchase aggregates in the footers.
                    .AddCell((0 - CDec(row_prodaje("nabava")))).cellStyle = "Broj2"
                    .AddCell(CDec(row_prodaje("prodaja"))).cellStyle = "Broj2"
                    .AddCell(CDec(row_prodaje("razlika"))).cellStyle = "Broj2"
                End With

            Next

            'footer
            Dim row_footer_ukupno As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_ukupno
                .AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
                ' Footer cells use the precomputed aggregates rather than the written rows, so
                ' they cover every table row whatever the sort order.
                .AddCell(nabava).cellStyle = "HeaderKolonaDoljnjaBroj"
                .AddCell(suma_prodaje_bez_nepoznatog).cellStyle = "HeaderKolonaDoljnjaBroj"
                .AddCell(razlika).cellStyle = "HeaderKolonaDoljnjaBroj"
            End With

            ' Blank separator row between the total and the statistics rows.
            table.AddRow()

            'footer
            Dim row_footer_max As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_max
                .AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
                ' nabava_min goes in the MAX row because the negated minimum is the largest
                ' displayed purchase.
                .AddCell(nabava_min).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
                .AddCell(prodaja_max).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
                .AddCell(razlika_max).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            End With

            'footer
            Dim row_footer_min As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_min
                .AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
                ' By the same reversal, the negated maximum is the smallest displayed non-zero
                ' purchase.
                .AddCell(nabava_max).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
                .AddCell(prodaja_min).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
                .AddCell(razlika_min).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            End With

            'footer
            Dim row_footer_avg As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_avg
                .AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
                .AddCell(nabava_avg).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
                ' prodaja holds the sales average computed earlier, zero days included.
                .AddCell(prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
                .AddCell(razlika_avg).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            End With



            ' Two trailing blank rows close the sheet.
            table.AddRow()
            table.AddRow()

            ' Save writes the document to file_name. A failure here is also caught by the outer
            ' handler and turns into a False result.
            doc.Save(file_name)

            Return True
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Writes a two-column sheet of date and sales. It uses the same style set, title layout and
    ''' footer rows as ExportOdnosDani, but without purchases or differences. It returns True after
    ''' saving and False if anything throws.
    ''' </summary>
    Public Function ExportProdajaDani(file_name As String) As Boolean
        Try

            Dim doc As New ExcelExportLib.ExcelDocument
            Dim table = doc.AddTable("Prodaja po danima")
            ' Two column definitions, matching the two cells written per row.
            table.AddColumn(True, 130)
            table.AddColumn(True, 130)


            Dim style As ExcelExportLib.ExcelCellStyle 'temp style

            ' The same style names as in ExportOdnosDani are registered here, since the cells
            ' below pick up styles by those names.
            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)


            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            style.numberFormat = "#,##0.00"
            style.vertical = ExcelExportLib.eVerticalAlignment.Center
            style.Font.Bold = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)


            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            style.numberFormat = "dd.MM.yyyy"
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            style.numberFormat = "#,##0.00"
            style.wrapText = True
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            Dim row As ExcelExportLib.ExcelRow

            table.AddRow() 'naslov prodaje
            row = table.AddRow()
            row.AddCell("Pregled prodaje po danima").cellStyle = "Naslov"

            row = table.AddRow()
            row.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"

            table.AddRow() 'prazan red

            'header

            row = table.AddRow()
            row.AddCell("Datum").cellStyle = "Header"
            row.AddCell("Prodaja").cellStyle = "Header"


            Dim prodaja_avg, prodaja_min, prodaja_max, suma_prodaje_bez_nepoznatog As Decimal
            Dim row_prodaje As DataRow
            Dim redovi_prodaje() As DataRow
            Dim sr As Integer
            Dim sort As String

            Try 'prodaja avg
                ' Zero-sales days count toward the average but are excluded from MAX and MIN. Any
                ' aggregate with no matching row falls back to 0 through its catch.
                prodaja_avg = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                prodaja_avg = 0
            End Try
            Try 'prodaja max
                prodaja_max = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                prodaja_max = 0
            End Try
            Try 'prodaja min
                prodaja_min = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                prodaja_min = 0
            End Try

            Try 'suma 
                suma_prodaje_bez_nepoznatog = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                suma_prodaje_bez_nepoznatog = 0
            End Try

            ' Only date (0) and sales (1) sorting exist here, so any other IndexSortiranja value,
            ' including 2, keeps the table's own order.
            sort = String.Empty
            If Sortiranje Then

                Select Case IndexSortiranja
                    Case 0
                        If SortAsc Then
                            sort = "datum"
                        Else
                            sort = "datum DESC"
                        End If
                    Case 1
                        If SortAsc Then
                            sort = "prodaja"
                        Else
                            sort = "prodaja DESC"
                        End If
                End Select
            End If

            redovi_prodaje = _TablaProdaja.Select(String.Empty, sort)

            For sr = 0 To redovi_prodaje.Length - 1
                row_prodaje = redovi_prodaje(sr)

                Dim row_prodaje_real As ExcelExportLib.ExcelRow = table.AddRow()

                With row_prodaje_real
                    .AddCell(ExcelExportLib.eDateType.Date, CDate(row_prodaje("datum"))).cellStyle = "Datum"
                    ' A null sale is written as 0 instead of failing the conversion, so the day
                    ' still appears. The footer aggregates filter with IS NOT NULL, so such a day
                    ' is not part of the AVG even though it shows 0.
                    .AddCell(If(IsDBNull(row_prodaje("prodaja")), 0D, CDec(row_prodaje("prodaja")))).cellStyle = "Broj2"
                End With

            Next

            'footer
            Dim row_footer_ukupno As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_ukupno
                .AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
                ' Total of all non-null sales from Compute, independent of the rows' sort order.
                .AddCell(suma_prodaje_bez_nepoznatog).cellStyle = "HeaderKolonaDoljnjaBroj"
            End With

            table.AddRow()
            'footer
            Dim row_footer_max As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_max
                .AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
                ' Largest non-zero sale, or 0 when no non-zero sale exists.
                .AddCell(prodaja_max).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            End With

            'footer
            Dim row_footer_min As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_min
                .AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
                ' Smallest non-zero sale, so days shown as 0 never set this value.
                .AddCell(prodaja_min).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            End With

            'footer
            Dim row_footer_avg As ExcelExportLib.ExcelRow = table.AddRow()

            With row_footer_avg
                .AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
                ' Average over non-null sales, zero days included.
                .AddCell(prodaja_avg).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            End With

            table.AddRow()
            table.AddRow()

            ' Any exception from saving or an earlier step skips the Return, and the function
            ' yields False.
            doc.Save(file_name)

            Return True
        Catch ex As Exception

        End Try
    End Function


#End Region

End Class
