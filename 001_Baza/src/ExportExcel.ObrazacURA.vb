' Builds a U-RA Excel sheet from the rows of kPrintanje.Tablica for a date range, then either
' saves it to a file or hands the document and its cell styles back to the caller. The single
' method first runs DataTable.Compute aggregates over rows dated before the start date to get
' opening balances, and copies them into the donos variables. It then writes a title block, a
' numbered header and one line per row in the range, adding each amount onto the same running
' totals. Closing rows print those totals and their difference from the opening copies. Cell
' styles are registered by name in the shared ExcelExportLib.ExcelCellStyle registry and cells
' refer to them by that name, so every style must be registered before saving or copying the
' registry.
Partial Public Class ExportExcel
    ''' <summary>
    ''' Returns True after a save or a style hand-off. Any exception is shown in a message box, and
    ''' the function then falls off its end and returns False, the Boolean default. exDokument is
    ''' replaced by a new document on every run, whatever the caller passed in, while out_styles is
    ''' filled only when file_name is empty.
    ''' </summary>
    Public Function ObrazacURA(file_name As String, _DatumOd As Date, _datumDo As Date, kPrintanje As Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean
        Try
            ' The total and ukupno variables start as opening balances taken from rows before
            ' _DatumOd and then grow inside the row loop. The donos copies keep the opening values
            ' so the last summary row can subtract them.
            Dim total0 As Decimal, total10 As Decimal, total22 As Decimal, total As Decimal, ukupnoPorez As Decimal
            Dim ukupnoPorezPlaceno10 As Decimal, ukupnoPorez10 As Decimal, ukupnoPorezPlaceno22 As Decimal, ukupnoPorez22 As Decimal
            Dim donos0 As Decimal, donos10 As Decimal, donos22 As Decimal, donosTotal As Decimal, donosPorez As Decimal
            Dim donosPorezPlaceno10 As Decimal, donosPorez10 As Decimal, donosPorezPlaceno22 As Decimal, donosPorez22 As Decimal
            Dim placeno22 As Integer

            ' Counts rows in the range whose Osnovica22 is positive. Compute returns an Integer
            ' here, and any failure, such as a missing column, falls back to zero.
            Try
                placeno22 = CInt(kPrintanje.Tablica.Compute("COUNT(Osnovica22)", "Osnovica22 IS NOT NULL AND Osnovica22 > 0 AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Datum <= " & Vratidatum(New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59), True, True)))
            Catch ex As Exception
                placeno22 = 0
            End Try
            Dim placeno23 As Integer
            Try
                ' Same count for Osnovica23, with the same inclusive bounds running from midnight
                ' of _DatumOd to 23:59:59 of _datumDo.
                placeno23 = CInt(kPrintanje.Tablica.Compute("COUNT(Osnovica23)", "Osnovica23 IS NOT NULL AND Osnovica23 > 0 AND Datum >= " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Datum <= " & Vratidatum(New Date(_datumDo.Year, _datumDo.Month, _datumDo.Day, 23, 59, 59), True, True)))
            Catch ex As Exception
                placeno23 = 0
            End Try

            ' Sets a four-way mode that every later Select Case reads: 0 when only Osnovica22 has
            ' positive rows in the range, 1 when only Osnovica23 does, 2 when both do, and 3 when
            ' neither does. For example, 5 rows with Osnovica22 and none with Osnovica23 give mode
            ' 0, so only the 22 columns are read for each row.
            If placeno22 > 0 Then
                If placeno23 > 0 Then
                    ImaVisePdva = 2
                Else
                    ImaVisePdva = 0
                End If
            Else
                If placeno23 > 0 Then
                    ImaVisePdva = 1
                Else
                    ImaVisePdva = 3
                End If
            End If

            'uzima sve PRETHODNE račune koji nisu placeni do tog datuma...
            Try
                ' SUM over no matching rows returns DBNull, which CDec rejects, so the catch turns
                ' "no earlier rows" into zero. Porez23 and Porez22 are added into one opening
                ' figure because both rates share a single pair of columns in the sheet.
                ukupnoPorez22 = CDec(kPrintanje.Tablica.Compute("SUM(Porez23)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Placeno < 1 AND Porez23 IS NOT NULL"))
            Catch ex As Exception
                ukupnoPorez22 = 0
            End Try
            ' This catch has no reset, so if the Porez22 sum fails, the Porez23 figure from the
            ' previous step stays as the opening value.
            Try
                ukupnoPorez22 += CDec(kPrintanje.Tablica.Compute("SUM(Porez22)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Placeno < 1 AND Porez22 IS NOT NULL"))
            Catch ex As Exception
            End Try
            ' Keeps the opening value before the loop; ukupnoPorez22 keeps growing per row while
            ' donosPorez22 stays fixed.
            donosPorez22 = ukupnoPorez22
            'uzima sve PRETHODNE račune koji su placeni do tog datuma...
            Try
                ' Same as above but for Placeno = 1. Rows whose Placeno is above 1 match neither
                ' this filter nor the "< 1" one, so they are left out of both opening figures.
                ukupnoPorezPlaceno22 = CDec(kPrintanje.Tablica.Compute("SUM(Porez23)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Placeno = 1 AND Porez23 IS NOT NULL"))
            Catch ex As Exception
                ukupnoPorezPlaceno22 = 0
            End Try
            Try
                ' As with the unpaid figure, a failed Porez22 sum leaves the Porez23 result in
                ' place.
                ukupnoPorezPlaceno22 += CDec(kPrintanje.Tablica.Compute("SUM(Porez22)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Placeno = 1 AND Porez22 IS NOT NULL"))
            Catch ex As Exception
            End Try
            donosPorezPlaceno22 = ukupnoPorezPlaceno22

            'uzima sve PRETHODNE račune koji nisu placeni do tog datuma...
            Try
                ' Porez10 has only one column, so the unpaid and paid opening sums each come from
                ' a single query.
                ukupnoPorez10 = CDec(kPrintanje.Tablica.Compute("SUM(Porez10)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Placeno < 1 AND Porez10 IS NOT NULL"))
            Catch ex As Exception
                ukupnoPorez10 = 0
            End Try
            donosPorez10 = ukupnoPorez10
            'uzima sve PRETHODNE račune koji su placeni do tog datuma...
            Try
                ukupnoPorezPlaceno10 = CDec(kPrintanje.Tablica.Compute("SUM(Porez10)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Placeno = 1 AND Porez10 IS NOT NULL"))
            Catch ex As Exception
                ukupnoPorezPlaceno10 = 0
            End Try
            ' Both Porez10 openings are fixed here before the loop can add to them.
            donosPorezPlaceno10 = ukupnoPorezPlaceno10
            'uzima sve PRETHODNE račune od svih 3 osnovica do tog datuma...
            Try
                ' The openings for PorezUkupno, Sveukupno and the three base columns ignore
                ' Placeno and sum every earlier row that has a value.
                ukupnoPorez = CDec(kPrintanje.Tablica.Compute("SUM(PorezUkupno)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND PorezUkupno IS NOT NULL"))
            Catch ex As Exception
                ukupnoPorez = 0
            End Try
            donosPorez = ukupnoPorez
            'uzima sve PRETHODNE račune od svih 3 osnovica do tog datuma...
            Try
                total = CDec(kPrintanje.Tablica.Compute("SUM(Sveukupno)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Sveukupno IS NOT NULL"))
            Catch ex As Exception
                total = 0
            End Try
            donosTotal = total
            'uzima sve PRETHODNE račune od svih 3 osnovica do tog datuma...
            Try
                total0 = CDec(kPrintanje.Tablica.Compute("SUM(Osnovica0)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Osnovica0 IS NOT NULL"))
            Catch ex As Exception
                total0 = 0
            End Try
            donos0 = total0
            '1. ukupnoOsnovica
            'uzima sve PRETHODNE račune od svih 3 osnovica do tog datuma...
            Try
                total10 = CDec(kPrintanje.Tablica.Compute("SUM(Osnovica10)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Osnovica10 IS NOT NULL"))
            Catch ex As Exception
                total10 = 0
            End Try
            donos10 = total10
            '2. ukupnoOsnovica
            'uzima sve PRETHODNE račune od svih 3 osnovica do tog datuma...
            Try
                ' Osnovica23 and Osnovica22 are merged into total22 the same way as the tax
                ' columns, matching the single base column printed for the 22/23 rates.
                total22 = CDec(kPrintanje.Tablica.Compute("SUM(Osnovica23)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Osnovica23 IS NOT NULL"))
            Catch ex As Exception
                total22 = 0
            End Try
            Try
                ' Again no reset on failure: total22 then holds only the Osnovica23 sum.
                total22 += CDec(kPrintanje.Tablica.Compute("SUM(Osnovica22)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Osnovica22 IS NOT NULL"))
            Catch ex As Exception
            End Try
            donos22 = total22
            '3. ukupnoOsnovica
            Dim stylenaslov = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            stylenaslov.Font.Bold = True
            stylenaslov.wrapText = False
            ' Overwrites the caller's exDokument, so the caller gets this new document even when
            ' it is also saved to a file.
            exDokument = New ExcelExportLib.ExcelDocument
            Dim table As ExcelExportLib.ExcelTable = exDokument.AddTable("Obrazac URA")
            ' Fourteen column widths, one for each header label 1 to 14 written below.
            table.AddColumn(True, 25) 'rbr
            table.AddColumn(True, 50) '1
            table.AddColumn(True, 60) '2
            table.AddColumn(True, 175) '2
            table.AddColumn(True, 60) '2
            table.AddColumn(True, 53) '3
            table.AddColumn(True, 53) '4
            table.AddColumn(True, 53) '5
            table.AddColumn(True, 53) '6
            table.AddColumn(True, 70) '7
            table.AddColumn(True, 53) '8
            table.AddColumn(True, 53) '9
            table.AddColumn(True, 53) '10
            table.AddColumn(True, 53) '11

            Dim row As ExcelExportLib.ExcelRow = table.AddRow()
            ' PartnerIspisMBOIB = 0 selects MB and any other value selects OIB. The same switch
            ' later chooses the Maticni or OIB column for each data row.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                row.AddCell(bOpcijeTvrtka.NazivTvrtke & "    MB :" & bOpcijeTvrtka.MB).cellStyle = "Naslov"
            Else
                row.AddCell(bOpcijeTvrtka.NazivTvrtke & "    OIB :" & bOpcijeTvrtka.OIB).cellStyle = "Naslov"
            End If
            ' Puts the form label in the thirteenth cell of the first row, after the company cell
            ' and eleven skipped cells.
            row.SkipCell(11)
            row.AddCell("OBRAZAC U-RA").cellStyle = "Naslov"
            row = table.AddRow()
            row.AddCell(bOpcijeTvrtka.DajPunuAdresu & ", " & bOpcijeTvrtka.Sjediste).cellStyle = "Naslov"
            ' A row added with no cells serves as a blank spacer line.
            row = table.AddRow()
            row = table.AddRow()
            row.AddCell("KNJIGA PRIMLJENIH (ULAZNIH) RAČUNA - ZA REDOVNE ISPORUKE").cellStyle = "Naslov"
            row = table.AddRow()
            row = table.AddRow()
            row.AddCell("ISPIS PO OBRAČUNSKOM PERIODU OD " & Format(New Date(_DatumOd.Year, 1, 1), "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            row = table.AddRow()
            row.AddCell("LEGENDA").cellStyle = "Naslov"

            Dim stylenaslovHeader = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov_Header")
            stylenaslovHeader.horizontal = ExcelExportLib.eHorizontalAlignment.Center
            stylenaslovHeader.vertical = ExcelExportLib.eVerticalAlignment.Center
            stylenaslovHeader.Font.Bold = True
            stylenaslovHeader.wrapText = True
            ' The header cells get top, left and bottom borders, so neighbouring cells share their
            ' left edges.
            stylenaslovHeader.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DimGray)
            stylenaslovHeader.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DimGray)
            stylenaslovHeader.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DimGray)

            row = table.AddRow() ' osiguranje praznog reda...
            row = table.AddRow() ' osiguranje praznog reda...

            row = table.AddRow()
            row.AddCell("1").cellStyle = "Naslov_Header"
            row.AddCell("2").cellStyle = "Naslov_Header"
            row.AddCell("3").cellStyle = "Naslov_Header"
            row.AddCell("4").cellStyle = "Naslov_Header"
            row.AddCell("5").cellStyle = "Naslov_Header"
            row.AddCell("6").cellStyle = "Naslov_Header"
            row.AddCell("7").cellStyle = "Naslov_Header"
            row.AddCell("8").cellStyle = "Naslov_Header"
            row.AddCell("9").cellStyle = "Naslov_Header"
            ' The formula text in header 10 is only a label. The sheet holds no formula; the value
            ' under it comes from the PorezUkupno column.
            row.AddCell("10" & vbNewLine & "(11+12+13+14)").cellStyle = "Naslov_Header"
            row.AddCell("11").cellStyle = "Naslov_Header"
            row.AddCell("12").cellStyle = "Naslov_Header"
            row.AddCell("13").cellStyle = "Naslov_Header"
            row.AddCell("14").cellStyle = "Naslov_Header"

            Dim style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Tekst_Bold")
            style.Font.Bold = True
            style.wrapText = False

            Dim styleNumber_bold = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj_Bold")
            styleNumber_bold.Font.Bold = True
            ' All three numeric styles use this number format string, so a change here should also
            ' be made in Broj and Broj_Bold_Dole to keep columns consistent.
            styleNumber_bold.numberFormat = "#,###,##0.00"
            styleNumber_bold.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            Dim styleNumber = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj")
            styleNumber.numberFormat = "#,###,##0.00"
            styleNumber.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            ' The date style relies on each date cell being written through the date overload of
            ' AddCell; a plain text cell would ignore this format.
            Dim styleDatum = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            styleDatum.numberFormat = "dd.MM.yyyy"
            styleDatum.horizontal = ExcelExportLib.eHorizontalAlignment.Center
            styleDatum.wrapText = True

            Dim styleTekst = ExcelExportLib.ExcelCellStyle.AddCellStyle("Tekst")
            styleTekst.wrapText = True

            Dim styleNumber_bold_Dole = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj_Bold_Dole")
            styleNumber_bold_Dole.Font.Bold = True
            styleNumber_bold_Dole.numberFormat = "#,###,##0.00"
            styleNumber_bold_Dole.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            styleNumber_bold_Dole.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.DimGray)


            'ispis računa od tog datuma do tog datuma
            Dim drSPR As DataRow() = kPrintanje.Tablica.Select("Datum >= " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0),, True) & " AND Datum < " & Vratidatum(_datumDo.AddDays(1),, True), "Datum")
            ' When the range has no rows, none of the opening, detail or total lines are written,
            ' and the sheet keeps only the title block and header.
            If drSPR.Length > 0 Then
                ' Opening line. After three skipped cells, the label and one more skip, the ten
                ' figures start at the sixth cell. Each detail row puts Osnovica0 in that same
                ' cell after its five text cells, so the columns line up.
                row = table.AddRow()
                row.SkipCell(3)
                row.AddCell("Donos iz prethodnog razdoblja").cellStyle = "Tekst_Bold"
                row.SkipCell()
                row.AddCell(total0).cellStyle = "Broj_Bold"
                row.AddCell(total10).cellStyle = "Broj_Bold"
                row.AddCell(total22).cellStyle = "Broj_Bold"
                row.AddCell(total).cellStyle = "Broj_Bold"
                row.AddCell(ukupnoPorez).cellStyle = "Broj_Bold"
                row.AddCell(ukupnoPorezPlaceno10).cellStyle = "Broj_Bold"
                row.AddCell(ukupnoPorez10).cellStyle = "Broj_Bold"
                row.AddCell(ukupnoPorezPlaceno22).cellStyle = "Broj_Bold"
                row.AddCell(ukupnoPorez22).cellStyle = "Broj_Bold"
                ' Each row adds its non-null amounts onto the same variables shown in the opening
                ' line, so after the loop they hold the opening balance plus the period totals. A
                ' null amount prints "---" and adds nothing.
                For i = 0 To drSPR.Length - 1
                    row = table.AddRow()
                    row.AddCell(drSPR(i)("rbr").ToString).cellStyle = "Tekst"
                    row.AddCell(drSPR(i)("Broj").ToString).cellStyle = "Tekst"
                    ' The date overload makes the cell a real date formatted by the Datum style.
                    ' CDate throws on a null Datum, which ends in the outer catch.
                    row.AddCell(ExcelExportLib.eDateType.Date, CDate(drSPR(i)("Datum"))).cellStyle = "Datum"
                    row.AddCell(drSPR(i)("Partner").ToString).cellStyle = "Tekst"
                    If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                        row.AddCell(drSPR(i)("Maticni").ToString).cellStyle = "Tekst"
                    Else
                        row.AddCell(drSPR(i)("OIB").ToString).cellStyle = "Tekst"
                    End If
                    ' Null columns are tested against DBNull.Value before CDec, because CDec
                    ' throws on DBNull.
                    If Not drSPR(i)("Osnovica0").Equals(DBNull.Value) Then
                        row.AddCell(CDec(drSPR(i)("Osnovica0"))).cellStyle = "Broj"
                        total0 += CDec(drSPR(i)("Osnovica0"))
                    Else
                        row.AddCell("---").cellStyle = "Tekst"
                    End If
                    If Not drSPR(i)("Osnovica10").Equals(DBNull.Value) Then
                        row.AddCell(CDec(drSPR(i)("Osnovica10"))).cellStyle = "Broj"
                        total10 += CDec(drSPR(i)("Osnovica10"))
                    Else
                        row.AddCell("---").cellStyle = "Tekst"
                    End If
                    ' Picks the base column by mode. In mode 2, a row that has both Osnovica23 and
                    ' Osnovica22 shows and adds only Osnovica23. Mode 3 prints "---" without
                    ' reading either column.
                    Select Case ImaVisePdva
                        Case 0 '22%
                            If Not drSPR(i)("Osnovica22").Equals(DBNull.Value) Then
                                row.AddCell(CDec(drSPR(i)("Osnovica22"))).cellStyle = "Broj"
                                total22 += CDec(drSPR(i)("Osnovica22"))
                            Else
                                row.AddCell("---").cellStyle = "Tekst"
                            End If
                        Case 1 '23%
                            If Not drSPR(i)("Osnovica23").Equals(DBNull.Value) Then
                                row.AddCell(CDec(drSPR(i)("Osnovica23"))).cellStyle = "Broj"
                                total22 += CDec(drSPR(i)("Osnovica23"))
                            Else
                                row.AddCell("---").cellStyle = "Tekst"
                            End If
                        Case 2 '22% i 23%
                            If Not drSPR(i)("Osnovica23").Equals(DBNull.Value) Then
                                row.AddCell(CDec(drSPR(i)("Osnovica23"))).cellStyle = "Broj"
                                total22 += CDec(drSPR(i)("Osnovica23"))
                            ElseIf Not drSPR(i)("Osnovica22").Equals(DBNull.Value) Then
                                row.AddCell(CDec(drSPR(i)("Osnovica22"))).cellStyle = "Broj"
                                total22 += CDec(drSPR(i)("Osnovica22"))
                            Else
                                row.AddCell("---").cellStyle = "Tekst"
                            End If
                        Case 3
                            row.AddCell("---").cellStyle = "Tekst"
                    End Select

                    ' Sveukupno and PorezUkupno are printed and totalled regardless of Placeno or
                    ' mode.
                    If Not drSPR(i)("Sveukupno").Equals(DBNull.Value) Then
                        row.AddCell(CDec(drSPR(i)("Sveukupno"))).cellStyle = "Broj"
                        total += CDec(drSPR(i)("Sveukupno"))
                    Else
                        row.AddCell("---").cellStyle = "Tekst"
                    End If
                    If Not drSPR(i)("PorezUkupno").Equals(DBNull.Value) Then
                        row.AddCell(CDec(drSPR(i)("PorezUkupno"))).cellStyle = "Broj"
                        ukupnoPorez += CDec(drSPR(i)("PorezUkupno"))
                    Else
                        row.AddCell("---").cellStyle = "Tekst"
                    End If

                    ' Placeno = 1 puts Porez10 in the paid column and "---" in the unpaid one; any
                    ' other value swaps them, so each row fills two cells here. A null Placeno
                    ' makes CInt throw and aborts the export through the outer catch.
                    If CInt(drSPR(i)("Placeno")) = 1 Then 'placeno - ide u zadnju tabelu
                        If Not drSPR(i)("Porez10").Equals(DBNull.Value) Then
                            row.AddCell(CDec(drSPR(i)("Porez10"))).cellStyle = "Broj"
                            ukupnoPorezPlaceno10 += CDec(drSPR(i)("Porez10"))
                        Else
                            row.AddCell("---").cellStyle = "Tekst"
                        End If
                        row.AddCell("---").cellStyle = "Tekst"
                    Else  'neplaceno - ide u preostali PDV
                        row.AddCell("---").cellStyle = "Tekst"
                        If Not drSPR(i)("Porez10").Equals(DBNull.Value) Then
                            row.AddCell(CDec(drSPR(i)("Porez10"))).cellStyle = "Broj"
                            ukupnoPorez10 += CDec(drSPR(i)("Porez10"))
                        Else
                            row.AddCell("---").cellStyle = "Tekst"
                        End If
                    End If

                    ' Second branch on Placeno, for the 22/23 tax. Paid amounts go into
                    ' ukupnoPorezPlaceno22 and unpaid ones into ukupnoPorez22, with the rate
                    ' column chosen by the same mode as the base column above.
                    If CInt(drSPR(i)("Placeno")) = 1 Then 'placeno - ide u zadnju tabelu
                        Select Case ImaVisePdva
                            Case 0 '22%
                                If Not drSPR(i)("Porez22").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez22"))).cellStyle = "Broj"
                                    ukupnoPorezPlaceno22 += CDec(drSPR(i)("Porez22"))
                                    row.AddCell("---").cellStyle = "Tekst"
                                Else
                                    row.AddCell("---").cellStyle = "Tekst"
                                End If
                            Case 1 '23%
                                If Not drSPR(i)("Porez23").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez23"))).cellStyle = "Broj"
                                    ukupnoPorezPlaceno22 += CDec(drSPR(i)("Porez23"))
                                    row.AddCell("---").cellStyle = "Tekst"
                                Else
                                    row.AddCell("---").cellStyle = "Tekst"
                                End If
                            Case 2 '22% i 23%
                                If Not drSPR(i)("Porez23").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez23"))).cellStyle = "Broj"
                                    row.AddCell("---").cellStyle = "Tekst"
                                    ' In mode 2 an extra text cell names the rate the figure came
                                    ' from, since both rates share one column.
                                    row.AddCell("PDV 23%").cellStyle = "Tekst"
                                    ukupnoPorezPlaceno22 += CDec(drSPR(i)("Porez23"))

                                ElseIf Not drSPR(i)("Porez22").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez22"))).cellStyle = "Broj"
                                    row.AddCell("---").cellStyle = "Tekst"
                                    row.AddCell("PDV 22%").cellStyle = "Tekst"
                                    ukupnoPorezPlaceno22 += CDec(drSPR(i)("Porez22"))
                                Else
                                    row.AddCell("---").cellStyle = "Tekst"
                                End If
                            Case 3
                                row.AddCell("---").cellStyle = "Tekst"
                        End Select

                    Else   'neplaceno - ide u preostali PDV
                        ' An unpaid row first fills the paid column with "---" so its amount lands
                        ' in the unpaid column.
                        row.AddCell("---").cellStyle = "Tekst"
                        Select Case ImaVisePdva
                            Case 0 '22%
                                If Not drSPR(i)("Porez22").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez22"))).cellStyle = "Broj"
                                    ukupnoPorez22 += CDec(drSPR(i)("Porez22"))
                                Else
                                    row.AddCell("---").cellStyle = "Tekst"
                                End If
                            Case 1 '23%
                                If Not drSPR(i)("Porez23").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez23"))).cellStyle = "Broj"
                                    ukupnoPorez22 += CDec(drSPR(i)("Porez23"))
                                Else
                                    row.AddCell("---").cellStyle = "Tekst"
                                End If
                            Case 2 '22% i 23%
                                If Not drSPR(i)("Porez23").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez23"))).cellStyle = "Broj"
                                    row.AddCell("PDV 23%").cellStyle = "Tekst"
                                    ukupnoPorez22 += CDec(drSPR(i)("Porez23"))
                                ElseIf Not drSPR(i)("Porez22").Equals(DBNull.Value) Then
                                    row.AddCell(CDec(drSPR(i)("Porez22"))).cellStyle = "Broj"
                                    ukupnoPorez22 += CDec(drSPR(i)("Porez22"))
                                    row.AddCell("PDV 22%").cellStyle = "Tekst"
                                Else
                                    row.AddCell("---").cellStyle = "Tekst"
                                End If
                            Case 3
                                row.AddCell("---").cellStyle = "Tekst"
                        End Select
                    End If

                Next
                ' Grand total line: opening balance plus every row in the range. For example, an
                ' opening total10 of 100 and rows with 30 and 20 print 150.
                row = table.AddRow()
                row.SkipCell(4)
                row.AddCell("UKUPNO").cellStyle = "Tekst_Bold"
                row.AddCell(total0).cellStyle = "Broj_Bold_Dole"
                row.AddCell(total10).cellStyle = "Broj_Bold_Dole"
                row.AddCell(total22).cellStyle = "Broj_Bold_Dole"
                row.AddCell(total).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorez).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorezPlaceno10).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorez10).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorezPlaceno22).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorez22).cellStyle = "Broj_Bold_Dole"

                ' Period-only line: each running total minus its opening copy, so the same example
                ' prints 150 - 100 = 50.
                row = table.AddRow()
                row.SkipCell(2)
                row.AddCell("UKUPNO ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Tekst_Bold"
                row.SkipCell(2)
                row.AddCell(total0 - donos0).cellStyle = "Broj_Bold_Dole"
                row.AddCell(total10 - donos10).cellStyle = "Broj_Bold_Dole"
                row.AddCell(total22 - donos22).cellStyle = "Broj_Bold_Dole"
                row.AddCell(total - donosTotal).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorez - donosPorez).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorezPlaceno10 - donosPorezPlaceno10).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorez10 - donosPorez10).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorezPlaceno22 - donosPorezPlaceno22).cellStyle = "Broj_Bold_Dole"
                row.AddCell(ukupnoPorez22 - donosPorez22).cellStyle = "Broj_Bold_Dole"
            End If
            ' A non-empty file_name saves the document. An empty one skips saving and instead
            ' copies the shared style registry into out_styles, so the caller can render
            ' exDokument itself. A Nothing file_name throws here and ends in the catch.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
                ' Copies every style registered so far under its key, including any registered
                ' outside this method.
                For Each kvp In ExcelExportLib.ExcelCellStyle.styles
                    out_styles.Add(kvp.Key, kvp.Value)
                Next
            End If

            Return True
        Catch ex As Exception
            ' Only reports the message; execution leaves the Try and the function returns False.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
        End Try

    End Function

End Class
