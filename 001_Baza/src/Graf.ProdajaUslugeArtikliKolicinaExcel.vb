' Builds two quantity-of-sales spreadsheet reports from the class's in-memory sales table and
' saves each to a file. Both export methods follow the same path. They register named cell styles,
' then write title and period rows and a column header. Next comes one row per sales record in the
' chosen sort order, followed by a total row and MAX, MIN and AVG rows, and finally the save. Both
' read _TablaProdaja, the period fields _DatumOd and _DatumDo, and the sort settings Sortiranje,
' IndexSortiranja and SortAsc as they stand at call time, so a caller sets these first. The two
' methods differ only in sheet name and title text, and each returns True only once saving
' completes.
Imports Tipovi
Imports System.Data.SQLite
Imports System.ComponentModel

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable


#Region "Export PDF/Excel"
    ''' <summary>
    ''' Writes the services quantity report to file_name. The function name serves as the return
    ''' variable and starts as False. It becomes True only after Save returns, so an exception at
    ''' any step, including a bad row or a write error, ends in the empty outer Catch and the caller
    ''' sees just False, with no exception details.
    ''' </summary>
    Public Function ExportProdajaUslugeKolicina(file_name As String) As Boolean
        Try
            'Create a ExcelDocument
            Dim xlsDoc As New ExcelExportLib.ExcelDocument

            'Add some tables to the document
            Dim tblTableClanovi As ExcelExportLib.ExcelTable = xlsDoc.AddTable("Prodaja usluga")

            ' Widths 100, 175 and 130 go to the three columns in the order every row below adds
            ' its cells: code, name, quantity.
            tblTableClanovi.AddColumn(True, 100)
            tblTableClanovi.AddColumn(True, 175)
            tblTableClanovi.AddColumn(True, 130)

            ' Definiranje Stilova ============================================================================================================

            ' Stil za Naslove
            Dim cellStyleNaslov As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            ' Styles are registered by name through a shared AddCellStyle call, and cells later
            ' refer to them only by that string. A renamed style must therefore be renamed in
            ' every cellStyle assignment as well.
            cellStyleNaslov.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleNaslov.Font.Bold = True

            ' Stil za Zaglavlje
            Dim cellStyleHeader As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            cellStyleHeader.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeader.Font.Bold = True
            cellStyleHeader.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            ' Stil za Zaglavlje Brojka
            Dim cellStyleHeaderBroj As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            ' The format "#,##0.00" shows two decimals with thousands grouping, so a quantity of
            ' 1234.5 appears as 1,234.50.
            cellStyleHeaderBroj.numberFormat = "#,##0.00"
            cellStyleHeaderBroj.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderBroj.Font.Bold = True
            cellStyleHeaderBroj.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)


            ' Stil za header SUM-a donji text
            Dim cellStyleHeaderKolonaDoljnjaText As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            cellStyleHeaderKolonaDoljnjaText.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaText.Font.Bold = True

            ' Medium black lines above and below set the UKUPNO total row apart from the data
            ' rows.
            cellStyleHeaderKolonaDoljnjaText.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            cellStyleHeaderKolonaDoljnjaText.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            ' Stil za header SUM-a donji broj
            Dim cellStyleHeaderKolonaDoljnjaBroj As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            cellStyleHeaderKolonaDoljnjaBroj.numberFormat = "#,##0.00"
            cellStyleHeaderKolonaDoljnjaBroj.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaBroj.Font.Bold = True

            cellStyleHeaderKolonaDoljnjaBroj.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            cellStyleHeaderKolonaDoljnjaBroj.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            'Stil za header AVG-a donji text
            Dim cellStyleHeaderKolonaDoljnjaTextAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            cellStyleHeaderKolonaDoljnjaTextAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaTextAvg.Font.Bold = True

            ' The MAX, MIN and AVG rows use thin dark gray lines, visually lighter than the total
            ' row.
            cellStyleHeaderKolonaDoljnjaTextAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            cellStyleHeaderKolonaDoljnjaTextAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)

            ' Stil za header AVG-a donji broj
            Dim cellStyleHeaderKolonaDoljnjaBrojAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            cellStyleHeaderKolonaDoljnjaBrojAvg.numberFormat = "#,##0.00"
            cellStyleHeaderKolonaDoljnjaBrojAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaBrojAvg.Font.Bold = True

            cellStyleHeaderKolonaDoljnjaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            cellStyleHeaderKolonaDoljnjaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)

            'Stil za ispis naziva
            Dim cellStyleNaziv As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
            ' Wrapping keeps long names inside the second, 175-wide column.
            cellStyleNaziv.wrapText = True
            cellStyleNaziv.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            'Stil za ispis količine
            Dim cellStyleBroj2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            cellStyleBroj2.numberFormat = "#,##0.00"
            cellStyleBroj2.wrapText = True
            cellStyleBroj2.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            ' Kraj :: Definiranje stilova ============================================================================================================

            'Dodajem prazan redak
            tblTableClanovi.AddRow()

            'Dodajem Naslov
            tblTableClanovi.AddRow.AddCell("Pregled količina prodaje usluga").cellStyle = "Naslov"

            'Dodajem Datume
            tblTableClanovi.AddRow.AddCell("Razdoblje od " + Format(_DatumOd, "dd.MM.yyyy") + " do " + Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"

            'Dodajem prazan redak
            tblTableClanovi.AddRow()

            ' Header labels line up with the three columns and with the three cells each data row
            ' adds.
            Dim rno As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            ' Zaglavlje
            rno.AddCell("Šifra").cellStyle = "Header"
            rno.AddCell("Naziv").cellStyle = "Header"
            rno.AddCell("Količina").cellStyle = "Header"

            ' All four figures are computed over the whole table before any row is written, so
            ' they do not depend on the sort order chosen below.
            Dim dtAVG As Decimal
            Dim dtMAX As Decimal
            Dim dtMIN As Decimal
            Dim dtSUM As Decimal

            ' DataTable.Compute returns an Object that is converted to Decimal here. When no row
            ' passes the filter, Compute returns DBNull and the conversion throws, so the Catch
            ' sets 0; an empty table therefore yields 0 for all four figures.
            Try
                ' AVG kolone
                dtAVG = _TablaProdaja.Compute("AVG(kolicina)", "kolicina IS NOT NULL")

            Catch ex As Exception
                dtAVG = 0
            End Try


            ' MAX and MIN skip zero quantities, while SUM and AVG keep them. For quantities 0, 2
            ' and 4 the report shows SUM 6, AVG 2, MAX 4 and MIN 2. If every quantity is 0, MAX
            ' and MIN match no rows and fall back to 0.
            Try
                ' MAX kolone
                dtMAX = _TablaProdaja.Compute("MAX(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0")
            Catch ex As Exception
                dtMAX = 0
            End Try

            Try
                ' MIN kolone
                dtMIN = _TablaProdaja.Compute("MIN(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0")
            Catch ex As Exception
                dtMIN = 0
            End Try

            ' The total counts every non-null quantity, zeros included.
            Try
                ' SUM kolone
                dtSUM = _TablaProdaja.Compute("SUM(kolicina)", "kolicina IS NOT NULL")
            Catch ex As Exception
                dtSUM = 0
            End Try

            ' An empty sort string makes Select keep the table's own row order. It stays empty
            ' when Sortiranje is False or when IndexSortiranja is outside 0 to 2.
            Dim SortStr As String = String.Empty

            If Sortiranje Then
                ' Index 0, 1 and 2 pick the code, name and quantity columns, and SortAsc False
                ' appends DESC. For example, index 2 with SortAsc False gives "kolicina DESC",
                ' largest quantity first.
                Select Case IndexSortiranja
                    Case 0
                        If SortAsc Then
                            SortStr = "sifra"
                        Else
                            SortStr = "sifra DESC"
                        End If
                    Case 1
                        If SortAsc Then
                            SortStr = "naziv"
                        Else
                            SortStr = "naziv DESC"
                        End If
                    Case 2
                        If SortAsc Then
                            SortStr = "kolicina"
                        Else
                            SortStr = "kolicina DESC"
                        End If
                End Select
            End If
            Dim dr As DataRow
            Dim druns() As DataRow

            ' An empty filter selects every row, including rows with a null quantity, unlike the
            ' aggregate filters above.
            druns = _TablaProdaja.Select(String.Empty, SortStr)

            For drc As Integer = 0 To druns.Length - 1
                dr = druns(drc)

                Dim row As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
                row.AddCell(dr("sifra").ToString).cellStyle = "Naziv"
                row.AddCell(dr("naziv").ToString).cellStyle = "Naziv"
                ' CDec needs a real value here. A row whose kolicina is DBNull makes it throw,
                ' which skips the save and returns False, even though the aggregates above
                ' tolerate nulls.
                row.AddCell(CDec(dr("kolicina"))).cellStyle = "Broj2"
            Next

            ' The total row follows the last data row directly. Its first cell is left empty so
            ' the label sits under Naziv and the figure under Količina.
            Dim rsum As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            rsum.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            rsum.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            rsum.AddCell(dtSUM).cellStyle = "HeaderKolonaDoljnjaBroj"

            'Dodajem prazan redak
            tblTableClanovi.AddRow()

            'MAX
            Dim rmax As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            ' After one blank row, MAX, MIN and AVG follow in that fixed order. Each pairs a label
            ' in the name column with its figure in the quantity column.
            rmax.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmax.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmax.AddCell(dtMAX).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'MIN
            Dim rmin As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            rmin.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmin.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmin.AddCell(dtMIN).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'AVG
            Dim ravg As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            ravg.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            ravg.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            ravg.AddCell(dtAVG).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'Dodajem prazan redak
            tblTableClanovi.AddRow()
            ' Two trailing empty rows close the table before the document is saved.
            tblTableClanovi.AddRow()


            'Save created document
            xlsDoc.Save(file_name)

            ' Reached only when Save returns without throwing.
            ExportProdajaUslugeKolicina = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Writes the articles quantity report to file_name using the same layout, styles, aggregates
    ''' and sort mapping as ExportProdajaUslugeKolicina; only the sheet name and title differ. Both
    ''' read _TablaProdaja, so the report shows whatever rows that table holds when called. Keep the
    ''' two methods in step when changing columns, styles or sorting. Returns True only after a
    ''' successful save; any exception is swallowed and leaves False.
    ''' </summary>
    Public Function ExportProdajaArtikliKolicina(file_name As String) As Boolean
        Try
            'Create a ExcelDocument
            Dim xlsDoc As New ExcelExportLib.ExcelDocument

            'Add some tables to the document
            Dim tblTableClanovi As ExcelExportLib.ExcelTable = xlsDoc.AddTable("Prodaja po artiklima")

            ' Code, name and quantity columns, in the same order and widths as the services
            ' report.
            tblTableClanovi.AddColumn(True, 100)
            tblTableClanovi.AddColumn(True, 175)
            tblTableClanovi.AddColumn(True, 130)

            ' Definiranje Stilova ============================================================================================================

            ' Stil za Naslove
            Dim cellStyleNaslov As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            ' Every cellStyle string used further down must match one of the names registered in
            ' this block.
            cellStyleNaslov.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleNaslov.Font.Bold = True

            ' Stil za Zaglavlje
            Dim cellStyleHeader As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            cellStyleHeader.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeader.Font.Bold = True
            cellStyleHeader.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            ' Stil za Zaglavlje Brojka
            Dim cellStyleHeaderBroj As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            cellStyleHeaderBroj.numberFormat = "#,##0.00"
            cellStyleHeaderBroj.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderBroj.Font.Bold = True
            cellStyleHeaderBroj.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)


            ' Stil za header SUM-a donji text
            Dim cellStyleHeaderKolonaDoljnjaText As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            cellStyleHeaderKolonaDoljnjaText.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaText.Font.Bold = True

            cellStyleHeaderKolonaDoljnjaText.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            cellStyleHeaderKolonaDoljnjaText.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            ' Stil za header SUM-a donji broj
            Dim cellStyleHeaderKolonaDoljnjaBroj As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            ' Two decimals with thousands grouping: 1234.5 shows as 1,234.50.
            cellStyleHeaderKolonaDoljnjaBroj.numberFormat = "#,##0.00"
            cellStyleHeaderKolonaDoljnjaBroj.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaBroj.Font.Bold = True

            cellStyleHeaderKolonaDoljnjaBroj.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            cellStyleHeaderKolonaDoljnjaBroj.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            'Stil za header AVG-a donji text
            Dim cellStyleHeaderKolonaDoljnjaTextAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            cellStyleHeaderKolonaDoljnjaTextAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaTextAvg.Font.Bold = True

            cellStyleHeaderKolonaDoljnjaTextAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            cellStyleHeaderKolonaDoljnjaTextAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)

            ' Stil za header AVG-a donji broj
            Dim cellStyleHeaderKolonaDoljnjaBrojAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            cellStyleHeaderKolonaDoljnjaBrojAvg.numberFormat = "#,##0.00"
            cellStyleHeaderKolonaDoljnjaBrojAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            cellStyleHeaderKolonaDoljnjaBrojAvg.Font.Bold = True

            cellStyleHeaderKolonaDoljnjaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)
            cellStyleHeaderKolonaDoljnjaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DarkGray)

            'Stil za ispis naziva
            Dim cellStyleNaziv As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
            cellStyleNaziv.wrapText = True
            cellStyleNaziv.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            'Stil za ispis količine
            Dim cellStyleBroj2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            cellStyleBroj2.numberFormat = "#,##0.00"
            cellStyleBroj2.wrapText = True
            cellStyleBroj2.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            ' Kraj :: Definiranje stilova ============================================================================================================

            'Dodajem prazan redak
            tblTableClanovi.AddRow()

            'Dodajem Naslov
            tblTableClanovi.AddRow.AddCell("Pregled količina prodaje artikala").cellStyle = "Naslov"

            'Dodajem Datume
            tblTableClanovi.AddRow.AddCell("Razdoblje od " + Format(_DatumOd, "dd.MM.yyyy") + " do " + Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"

            'Dodajem prazan redak
            tblTableClanovi.AddRow()

            ' The three header labels match the three cells written per data row.
            Dim rno As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            ' Zaglavlje
            rno.AddCell("Šifra").cellStyle = "Header"
            rno.AddCell("Naziv").cellStyle = "Header"
            rno.AddCell("Količina").cellStyle = "Header"

            Dim dtAVG As Decimal
            Dim dtMAX As Decimal
            Dim dtMIN As Decimal
            Dim dtSUM As Decimal

            ' If Compute finds no matching row, it yields DBNull; the failed conversion lands in
            ' the Catch, which reports 0 rather than aborting the export.
            Try
                ' AVG kolone
                dtAVG = _TablaProdaja.Compute("AVG(kolicina)", "kolicina IS NOT NULL")

            Catch ex As Exception
                dtAVG = 0
            End Try


            ' Zeros are excluded only for MAX and MIN. With quantities 0, 0 and 5, MAX and MIN are
            ' both 5, SUM is 5, and AVG is 5 divided by 3, shown as 1.67.
            Try
                ' MAX kolone
                dtMAX = _TablaProdaja.Compute("MAX(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0")
            Catch ex As Exception
                dtMAX = 0
            End Try

            Try
                ' MIN kolone
                dtMIN = _TablaProdaja.Compute("MIN(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0")
            Catch ex As Exception
                dtMIN = 0
            End Try

            Try
                ' SUM kolone
                dtSUM = _TablaProdaja.Compute("SUM(kolicina)", "kolicina IS NOT NULL")
            Catch ex As Exception
                dtSUM = 0
            End Try

            ' Sorting applies only to the data rows; the total and statistic rows stay at the
            ' bottom whatever order is chosen.
            Dim SortStr As String = String.Empty

            If Sortiranje Then
                ' IndexSortiranja 0, 1 or 2 sorts by code, name or quantity, with DESC added when
                ' SortAsc is False. Any other index leaves the string empty and the rows unsorted.
                Select Case IndexSortiranja
                    Case 0
                        If SortAsc Then
                            SortStr = "sifra"
                        Else
                            SortStr = "sifra DESC"
                        End If
                    Case 1
                        If SortAsc Then
                            SortStr = "naziv"
                        Else
                            SortStr = "naziv DESC"
                        End If
                    Case 2
                        If SortAsc Then
                            SortStr = "kolicina"
                        Else
                            SortStr = "kolicina DESC"
                        End If
                End Select
            End If
            Dim dr As DataRow
            Dim druns() As DataRow

            ' Select returns an array of the rows, and the loop writes them in exactly that order.
            druns = _TablaProdaja.Select(String.Empty, SortStr)

            For drc As Integer = 0 To druns.Length - 1
                dr = druns(drc)

                Dim row As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
                row.AddCell(dr("sifra").ToString).cellStyle = "Naziv"
                row.AddCell(dr("naziv").ToString).cellStyle = "Naziv"
                ' A DBNull quantity makes CDec throw, which ends the whole export through the
                ' outer Catch without saving.
                row.AddCell(CDec(dr("kolicina"))).cellStyle = "Broj2"
            Next

            ' The total row uses the medium black borders; its figure is the SUM computed before
            ' the loop.
            Dim rsum As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            rsum.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaText"
            rsum.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            rsum.AddCell(dtSUM).cellStyle = "HeaderKolonaDoljnjaBroj"

            'Dodajem prazan redak
            tblTableClanovi.AddRow()

            'MAX
            Dim rmax As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            ' The statistic rows reuse the thin gray styles, with the label in the name column and
            ' the value in the quantity column.
            rmax.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmax.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmax.AddCell(dtMAX).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'MIN
            Dim rmin As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            rmin.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmin.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            rmin.AddCell(dtMIN).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'AVG
            Dim ravg As ExcelExportLib.ExcelRow = tblTableClanovi.AddRow
            ravg.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnjaTextAvg"
            ravg.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            ravg.AddCell(dtAVG).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            'Dodajem prazan redak
            tblTableClanovi.AddRow()
            tblTableClanovi.AddRow()


            'Save created document
            xlsDoc.Save(file_name)

            ' Set only after Save has finished; every earlier exception leaves the result False.
            ExportProdajaArtikliKolicina = True
        Catch ex As Exception
        End Try
    End Function

#End Region

End Class
