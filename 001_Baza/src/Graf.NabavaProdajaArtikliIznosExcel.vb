' Builds report spreadsheets of per-article amounts from the _TablaProdaja data table, one for
' purchase amounts (nabava) and one for sales amounts (prodaja), each saved to the given file
' path. Both functions run the same steps. They register named cell styles, write the title and
' period rows, compute the total, maximum, minimum and average, add one detail row per data row in
' the chosen sort order, then append the footer rows and save. The period comes from the class
' state _DatumOd and _DatumDo, and the ordering from Sortiranje, IndexSortiranja and SortAsc, so
' these must be set before an export is called.
Imports ExcelExportLib

Partial Public Class Graf
    Implements System.ComponentModel.INotifyPropertyChanged, System.IDisposable

#Region "Fields"

#End Region

#Region "Public"

''' <summary>
''' Returns True only after the file is saved. Any exception lands in the empty Catch, and the
''' function then ends without a Return, so it yields the Boolean default False and no file is
''' written.
''' </summary>
Function ExportNabavaArtikliIznos(ByVal file_name As String) As Boolean
        Try
            Dim doc As ExcelDocument = New ExcelDocument
            Dim table As ExcelTable = doc.AddTable("Nabava po artiklima")
            ' Three columns, in order code, name and amount. Their widths are 100, 175 and 130.
            table.AddColumn(True, 100)
            table.AddColumn(True, 175)
            table.AddColumn(True, 130)

            'create styles
            Dim cellStyle As ExcelCellStyle = Nothing
            '####################################################
            cellStyle = ExcelCellStyle.AddCellStyle("Naslov")
            ' Styles are registered by name through the shared ExcelCellStyle.AddCellStyle, and
            ' cells later refer to them only by that string. A renamed style must therefore be
            ' renamed in every cellStyle assignment below.
            cellStyle.vertical = eVerticalAlignment.Center
            cellStyle.Font.Bold = True
            '####################################################
            cellStyle = ExcelCellStyle.AddCellStyle("Header")
            cellStyle.vertical = eVerticalAlignment.Center
            cellStyle.Font.Bold = True
            ' These border settings (left side, continuous, thin, black) are reused by the later
            ' styles, which override weight or colour where they need a lighter line.
            Dim _llBorder As eBorderPosition = eBorderPosition.Left
            Dim _lsBorder As eBorderStyle = eBorderStyle.Continuous
            Dim _lwBorder As eBorderWeight = eBorderWeight.Thin
            Dim _lcBorder As Color = Color.Black
            cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
            '####################################################
            cellStyle = ExcelCellStyle.AddCellStyle("HeaderBroj")
            ' "#,##0.00" shows amounts with digit grouping and two decimals, so 1234.5 is shown as
            ' 1,234.50 under a comma-grouping culture.
            cellStyle.numberFormat = "#,##0.00"
            cellStyle.vertical = eVerticalAlignment.Center
            cellStyle.Font.Bold = True
            cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
            '####################################################
            cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            ' The total-row styles carry both a left and a right thin black border, so the UKUPNO
            ' row is closed on both sides.
            cellStyle.vertical = eVerticalAlignment.Center
            cellStyle.Font.Bold = True
            cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, _lwBorder, _lcBorder)
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
			cellStyle.numberFormat = "#,##0.00"
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, _lwBorder, _lcBorder)
			''####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
			' The MAX/MIN/AVG rows use hairline dark-gray borders on both sides, which sets them
			' apart from the heavier total row.
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(eBorderPosition.Left, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
			''####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
			cellStyle.numberFormat = "#,##0.00"
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(eBorderPosition.Left, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
            '####################################################
            cellStyle = ExcelCellStyle.AddCellStyle("Naziv")
            ' Detail cells wrap long text, and a black hairline on the left separates the columns.
            cellStyle.wrapText = True
            cellStyle.AddBorder(_llBorder, _lsBorder, eBorderWeight.Hair, _lcBorder)
            '####################################################
            cellStyle = ExcelCellStyle.AddCellStyle("Broj2")
            cellStyle.numberFormat = "#,##0.00"
            cellStyle.wrapText = True
            cellStyle.AddBorder(_llBorder, _lsBorder, eBorderWeight.Hair, _lcBorder)
            '####################################################

            Dim row As ExcelRow

            'title
            row = table.AddRow
            ' The first AddRow above leaves an empty top row, and only this second row gets the
            ' report title.
            row = table.AddRow
            row.AddCell("Pregled iznosa nabave artikala").cellStyle = "Naslov"
            row = table.AddRow
            ' The period line formats both dates as day.month.year. For example, 1 March 2024 to
            ' 31 March 2024 gives "Razdoblje od 01.03.2024 do 31.03.2024".
            row.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"

            'empty line
            row = table.AddRow

            'header
            row = table.AddRow
            row.AddCell("Šifra").cellStyle = "Header"
            row.AddCell("Naziv").cellStyle = "Header"
            row.AddCell("Iznos").cellStyle = "Header"

            ' The footer statistics are computed over the whole table before the detail rows are
            ' written, so they do not depend on the sort order.
            Dim avg_bc As Decimal
            Dim max_bc As Decimal
            Dim min_bc As Decimal
            Dim ukupno_bc As Decimal
            ' Every purchase aggregate filters out both null and zero amounts, so zero rows do not
            ' pull the average down. For amounts 10, 0 and 20 the AVG is 15, not 10, while the SUM
            ' stays 30. If Compute fails, or its result can't be cast to Decimal, the value falls
            ' back to 0.
            Try : avg_bc = CType(_TablaProdaja.Compute("AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0"), Decimal) : Catch ex As Exception : avg_bc = 0 : End Try
            Try : max_bc = CType(_TablaProdaja.Compute("MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0"), Decimal) : Catch ex As Exception : max_bc = 0 : End Try
            Try : min_bc = CType(_TablaProdaja.Compute("MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0"), Decimal) : Catch ex As Exception : min_bc = 0 : End Try
            Try : ukupno_bc = CType(_TablaProdaja.Compute("SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0"), Decimal) : Catch ex As Exception : ukupno_bc = 0 : End Try

            'detail
            Dim dr As DataRow

            ' An empty sort string makes Select keep the table's default row order. It stays empty
            ' when sorting is off or when IndexSortiranja is anything other than 0, 1 or 2.
            Dim sort As String = String.Empty
            If Sortiranje = True Then
                ' Index 0 sorts by code, 1 by name and 2 by amount. SortAsc set to False appends
                ' DESC.
                Select Case IndexSortiranja
                    Case 0 : If SortAsc = True Then sort = "sifra" Else sort = "sifra DESC"
                    Case 1 : If SortAsc = True Then sort = "naziv" Else sort = "naziv DESC"
                    Case 2 : If SortAsc = True Then sort = "nabava" Else sort = "nabava DESC"
                End Select
            End If
            ' The empty filter selects every row, including rows whose amount is zero or null,
            ' even though such rows were left out of the aggregates.
            For Each dr In _TablaProdaja.Select(String.Empty, sort)
                row = table.AddRow
                row.AddCell(dr("sifra").ToString).cellStyle = "Naziv"
                row.AddCell(dr("naziv").ToString).cellStyle = "Naziv"
                ' CDec throws on a null amount, which aborts the whole export through the outer
                ' Catch.
                row.AddCell(CDec(dr("nabava"))).cellStyle = "Broj2"
            Next

            'footer
            row = table.AddRow
            ' The total row leaves the code column blank and puts its label in the name column, so
            ' the number lines up under the amounts.
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell(ukupno_bc).cellStyle = "HeaderKolonaDoljnjaBroj"

            'empty line
            row = table.AddRow

            'footer
            row = table.AddRow
            ' One blank row separates the total from these three statistic rows, which appear in
            ' the order MAX, MIN, AVG.
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(max_bc).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            row = table.AddRow
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(min_bc).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            row = table.AddRow
            row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(avg_bc).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'empty line
            row = table.AddRow
            row = table.AddRow

            ' The file is written only after every row has been added, so a failure earlier in the
            ' method leaves no partial file from this call.
            doc.Save(file_name)
            Return True
        Catch ex As Exception

        End Try
	End Function

	''' <summary>
	''' Produces the sales version of the report. It has the same layout, styles, sorting and footer
	''' as the purchase export, but reads the prodaja column and uses its own title and sheet name.
	''' </summary>
	Function ExportProdajaArtikliIznos(ByVal file_name As String) As Boolean
		Try
			Dim doc As ExcelDocument = New ExcelDocument
			Dim table As ExcelTable = doc.AddTable("Prodaja po artiklima")
			table.AddColumn(True, 100)
			table.AddColumn(True, 175)
			table.AddColumn(True, 130)

			'create styles
			Dim cellStyle As ExcelCellStyle = Nothing
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("Naslov")
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("Header")
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			Dim _llBorder As eBorderPosition = eBorderPosition.Left
			Dim _lsBorder As eBorderStyle = eBorderStyle.Continuous
			Dim _lwBorder As eBorderWeight = eBorderWeight.Thin
			Dim _lcBorder As Color = Color.Black
			cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderBroj")
			cellStyle.numberFormat = "#,##0.00"
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, _lwBorder, _lcBorder)
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
			cellStyle.numberFormat = "#,##0.00"
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(_llBorder, _lsBorder, _lwBorder, _lcBorder)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, _lwBorder, _lcBorder)
			''####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(eBorderPosition.Left, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
			''####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
			cellStyle.numberFormat = "#,##0.00"
			cellStyle.vertical = eVerticalAlignment.Center
			cellStyle.Font.Bold = True
			cellStyle.AddBorder(eBorderPosition.Left, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
			cellStyle.AddBorder(eBorderPosition.Right, _lsBorder, eBorderWeight.Hair, Color.DarkGray)
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("Naziv")
			cellStyle.wrapText = True
			cellStyle.AddBorder(_llBorder, _lsBorder, eBorderWeight.Hair, _lcBorder)
			'####################################################
			cellStyle = ExcelCellStyle.AddCellStyle("Broj2")
			cellStyle.numberFormat = "#,##0.00"
			cellStyle.wrapText = True
			cellStyle.AddBorder(_llBorder, _lsBorder, eBorderWeight.Hair, _lcBorder)
			'####################################################

			Dim row As ExcelRow

			'title
			row = table.AddRow
			row = table.AddRow
			row.AddCell("Pregled iznosa prodaje artikala").cellStyle = "Naslov"
			row = table.AddRow
			row.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"

			'empty line
			row = table.AddRow

			'header
			row = table.AddRow
			row.AddCell("Šifra").cellStyle = "Header"
			row.AddCell("Naziv").cellStyle = "Header"
			row.AddCell("Iznos").cellStyle = "Header"

			Dim avg_bc As Decimal
			Dim max_bc As Decimal
			Dim min_bc As Decimal
			Dim ukupno_bc As Decimal
			' Unlike the purchase report, AVG and SUM here skip only nulls, so zero sales count
			' toward the average. For sales of 10, 0 and 20 the AVG is 10 and the SUM is 30.
			Try : avg_bc = CType(_TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL"), Decimal) : Catch ex As Exception : avg_bc = 0 : End Try
			' MAX and MIN still leave out zero amounts. For 10, 0 and 20 the MIN is 10, not 0.
			' When no non-zero row exists, the catch sets both to 0.
			Try : max_bc = CType(_TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"), Decimal) : Catch ex As Exception : max_bc = 0 : End Try
			Try : min_bc = CType(_TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"), Decimal) : Catch ex As Exception : min_bc = 0 : End Try
			Try : ukupno_bc = CType(_TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL"), Decimal) : Catch ex As Exception : ukupno_bc = 0 : End Try

			'detail
			Dim dr As DataRow

			Dim sort As String = String.Empty
			If Sortiranje = True Then
				Select Case IndexSortiranja
					Case 0 : If SortAsc = True Then sort = "sifra" Else sort = "sifra DESC"
					Case 1 : If SortAsc = True Then sort = "naziv" Else sort = "naziv DESC"
					' Index 2 sorts by the sales amount, to match the column shown in this report.
					Case 2 : If SortAsc = True Then sort = "prodaja" Else sort = "prodaja DESC"
				End Select
			End If
			' All rows are listed, including rows with zero sales, even though those rows were
			' left out of MAX and MIN.
			For Each dr In _TablaProdaja.Select(String.Empty, sort)
				row = table.AddRow
				row.AddCell(dr("sifra").ToString).cellStyle = "Naziv"
				row.AddCell(dr("naziv").ToString).cellStyle = "Naziv"
				' As in the purchase export, a null prodaja value makes CDec throw, and the
				' function returns False.
				row.AddCell(CDec(dr("prodaja"))).cellStyle = "Broj2"
			Next

			'footer
			row = table.AddRow
			row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
			row.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
			row.AddCell(ukupno_bc).cellStyle = "HeaderKolonaDoljnjaBroj"

			'empty line
			row = table.AddRow

			'footer
			row = table.AddRow
			row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
			row.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
			row.AddCell(max_bc).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

			row = table.AddRow
			row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
			row.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
			row.AddCell(min_bc).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

			row = table.AddRow
			row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
			row.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
			row.AddCell(avg_bc).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

			'empty line
			row = table.AddRow
			row = table.AddRow

			' On success the saved file holds the title rows, the header, one row per table row,
			' the total row and the three statistic rows, followed by two trailing blank rows.
			doc.Save(file_name)
			Return True
		Catch ex As Exception

		End Try
	End Function

#End Region

End Class
