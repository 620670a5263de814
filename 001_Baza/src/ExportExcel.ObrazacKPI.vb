' Builds a one-sheet Excel workbook from the rows of kPrintanje.Tablica that fall in the requested
' period, laid out in fifteen numbered columns. Before the rows are read, DataTable.Compute totals
' the same table from 1 January of the start year up to the start date, which gives a
' carry-forward row and the first ledger number. Each period row adds its amounts both to those
' carry totals and to separate totals that start at zero, and these two sets fill the two closing
' rows. Rows go to one column group when Vrsta is above zero and to another when it equals zero,
' and within a group the column depends on whether NacinPlacanja equals the ID found by the
' payment-method lookup. The document is handed back through exDokument, then either saved to
' file_name or, when the name is empty, its registered cell styles are copied out through
' out_styles.
Imports ExcelExportLib

Partial Public Class ExportExcel
    ''' <summary>
    ''' Returns True once the sheet is built and saved or its styles are copied out. exDokument is
    ''' replaced by a new document on every call that gets that far, so any document the caller
    ''' passes in is not reused.
    ''' </summary>
    Public Function ObrazacKPI(ByVal file_name As String, ByVal _DatumOd As Date, ByVal _datumDo As Date, kPrintanje As Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean
        Try
            Dim redbrojPocetni As Integer
            Dim gotovina As Integer
            ' Stays -1 if the lookup below finds nothing or throws. In that case the "=" filters
            ' and branches match only rows whose NacinPlacanja is -1, and the "<>" ones take every
            ' other row.
            gotovina = -1
            Try
                ' The year's running ledger number starts one after the count of entries dated from 1
                ' January and before the start date. A zero count or a failed Compute starts it at
                ' 1.
                redbrojPocetni = CInt(kPrintanje.Tablica.Compute("COUNT(Datum)", "Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), True, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), True, True))) + 1
                If redbrojPocetni = 0 Then
                    redbrojPocetni = 1
                End If
            Catch ex As Exception
                redbrojPocetni = 1
            End Try
            ' These six totals cover only the requested period and start at zero. They fill the
            ' "UKUPNO ZA RAZDOBLJE" row, while the carry variables below grow into year-to-date
            ' totals.
            Dim ukupnoIznosDing As Decimal = 0
            Dim ukupnoNeDingIznos As Decimal = 0
            Dim ukupnoNeDingPorez As Decimal = 0
            Dim ukupnoIznosPovPorez As Decimal = 0
            Dim ukupnoPovPorezIznos As Decimal = 0
            Dim ukupnoPovPorezPorez As Decimal = 0
            Try
                Dim rowsNP() As DataRow
                ' Only the first matching row's ID is used, taken in the order the table holds its
                ' rows.
                rowsNP = kGlavna.TablicaNacinPlacanja.Select("Naziv LIKE '%gotovina%'")
                If rowsNP.Length > 0 Then
                    gotovina = rowsNP(0).Item("ID")
                End If
            Catch ex As Exception

            End Try

            ' Each of these six carry values feeds one column of the carry-forward row. The loop
            ' then adds period amounts to it, so by the "UKUPNO" row it holds the total from 1
            ' January through the end date.
            Dim iznosStDingPredhodni As Decimal
            Try
                ' When no row matches, SUM returns DBNull. Converting that to Decimal throws, so
                ' every catch in this series turns "nothing earlier this year" into 0. The range
                ' runs from 1 January to before midnight of the start date, so it cannot
                ' overlap the period rows.
                iznosStDingPredhodni = kPrintanje.Tablica.Compute("SUM(Iznos)", "Vrsta = 0 AND NacinPlacanja <> " & gotovina.ToString & " AND Iznos IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True))
            Catch e As Exception
                iznosStDingPredhodni = 0
            End Try

            Dim neDingIstPredhodni As Decimal
            Try
                ' Rows with Vrsta = 0 and the looked-up payment method, shown in column 10.
                neDingIstPredhodni = kPrintanje.Tablica.Compute("SUM(Iznos)", "Vrsta = 0 AND NacinPlacanja = " & gotovina.ToString & " AND Iznos IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True))
            Catch e As Exception
                neDingIstPredhodni = 0
            End Try

            Dim porezPredhodni As Decimal
            Try
                ' Tax on all Vrsta = 0 rows, whatever the payment method, shown in column 13.
                porezPredhodni = kPrintanje.Tablica.Compute("SUM(Porez)", "Vrsta = 0 AND Porez IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True))
            Catch e As Exception
                porezPredhodni = 0
            End Try

            Dim istPovPorezPredhodni As Decimal
            Try
                ' Rows with Vrsta above zero and the looked-up payment method, shown in column 5.
                ' Column 6 takes the other payment methods from the next query, and column 8 takes
                ' their tax.
                istPovPorezPredhodni = kPrintanje.Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL AND NacinPlacanja = " & gotovina.ToString & " AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Vrsta > 0")
            Catch e As Exception
                istPovPorezPredhodni = 0
            End Try

            Dim neDingPovPorezPredhodni As Decimal
            Try
                neDingPovPorezPredhodni = kPrintanje.Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL AND NacinPlacanja <> " & gotovina.ToString & " AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Vrsta > 0")
            Catch e As Exception
                neDingPovPorezPredhodni = 0
            End Try

            Dim porezPovPorezPredhodni As Decimal
            Try
                porezPovPorezPredhodni = kPrintanje.Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, 1, 1, 0, 0, 0), False, True) & " AND Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Vrsta >0")
            Catch e As Exception
                porezPovPorezPredhodni = 0
            End Try
            'definiranje stilova
            Dim sNaslov As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            sNaslov.Font.Bold = True
            sNaslov.wrapText = False

            Dim sNaslovHeader As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov_Header")
            sNaslovHeader.horizontal = eHorizontalAlignment.Center
            sNaslovHeader.vertical = eVerticalAlignment.Center
            sNaslovHeader.Font.Bold = True
            sNaslovHeader.wrapText = True
            ' The header style has left, top and right borders but no bottom border.
            sNaslovHeader.AddBorder(eBorderPosition.Left, eBorderStyle.Continuous, eBorderWeight.Thin, System.Drawing.Color.DimGray)
            sNaslovHeader.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Thin, System.Drawing.Color.DimGray)
            sNaslovHeader.AddBorder(eBorderPosition.Right, eBorderStyle.Continuous, eBorderWeight.Thin, System.Drawing.Color.DimGray)

            Dim sTekstBold As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Tekst_Bold")
            sTekstBold.Font.Bold = True
            sTekstBold.wrapText = False

            Dim sBrojBold As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj_Bold")
            sBrojBold.Font.Bold = True
            sBrojBold.numberFormat = "#,###,##0.00"
            sBrojBold.horizontal = eHorizontalAlignment.Right

            Dim sBroj As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj")
            sBroj.numberFormat = "#,###,##0.00"
            sBroj.horizontal = eHorizontalAlignment.Right

            Dim sDatum As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            sDatum.numberFormat = "dd.MM.yyyy"
            sDatum.horizontal = eHorizontalAlignment.Center
            sDatum.wrapText = True

            Dim sTekst As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Tekst")
            sTekst.wrapText = True

            ' The two "_Dole" styles add a right border and are used only on the two closing total
            ' rows.
            Dim sBrojBoldDole As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj_Bold_Dole")
            sBrojBoldDole.Font.Bold = True
            sBrojBoldDole.numberFormat = "#,###,##0.00"
            sBrojBoldDole.horizontal = eHorizontalAlignment.Right
            sBrojBoldDole.AddBorder(eBorderPosition.Right, eBorderStyle.Continuous, eBorderWeight.Thin, System.Drawing.Color.DimGray)

            Dim sTekstBoldDole As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Tekst_Bold_Dole")
            sTekstBoldDole.AddBorder(eBorderPosition.Right, eBorderStyle.Continuous, eBorderWeight.Thin, System.Drawing.Color.DimGray)

            ' The sheet has fifteen columns, matching the fifteen numbered header cells and the
            ' fifteen cells written for each data row.
            exDokument = New ExcelExportLib.ExcelDocument
            Dim sheet As ExcelExportLib.ExcelTable = exDokument.AddTable("Obrazac KPI")
            sheet.AddColumn(True, 25)
            sheet.AddColumn(True, 60)
            sheet.AddColumn(True, 50)
            sheet.AddColumn(True, 100)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)
            sheet.AddColumn(True, 53)

            Dim red As ExcelExportLib.ExcelRow
            red = sheet.AddRow()
            ' PartnerIspisMBOIB = 0 prints the MB number next to the company name; any other value
            ' prints the OIB.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                red.AddCell(bOpcijeTvrtka.NazivTvrtke & "    MB:" & bOpcijeTvrtka.MB).cellStyle = "Naslov"
            Else
                red.AddCell(bOpcijeTvrtka.NazivTvrtke & "    OIB :" & bOpcijeTvrtka.OIB).cellStyle = "Naslov"
            End If
            red.SkipCell(12)
            red.AddCell("OBRAZAC KPI").cellStyle = "Naslov"

            red = sheet.AddRow()
            red.AddCell(bOpcijeTvrtka.DajPunuAdresu() & ", " & bOpcijeTvrtka.Sjediste).cellStyle = "Naslov"
            red = sheet.AddRow()
            red = sheet.AddRow()
            red.AddCell("KNJIGA PRIMITAKA I IZDATAKA").cellStyle = "Naslov"
            red = sheet.AddRow()
            red = sheet.AddRow()
            ' The heading starts at 1 January rather than at _DatumOd because the "UKUPNO" row
            ' shows year-to-date figures.
            red.AddCell("ISPIS PO OBRAČUNSKOM PERIODU OD " & Format(New Date(_DatumOd.Year, 1, 1), "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            red = sheet.AddRow()
            red = sheet.AddRow()
            red = sheet.AddRow()
            ' This row only numbers the columns 1 to 15, and the data layout below follows that
            ' numbering.
            red.AddCell("1").cellStyle = "Naslov_Header"
            red.AddCell("2").cellStyle = "Naslov_Header"
            red.AddCell("3").cellStyle = "Naslov_Header"
            red.AddCell("4").cellStyle = "Naslov_Header"
            red.AddCell("5").cellStyle = "Naslov_Header"
            red.AddCell("6").cellStyle = "Naslov_Header"
            red.AddCell("7").cellStyle = "Naslov_Header"
            red.AddCell("8").cellStyle = "Naslov_Header"
            red.AddCell("9").cellStyle = "Naslov_Header"
            red.AddCell("10").cellStyle = "Naslov_Header"
            red.AddCell("11").cellStyle = "Naslov_Header"
            red.AddCell("12").cellStyle = "Naslov_Header"
            red.AddCell("13").cellStyle = "Naslov_Header"
            red.AddCell("14").cellStyle = "Naslov_Header"
            red.AddCell("15").cellStyle = "Naslov_Header"

            Dim rows() As DataRow
            ' The lower bound is one second before midnight of the start day, and the upper bound
            ' is midnight after the end day. For _DatumOd 5 March 14:30 the first row kept can be
            ' dated 5 March 00:00:00, and the whole of the end day is included. Rows come back
            ' sorted by Datum.
            rows = kPrintanje.Tablica.Select("Datum > " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0).AddSeconds(-1), True, True) & " AND Datum < " & Vratidatum(New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59).AddSeconds(1), True, True), "Datum")
            ' When no row falls in the period, no carry row, data rows or totals are written. The
            ' title rows are still saved or returned.
            If rows.Length > 0 Then
                red = sheet.AddRow()
                red.SkipCell(3)
                ' The label goes in column 4, and the amounts follow the data-row layout: 5, 6 and
                ' 8 for Vrsta above zero, 10, 11 and 13 for Vrsta = 0. Columns 7, 12 and 14 are
                ' left empty.
                red.AddCell("Donos iz prethodnog razdoblja").cellStyle = "Tekst_Bold"
                red.AddCell(istPovPorezPredhodni).cellStyle = "Broj_Bold"
                red.AddCell(neDingPovPorezPredhodni).cellStyle = "Broj_Bold"
                red.SkipCell()
                red.AddCell(porezPovPorezPredhodni).cellStyle = "Broj_Bold"
                ' Column 9 is the sum of columns 5, 6 and 8. Column 15 below is likewise the sum
                ' of columns 10, 11 and 13.
                red.AddCell(istPovPorezPredhodni + neDingPovPorezPredhodni + porezPovPorezPredhodni).cellStyle = "Broj_Bold"
                red.AddCell(neDingIstPredhodni).cellStyle = "Broj_Bold"
                red.AddCell(iznosStDingPredhodni).cellStyle = "Broj_Bold"
                red.SkipCell()
                red.AddCell(porezPredhodni).cellStyle = "Broj_Bold"
                red.SkipCell()
                red.AddCell(neDingIstPredhodni + iznosStDingPredhodni + porezPredhodni).cellStyle = "Broj_Bold"
                ' Vrsta and NacinPlacanja go through CInt, so a period row holding null in either
                ' throws here and ends in the outer catch without any save.
                For a = 0 To rows.Length - 1
                    red = sheet.AddRow()
                    ' Column 1 restarts at 1 on every export. Column 3 continues the year's
                    ' numbering: with 42 entries dated before a 1 April start, the first row gets
                    ' 43 and the next 44.
                    red.AddCell((a + 1).ToString).cellStyle = "Tekst"
                    red.AddCell(eDateType.Date, CDate(rows(a).Item("Datum"))).cellStyle = "Datum"
                    red.AddCell(redbrojPocetni.ToString).cellStyle = "Tekst"
                    redbrojPocetni += 1
                    red.AddCell(rows(a).Item("Broj").ToString).cellStyle = "Tekst"
                    ' For Vrsta above zero with Iznos present, the amount goes to column 5 for the
                    ' looked-up payment method and to column 6 otherwise, and the other of the two
                    ' cells gets "---".
                    If CInt(rows(a).Item("Vrsta")) > 0 Then
                        If CInt(rows(a).Item("NacinPlacanja")) = gotovina Then
                            If Not rows(a).Item("Iznos").Equals(DBNull.Value) Then
                                red.AddCell(CDec(rows(a).Item("Iznos"))).cellStyle = "Broj"
                                ' Each amount is added both to its carry total and to its period
                                ' total. For example, a carry of 1,000 plus period rows of 200 and
                                ' 50 gives 1,250 in the "UKUPNO" row and 250 in the period row.
                                istPovPorezPredhodni += CDec(rows(a).Item("Iznos"))
                                ukupnoIznosDing += CDec(rows(a).Item("Iznos"))
                                red.AddCell("---").cellStyle = "Tekst"
                            Else
                                red.AddCell("---").cellStyle = "Tekst"
                            End If
                        Else
                            red.AddCell("---").cellStyle = "Tekst"
                            If Not rows(a).Item("Iznos").Equals(DBNull.Value) Then
                                red.AddCell(CDec(rows(a).Item("Iznos"))).cellStyle = "Broj"
                                neDingPovPorezPredhodni += CDec(rows(a).Item("Iznos"))
                                ukupnoNeDingIznos += CDec(rows(a).Item("Iznos"))
                            Else
                                red.AddCell("---").cellStyle = "Tekst"
                            End If
                        End If
                    Else
                        red.AddCell("---").cellStyle = "Tekst"
                        red.AddCell("---").cellStyle = "Tekst"
                    End If
                    ' Column 7 is always "---" for data rows and empty in the summary rows.
                    red.AddCell("---").cellStyle = "Tekst"
                    If CInt(rows(a).Item("Vrsta")) > 0 Then
                        If Not rows(a).Item("Porez").Equals(DBNull.Value) Then
                            red.AddCell(CDec(rows(a).Item("Porez"))).cellStyle = "Broj"
                            porezPovPorezPredhodni += CDec(rows(a).Item("Porez"))
                            ukupnoNeDingPorez += CDec(rows(a).Item("Porez"))
                        Else
                            red.AddCell("---").cellStyle = "Tekst"
                        End If
                    Else
                        red.AddCell("---").cellStyle = "Tekst"
                    End If
                    If CInt(rows(a).Item("Vrsta")) > 0 Then
                        If Not rows(a).Item("Ukupno").Equals(DBNull.Value) Then
                            red.AddCell(CDec(rows(a).Item("Ukupno"))).cellStyle = "Broj"
                        Else
                            red.AddCell("---").cellStyle = "Tekst"
                        End If
                    Else
                        red.AddCell("---").cellStyle = "Tekst"
                    End If

                    ' Mirror of the block above for Vrsta = 0: column 10 for the looked-up payment
                    ' method, column 11 otherwise.
                    If CInt(rows(a).Item("Vrsta")) = 0 Then
                        If CInt(rows(a).Item("NacinPlacanja")) = gotovina Then
                            If Not rows(a).Item("Iznos").Equals(DBNull.Value) Then
                                red.AddCell(CDec(rows(a).Item("Iznos"))).cellStyle = "Broj"
                                neDingIstPredhodni += CDec(rows(a).Item("Iznos"))
                                ukupnoIznosPovPorez += CDec(rows(a).Item("Iznos"))
                                red.AddCell("---").cellStyle = "Tekst"
                            Else
                                red.AddCell("---").cellStyle = "Tekst"
                            End If
                        Else
                            red.AddCell("---").cellStyle = "Tekst"
                            If Not rows(a).Item("Iznos").Equals(DBNull.Value) Then
                                red.AddCell(CDec(rows(a).Item("Iznos"))).cellStyle = "Broj"
                                iznosStDingPredhodni += CDec(rows(a).Item("Iznos"))
                                ukupnoPovPorezIznos += CDec(rows(a).Item("Iznos"))
                            Else
                                red.AddCell("---").cellStyle = "Tekst"
                            End If
                        End If
                    Else
                        red.AddCell("---").cellStyle = "Tekst"
                        red.AddCell("---").cellStyle = "Tekst"
                    End If
                    ' Column 12, like column 7, never carries a value in data rows.
                    red.AddCell("---").cellStyle = "Tekst"
                    If CInt(rows(a).Item("Vrsta")) = 0 Then
                        If Not rows(a).Item("Porez").Equals(DBNull.Value) Then
                            red.AddCell(CDec(rows(a).Item("Porez"))).cellStyle = "Broj"
                            porezPredhodni += CDec(rows(a).Item("Porez"))
                            ukupnoPovPorezPorez += CDec(rows(a).Item("Porez"))
                        Else
                            red.AddCell("---").cellStyle = "Tekst"
                        End If
                    Else
                        red.AddCell("---").cellStyle = "Tekst"
                    End If
                    ' Column 14 is "---", followed by Ukupno in column 15 only for Vrsta = 0 rows.
                    red.AddCell("---").cellStyle = "Tekst"
                    If CInt(rows(a).Item("Vrsta")) = 0 Then
                        If Not rows(a).Item("Ukupno").Equals(DBNull.Value) Then
                            red.AddCell(CDec(rows(a).Item("Ukupno"))).cellStyle = "Broj"
                        Else
                            red.AddCell("---").cellStyle = "Tekst"
                        End If
                    Else
                        red.AddCell("---").cellStyle = "Tekst"
                    End If

                Next
                ' The carry variables now include every period row, so this row shows totals from
                ' 1 January through _datumDo in the same columns as the carry-forward row.
                red = sheet.AddRow()
                red.SkipCell(3)
                red.AddCell("UKUPNO").cellStyle = "Tekst_Bold_Dole"
                red.AddCell(istPovPorezPredhodni).cellStyle = "Broj_Bold_Dole"
                red.AddCell(neDingPovPorezPredhodni).cellStyle = "Broj_Bold_Dole"
                ' The spacer cells use "Tekst_Bold", which has no right border, unlike the
                ' bordered amount cells around them.
                red.AddCell(String.Empty).cellStyle = "Tekst_Bold"
                red.AddCell(porezPovPorezPredhodni).cellStyle = "Broj_Bold_Dole"
                red.AddCell(istPovPorezPredhodni + neDingPovPorezPredhodni + porezPovPorezPredhodni).cellStyle = "Broj_Bold_Dole"
                red.AddCell(neDingIstPredhodni).cellStyle = "Broj_Bold_Dole"
                red.AddCell(iznosStDingPredhodni).cellStyle = "Broj_Bold_Dole"
                red.AddCell(String.Empty).cellStyle = "Tekst_Bold"
                red.AddCell(porezPredhodni).cellStyle = "Broj_Bold_Dole"
                red.AddCell(String.Empty).cellStyle = "Tekst_Bold"
                red.AddCell(neDingIstPredhodni + iznosStDingPredhodni + porezPredhodni).cellStyle = "Broj_Bold_Dole"

                red = sheet.AddRow()


                ' The label sits in column 1, and SkipCell(3) brings the next cell to column 5,
                ' matching the layout of the rows above.
                red.AddCell("UKUPNO ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Tekst_Bold_Dole"
                red.SkipCell(3)
                red.AddCell(ukupnoIznosDing).cellStyle = "Broj_Bold_Dole"
                red.AddCell(ukupnoNeDingIznos).cellStyle = "Broj_Bold_Dole"
                red.AddCell(String.Empty).cellStyle = "Tekst_Bold"
                red.AddCell(ukupnoNeDingPorez).cellStyle = "Broj_Bold_Dole"
                ' Built like column 9 of the "UKUPNO" row, but from period-only totals that never
                ' include the carry-forward amounts.
                red.AddCell(ukupnoIznosDing + ukupnoNeDingIznos + ukupnoNeDingPorez).cellStyle = "Broj_Bold_Dole"
                red.AddCell(ukupnoIznosPovPorez).cellStyle = "Broj_Bold_Dole"
                red.AddCell(ukupnoPovPorezIznos).cellStyle = "Broj_Bold_Dole"
                red.AddCell(String.Empty).cellStyle = "Tekst_Bold"
                red.AddCell(ukupnoPovPorezPorez).cellStyle = "Broj_Bold_Dole"
                red.AddCell(String.Empty).cellStyle = "Tekst_Bold"
                red.AddCell(ukupnoIznosPovPorez + ukupnoPovPorezIznos + ukupnoPovPorezPorez).cellStyle = "Broj_Bold_Dole"
            End If

            ' A file_name of Nothing throws here and ends in the catch. Either way the caller gets
            ' the built document through exDokument.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
                ' Copies every entry of the shared ExcelCellStyle.styles dictionary, which can
                ' hold styles registered by other code as well as the ones added above.
                For Each kvp In ExcelCellStyle.styles
                    out_styles.Add(kvp.Key, kvp.Value)
                Next

            End If

            Return True
        Catch ex As Exception
            ' Any exception in the build shows its message and ends the function without a Return,
            ' so it returns False and nothing is saved.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
        End Try
    End Function
End Class
