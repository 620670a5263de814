' Builds the I-RA spreadsheet of issued invoices for a date range from the tables held by
' kPrintanje. It first sums year-to-date figures dated before _DatumOd as a carry-over, then
' writes the heading rows and numbered column headers. Next come one row per invoice with its
' gross amount, zero-rate base and a base/tax column pair for each positive tax rate, and finally
' a cumulative total row and a period total row. The four Hashtables, keyed by tax ID, carry both
' the opening sums and the running sums between these stages. The cell style names registered
' through ExcelCellStyle.AddCellStyle must match the cellStyle strings assigned to cells.
Imports ExcelExportLib

Partial Public Class ExportExcel
    ''' <param name="_sustav">0=VELEPRODAJA, 1=MALOPRODAJA, 2=PRIMLJENI PREDUJMOVI</param>
    Public Function ObrazacIRA(file_name As String, _DatumOd As Date, _datumDo As Date, kPrintanje As Printanje, _sustav As Int32, m_DatumIzradeRacuna As Boolean, Optional ByRef exDokument As ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelCellStyle) = Nothing) As Boolean
        ' The whole body is guarded so that any exception ends in a message box and a False result
        ' instead of propagating to the caller.
        Try
            'inicijalizacija pomocnog za racunanje poreza
            Dim osnovice As New Hashtable
            Dim porezi As New Hashtable
            ' The _k tables keep an untouched copy of the opening sums, because the period totals
            ' at the end are computed as running sum minus this copy.
            Dim osnovice_k As New Hashtable
            Dim porezi_k As New Hashtable


            'pocetak godine
            Dim datumOdPocetak As New Date(_DatumOd.Year, 1, 1, 0, 0, 0)
            'donos od pocetka godine
            Dim iznos_donos As Decimal
            Try
                ' The window runs from January 1 of _DatumOd's year up to, but not including,
                ' midnight of _DatumOd; for 15.03 that is 01.01 through 14.03. When no row
                ' matches, Compute returns DBNull, the Decimal conversion throws, and the Catch
                ' sets the carry-over to 0.
                iznos_donos = kPrintanje.Tablica.Compute("SUM(IznosUkupno)", "Datum >= " & Module1.Vratidatum(datumOdPocetak, True, True) & " AND Datum < " & Module1.Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND IznosUkupno IS NOT NULL")
            Catch ex As Exception
                iznos_donos = 0
            End Try
            'prijenos
            Dim iznos_prijenos As Decimal = iznos_donos
            Dim osnovica_donos As Decimal

            Try
                ' Sums only the zero-rate item lines (Stopa = 0) over the same carry-over window,
                ' with the same DBNull-to-0 fallback.
                osnovica_donos = kPrintanje.TablicaArtikli.Compute("SUM(Osnovica)", "Datum >= " & Module1.Vratidatum(datumOdPocetak, True, True) & " AND Datum < " & Module1.Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND Stopa =0")
            Catch ex As Exception
                osnovica_donos = 0
            End Try

            Dim osnovica_prijenosa As Decimal = osnovica_donos
            ' The positive rates, ordered by Stopa, fix the order of the base/tax column pairs in
            ' every row, and each rate's ID is the key used in all four Hashtables.
            Dim rowsPorez() As DataRow = kPrintanje.TablicaArtikli1.Select("Stopa >0", "Stopa")
            'donos poreza od pocetka godine
            For i1 As Integer = 0 To rowsPorez.Length - 1
                Try
                    ' Hashtable.Add throws on a repeated key, so a tax ID appearing twice in
                    ' rowsPorez would make the Catch's Add throw too, which ends in the outer
                    ' handler.
                    osnovice.Add(rowsPorez(i1)("ID"), CDec(kPrintanje.TablicaArtikli.Compute("SUM(Osnovica)", "Datum >= " & Module1.Vratidatum(datumOdPocetak, True, True) & " AND Datum < " & Module1.Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND IDPorez =" & rowsPorez(i1)("ID").ToString)))
                Catch ex As Exception
                    osnovice.Add(rowsPorez(i1)("ID"), 0)
                End Try
                ' Snapshot taken right after the opening sum is stored and before any invoice is
                ' added to it.
                osnovice_k.Add(rowsPorez(i1)("ID"), CDec(osnovice(rowsPorez(i1)("ID"))))
                Try
                    porezi.Add(rowsPorez(i1)("ID"), CDec(kPrintanje.TablicaArtikli.Compute("SUM(Porez)", "Datum >= " & Module1.Vratidatum(datumOdPocetak, True, True) & " AND Datum < " & Module1.Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), False, True) & " AND IDPorez =" & rowsPorez(i1)("ID").ToString)))
                Catch ex As Exception
                    porezi.Add(rowsPorez(i1)("ID"), 0)
                End Try
                porezi_k.Add(rowsPorez(i1)("ID"), CDec(porezi(rowsPorez(i1)("ID"))))
            Next
            Dim brojPorez As Int32 = kPrintanje.TablicaArtikli1.Select("Stopa > 0").Length
            ' Styles are registered by name and later referenced only by that string, so renaming
            ' one here requires changing every matching cellStyle assignment.
            Dim heading = ExcelCellStyle.AddCellStyle("Naslov")
            heading.Font.Bold = True
            heading.wrapText = False

            Dim headingtHeader = ExcelCellStyle.AddCellStyle("Naslov_Header")
            headingtHeader.horizontal = eHorizontalAlignment.Center
            headingtHeader.vertical = eVerticalAlignment.Center
            headingtHeader.Font.Bold = True
            headingtHeader.wrapText = True

            ' Header cells get right, top and bottom borders but no left border.
            headingtHeader.AddBorder(eBorderPosition.Right, eBorderStyle.Continuous, eBorderWeight.Thin, Drawing.Color.DimGray)
            headingtHeader.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Thin, Drawing.Color.DimGray)
            headingtHeader.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Thin, Drawing.Color.DimGray)

            Dim textBold = ExcelCellStyle.AddCellStyle("Tekst_Bold")
            textBold.Font.Bold = True
            textBold.wrapText = False

            Dim numberBold = ExcelCellStyle.AddCellStyle("Broj_Bold")
            numberBold.Font.Bold = True
            numberBold.numberFormat = "#,###,##0.00"
            numberBold.horizontal = eHorizontalAlignment.Right

            Dim number = ExcelCellStyle.AddCellStyle("Broj")
            number.numberFormat = "#,###,##0.00"
            number.horizontal = eHorizontalAlignment.Right

            Dim date1 = ExcelCellStyle.AddCellStyle("Datum")
            date1.numberFormat = "dd.MM.yyyy"
            date1.horizontal = eHorizontalAlignment.Center
            date1.wrapText = True

            Dim text = ExcelCellStyle.AddCellStyle("Tekst")
            text.wrapText = True

            Dim numberBoldBottom = ExcelCellStyle.AddCellStyle("Broj_Bold_Dole")
            numberBoldBottom.Font.Bold = True
            numberBoldBottom.numberFormat = "#,###,##0.00"
            numberBoldBottom.horizontal = eHorizontalAlignment.Right

            numberBoldBottom.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Thin, Drawing.Color.DimGray)

            ' exDokument is ByRef, so the caller receives this new document and any document
            ' passed in is replaced.
            exDokument = New ExcelDocument
            Dim tblKnjigaIzlaznihRacuna As ExcelTable = exDokument.AddTable("Obrazac IRA")

            'sirine kolona
            tblKnjigaIzlaznihRacuna.AddColumn(True, 25) ' rb
            ' Eleven fixed columns come first; their widths are presumably in the library's own
            ' units.
            tblKnjigaIzlaznihRacuna.AddColumn(True, 50) 'broj racuna
            tblKnjigaIzlaznihRacuna.AddColumn(True, 60) 'datum racuna
            tblKnjigaIzlaznihRacuna.AddColumn(True, 175) 'partner
            tblKnjigaIzlaznihRacuna.AddColumn(True, 60)
            tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
            tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
            tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
            tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
            tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
            tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
            ' The same query as rowsPorez returns the same rates in the same order, so one column
            ' pair is added per rate and the columns line up with the data written below.
            Dim rows() As DataRow = kPrintanje.TablicaArtikli1.Select("Stopa >0", "Stopa")
            For i1 As Integer = 0 To rows.Length - 1
                tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
                tblKnjigaIzlaznihRacuna.AddColumn(True, 53)
            Next

            Dim r = tblKnjigaIzlaznihRacuna.AddRow
            ' PartnerIspisMBOIB 0 selects MB and any other value selects OIB, both here and for
            ' the partner identifier column in each invoice row.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                r.AddCell(bOpcijeTvrtka.NazivTvrtke & "    MB:" & bOpcijeTvrtka.MB).cellStyle = "Naslov"
            Else
                r.AddCell(bOpcijeTvrtka.NazivTvrtke & "    OIB:" & bOpcijeTvrtka.OIB).cellStyle = "Naslov"
            End If
            ' Leaves twelve empty cells so the form title sits well to the right on the first row.
            r.SkipCell(12)
            r.AddCell("OBRAZAC I-RA").cellStyle = "Naslov"

            r = tblKnjigaIzlaznihRacuna.AddRow
            r.AddCell(bOpcijeTvrtka.DajPunuAdresu & ", " & bOpcijeTvrtka.Sjediste).cellStyle = "Naslov"

            r = tblKnjigaIzlaznihRacuna.AddRow
            r = tblKnjigaIzlaznihRacuna.AddRow
            r.AddCell("KNJIGA IZDANIH (IZLAZNIH) RAČUNA - ZA ISPORUKE DOBARA I USLUGA").cellStyle = "Naslov"
            r = tblKnjigaIzlaznihRacuna.AddRow
            r = tblKnjigaIzlaznihRacuna.AddRow
            ' The printed period begins on January 1 of _DatumOd's year, matching the cumulative
            ' totals, while the period row at the end uses _DatumOd itself.
            r.AddCell("ISPIS PO OBRAČUNSKOM PERIODU OD " & Format(New Date(_DatumOd.Year, 1, 1), "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            r = tblKnjigaIzlaznihRacuna.AddRow
            Dim sSustav As String = "SUSTAV : "
            ' Any value other than 0, 1 or 2 leaves only the "SUSTAV : " label.
            Select Case _sustav
                Case 0
                    sSustav &= "VELEPRODAJA"
                Case 1
                    sSustav &= "MALOPRODAJA"
                Case 2
                    sSustav &= "PRIMLJENI PREDUJMOVI"
            End Select
            r.AddCell(sSustav).cellStyle = "Naslov"


            r = tblKnjigaIzlaznihRacuna.AddRow
            r = tblKnjigaIzlaznihRacuna.AddRow
            ' Column numbers 1 to 11 label the fixed columns.
            r.AddCell("1").cellStyle = "Naslov_Header"
            r.AddCell("2").cellStyle = "Naslov_Header"
            r.AddCell("3").cellStyle = "Naslov_Header"
            r.AddCell("4").cellStyle = "Naslov_Header"
            r.AddCell("5").cellStyle = "Naslov_Header"
            r.AddCell("6").cellStyle = "Naslov_Header"
            r.AddCell("7").cellStyle = "Naslov_Header"
            r.AddCell("8").cellStyle = "Naslov_Header"
            r.AddCell("9").cellStyle = "Naslov_Header"
            r.AddCell("10").cellStyle = "Naslov_Header"
            r.AddCell("11").cellStyle = "Naslov_Header"

            Dim br As Integer = 11

            ' Numbering continues in pairs, one pair per positive rate; with two rates the extra
            ' headers are 12, 13, 14 and 15.
            For i1 As Integer = 0 To rows.Length - 1
                r.AddCell((br + 1).ToString).cellStyle = "Naslov_Header"
                br += 1
                r.AddCell((br + 1).ToString).cellStyle = "Naslov_Header"
                br += 1
            Next

            ' The period starts at 00:00 of _DatumOd, where the carry-over ends, and ends before the
            ' day after _datumDo, so invoices dated _DatumOd through _datumDo are included, sorted by date.
            rows = kPrintanje.Tablica.Select("Datum >= " & Module1.Vratidatum(_DatumOd, False, True) & " AND Datum < " & Module1.Vratidatum(_datumDo.AddDays(1), False, True), "Datum")
            'ispis
            If rows.Length > 0 Then

                ' The carry-over row, the invoice rows and both total rows are written only when
                ' the period has invoices; otherwise the sheet holds only the headings. The label
                ' goes in column 4, the gross amount in column 6, the zero-rate base in column 7
                ' and again in column 11, and the rate pairs start at column 12.
                r = tblKnjigaIzlaznihRacuna.AddRow
                r.SkipCell(3)
                r.AddCell("Donos iz prethodnog razdoblja").cellStyle = "Tekst_Bold"
                r.SkipCell()
                r.AddCell(iznos_donos).cellStyle = "Broj_Bold"
                r.AddCell(osnovica_donos).cellStyle = "Broj_Bold"
                r.SkipCell(3)
                r.AddCell(osnovica_donos).cellStyle = "Broj_Bold"

                For i2 As Integer = 0 To rowsPorez.Length - 1

                    r.AddCell(CDec(osnovice(rowsPorez(i2)("ID")))).cellStyle = "Broj_Bold"
                    r.AddCell(CDec(porezi(rowsPorez(i2)("ID")))).cellStyle = "Broj_Bold"
                Next

                For i1 As Integer = 0 To rows.Length - 1
                    r = tblKnjigaIzlaznihRacuna.AddRow
                    ' Columns 1 to 5 hold the sequence number, invoice number, date, partner and
                    ' the MB or OIB.
                    r.AddCell(rows(i1)("rbr").ToString).cellStyle = "Tekst"
                    r.AddCell(rows(i1)("Broj").ToString).cellStyle = "Tekst"

                    r.AddCell(eDateType.Date, CType(rows(i1)("Datum"), Date)).cellStyle = "Datum"

                    r.AddCell(rows(i1)("Partner").ToString).cellStyle = "Tekst"
                    If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                        r.AddCell(rows(i1)("Maticni").ToString).cellStyle = "Tekst"
                    Else
                        r.AddCell(rows(i1)("OIB").ToString).cellStyle = "Tekst"
                    End If

                    ' A null total is shown as "---" and contributes nothing to the running gross
                    ' total.
                    If Not rows(i1)("IznosUkupno").Equals(DBNull.Value) Then
                        r.AddCell(CType(rows(i1)("IznosUkupno"), Decimal)).cellStyle = "Broj"
                        iznos_prijenos += CType(rows(i1)("IznosUkupno"), Decimal)
                    Else
                        r.AddCell("---").cellStyle = "Tekst"
                    End If


                    ' The zero-rate base is taken only when exactly one matching item line exists;
                    ' no match or several matches leave column 7 empty and add nothing.
                    Dim rows1() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture=" & rows(i1)("ID").ToString & " AND Stopa = 0")
                    Dim osn As Decimal
                    If rows1.Length = 1 Then
                        osn = rows1(0)("Osnovica")
                        r.AddCell(osn).cellStyle = "Broj"
                        osnovica_prijenosa += osn
                    Else
                        osn = 0
                        r.SkipCell()
                    End If
                    ' Columns 8 to 11 stay empty so that the rate pairs start at column 12, as in
                    ' the header.
                    r.SkipCell(3)
                    r.SkipCell()

                    For i2 As Integer = 0 To rowsPorez.Length - 1

                        ' For each rate, exactly one item line for this invoice and tax ID is
                        ' required; otherwise both cells of the pair are skipped, which keeps the
                        ' following pairs aligned.
                        rows1 = kPrintanje.TablicaArtikli.Select("IDFakture=" & rows(i1)("ID").ToString & " AND IDPorez =" & rowsPorez(i2)("ID").ToString)
                        If rows1.Length = 1 Then
                            r.AddCell(CDec(rows1(0)("Osnovica"))).cellStyle = "Broj"
                            ' The indexer overwrites the running sum for this tax ID, whereas Add
                            ' would throw because the key already exists.
                            osnovice(rowsPorez(i2)("ID")) = CDec(osnovice(rowsPorez(i2)("ID"))) + CDec(rows1(0)("Osnovica"))
                        Else
                            r.SkipCell()
                        End If

                        If rows1.Length = 1 Then
                            r.AddCell(CDec(rows1(0)("Porez"))).cellStyle = "Broj"
                            porezi(rowsPorez(i2)("ID")) = CDec(porezi(rowsPorez(i2)("ID"))) + CDec(rows1(0)("Porez"))
                        Else
                            r.SkipCell()
                        End If
                    Next

                Next
                ' Because every running sum began at the carry-over, this row shows cumulative
                ' year-to-date figures.
                r = tblKnjigaIzlaznihRacuna.AddRow
                r.SkipCell(4)
                r.AddCell("UKUPNO").cellStyle = "Tekst_Bold"
                r.AddCell(iznos_prijenos).cellStyle = "Broj_Bold_Dole"
                r.AddCell(osnovica_prijenosa).cellStyle = "Broj_Bold_Dole"
                r.SkipCell(4)
                For i2 As Integer = 0 To rowsPorez.Length - 1

                    r.AddCell(CDec(osnovice(rowsPorez(i2)("ID")))).cellStyle = "Broj_Bold_Dole"
                    r.AddCell(CDec(porezi(rowsPorez(i2)("ID")))).cellStyle = "Broj_Bold_Dole"
                Next

                ' Period figures are cumulative minus opening; a carry-over of 1,000.00 with
                ' invoices of 200.00, 300.00 and 500.00 gives 2,000.00 above and 1,000.00 here.
                r = tblKnjigaIzlaznihRacuna.AddRow
                r.SkipCell(2)
                r.AddCell("UKUPNO ZA RAZDOBLJE OD " & Format(_DatumOd, "dd.MM.yyyy") & " DO " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "Tekst_Bold"
                r.SkipCell(2)
                r.AddCell(iznos_prijenos - iznos_donos).cellStyle = "Broj_Bold_Dole"
                r.AddCell(osnovica_prijenosa - osnovica_donos).cellStyle = "Broj_Bold_Dole"
                r.SkipCell(4)
                For i2 As Integer = 0 To rowsPorez.Length - 1

                    ' The _k snapshots are needed here because osnovice and porezi have been
                    ' changed during the invoice loop.
                    r.AddCell(CDec(osnovice(rowsPorez(i2)("ID"))) - CDec(osnovice_k(rowsPorez(i2)("ID")))).cellStyle = "Broj_Bold_Dole"
                    r.AddCell(CDec(porezi(rowsPorez(i2)("ID"))) - CDec(porezi_k(rowsPorez(i2)("ID")))).cellStyle = "Broj_Bold_Dole"
                Next


            End If

            ' A non-empty name saves the workbook. An empty name instead copies the shared style
            ' registry into out_styles, so the caller can render exDokument with those styles. A
            ' Nothing name throws and ends in the handler.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelCellStyle)
                For Each kvp As KeyValuePair(Of String, ExcelCellStyle) In ExcelCellStyle.styles
                    out_styles.Add(kvp.Key, kvp.Value)
                Next
            End If
            Return True
        Catch ex As Exception
            ' Whatever exDokument was built before the failure stays assigned to the caller's
            ' variable even though False is returned.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
        End Try
        Return False
    End Function


End Class
