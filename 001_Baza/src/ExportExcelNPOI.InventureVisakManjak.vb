' Exports stock-count results with NPOI, as a binary .xls workbook or as one HTML page. For each
' count it shows each item's old quantity and values, the new ones and the difference between
' them. The single function reads a table of counts and a table of counted items, and creates one
' sheet per count. Each sheet gets a title block, a column header, four rows per item and a block
' of nine totals. Styles are built once before the loop and shared by every sheet. The workbook
' stays in memory until the final step writes it in the chosen format.
Imports NPOI.HSSF.UserModel
Imports NPOI.HPSF
Imports NPOI.SS.UserModel
Imports NPOI.POIFS.FileSystem
Imports NPOI.SS.Formula.Eval
Imports System.IO
Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Builds one sheet per count in _Tablica, ordered by Broj, and fills each sheet with that
    ''' count's items from _TablicaArtikli. It then writes the workbook to strFileName as .xls, or
    ''' as HTML when JeHtml is True. Every path that finishes returns True, except when the .xls
    ''' write fails: a message box reports it and the function returns False.
    ''' </summary>
    Public Function ExcelIzvozInventureVisakManjak(ByVal strFileName As String, ByVal _Tablica As DataTable, ByVal _TablicaArtikli As DataTable, Optional ByVal JeHtml As Boolean = False) As Boolean
        ' The HSSF workbook is the binary .xls format; the HTML converter at the end reads this
        ' same in-memory object.
        Dim Workbook As New NPOI.HSSF.UserModel.HSSFWorkbook

        ' The company name comes from the program's company settings. It is stored in the file's
        ' document properties, not in any cell.
        Dim dsi As NPOI.HPSF.DocumentSummaryInformation
        dsi = PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        Workbook.DocumentSummaryInformation = dsi

        ' Author and title are fixed strings written into the file's summary properties.
        Dim si As NPOI.HPSF.SummaryInformation
        si = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Inventura"
        Workbook.SummaryInformation = si

        Dim strId As String
        Dim drow As DataRow
            ' All styles are created once and shared by every count's sheet: the .xls format
            ' allows about 4000 styles in total.
            Dim dfor As IDataFormat
            ' There is one format table per workbook. GetFormat returns the index of a format
            ' string already registered or registers it, so asking for the same string twice is
            ' harmless.
            dfor = Workbook.CreateDataFormat()

            Dim VelikiNaslov As ICellStyle
            ' Base style for item cells. The other body styles clone it, so its font and wrap
            ' setting carry over to them.
            VelikiNaslov = Workbook.CreateCellStyle
            VelikiNaslov.SetFont(KreirajFont(Workbook, bPredlozakFaktura.FakturaFontM, bPredlozakFaktura.FakturaBojaContent))

            VelikiNaslov.TopBorderColor = KreirajBoju(Workbook, bPredlozakFaktura.IspisFakturaBojaArtikli)
            VelikiNaslov.WrapText = True


            Dim StilZaglavlje1 As ICellStyle
            StilZaglavlje1 = Workbook.CreateCellStyle
            ' CloneStyleFrom copies the settings as they stand at this moment, so a later change
            ' to VelikiNaslov would not reach this clone.
            StilZaglavlje1.CloneStyleFrom(VelikiNaslov)
            StilZaglavlje1.BorderTop = BorderStyle.None

            Dim StiliKolicina As ICellStyle
            StiliKolicina = Workbook.CreateCellStyle
            StiliKolicina.CloneStyleFrom(VelikiNaslov)
            StiliKolicina.Alignment = HorizontalAlignment.Right

            Dim StiliCijena As ICellStyle
            StiliCijena = Workbook.CreateCellStyle
            StiliCijena.CloneStyleFrom(VelikiNaslov)
            StiliCijena.WrapText = True

            ' This two-decimal format goes to StiliKolicina, which the item rows use for prices
            ' and values, not quantities: 1234.5 shows as 1,234.50.
            Dim Cijena As String = "###,###,##0.00"
            StiliKolicina.DataFormat = dfor.GetFormat(Cijena)

            Dim StiliIznos As ICellStyle
            StiliIznos = Workbook.CreateCellStyle
            StiliIznos.CloneStyleFrom(VelikiNaslov)
            StiliIznos.Alignment = HorizontalAlignment.Right

            ' Three decimals for the quantity cells that use StiliIznos: 2.5 shows as 2.500, and
            ' 1234 as 1,234.000.
            Dim Iznos As String = "###,###,##0.000"
            StiliIznos.DataFormat = dfor.GetFormat(Iznos)

            Dim StilUkupno As ICellStyle
            ' StilUkupno gets its bold font only further down. That must happen before
            ' StilUkupnoBezOkvira is cloned from it.
            StilUkupno = Workbook.CreateCellStyle


            Dim StilDesno As ICellStyle
            StilDesno = Workbook.CreateCellStyle
            ' KreirajFont is given a bold copy of the template's main font, keeping its family and
            ' size.
            StilDesno.SetFont(KreirajFont(Workbook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))

            StilDesno.Alignment = HorizontalAlignment.Right

            Dim StilDesno1 As ICellStyle
            StilDesno1 = Workbook.CreateCellStyle
            StilDesno1.CloneStyleFrom(StilDesno)

            Dim StilDesnoIznos As ICellStyle
            StilDesnoIznos = Workbook.CreateCellStyle
            StilDesnoIznos.CloneStyleFrom(StilDesno)
            StilDesnoIznos.Alignment = HorizontalAlignment.Right
            ' Bold, right-aligned, two decimals; StilDesnoUkupno copies this look for the total
            ' amounts.
            StilDesnoIznos.DataFormat = dfor.GetFormat(Cijena)


            ' This has to stay above the StilUkupnoBezOkvira clone, which copies whatever font
            ' StilUkupno has at that point.
            StilUkupno.SetFont(KreirajFont(Workbook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))

            Dim StilDesnoUkupno As ICellStyle
            StilDesnoUkupno = Workbook.CreateCellStyle
            StilDesnoUkupno.CloneStyleFrom(StilDesnoIznos)

            Dim StilUkupnoBezOkvira As ICellStyle
            StilUkupnoBezOkvira = Workbook.CreateCellStyle
            ' The column header cells use this bold style. The "1" variant adds right alignment
            ' for headers above number columns.
            StilUkupnoBezOkvira.CloneStyleFrom(StilUkupno)

            Dim StilUkupnoBezOkvira1 As ICellStyle
            StilUkupnoBezOkvira1 = Workbook.CreateCellStyle
            StilUkupnoBezOkvira1.CloneStyleFrom(StilUkupnoBezOkvira)
            StilUkupnoBezOkvira1.Alignment = HorizontalAlignment.Right

            Dim FontNaslov As ICellStyle
            FontNaslov = Workbook.CreateCellStyle
            ' Uses the template's title font and extra colour. The two left-aligned variants
            ' cloned from it style the title block.
            FontNaslov.SetFont(KreirajFont(Workbook, bPredlozakFaktura.FakturaFontNaslov, bPredlozakFaktura.FakturaFontDodatnoBoja))
            FontNaslov.Alignment = HorizontalAlignment.Center

            Dim FontNaslovLijevo As ICellStyle
            FontNaslovLijevo = Workbook.CreateCellStyle
            FontNaslovLijevo.CloneStyleFrom(FontNaslov)
            ' The Datum cell holds an Excel date serial, and this format shows it as
            ' day.month.year.
            FontNaslovLijevo.DataFormat = dfor.GetFormat("dd.mm.yyyy")
            FontNaslovLijevo.Alignment = HorizontalAlignment.Left

            Dim FontNaslovLijevo1 As ICellStyle
            FontNaslovLijevo1 = Workbook.CreateCellStyle
            FontNaslovLijevo1.CloneStyleFrom(FontNaslov)
            FontNaslovLijevo1.Alignment = HorizontalAlignment.Left
        ' An empty filter selects every row, and the sort string orders them by Broj ascending, so
        ' sheets follow count-number order. An empty table creates no sheets.
        For Each drow In _Tablica.Select(String.Empty, "Broj")
            ' "00#" pads Broj to at least three digits: 5 gives "005", 42 gives "042", and 1234
            ' stays "1234". The year of Datum follows after a slash.
            strId = Format$(drow("Broj"), "00#") & "/" & Format$(drow("Datum"), "yyyy")

            Dim StrId1 As String = "INVENTURA br." & strId
            ' Sheet names may not contain '/' or '\', so both become '_'. The ID suffix tells
            ' apart counts that share a number and year, e.g. "005_<year> (id17)".
            Dim StrId2 As String = strId.Replace("/", "_").Replace("\", "_") & " (id" & drow("ID").ToString & ")"
            ' Excel allows at most 31 characters in a sheet name. Cutting at 30 stays within that,
            ' but a long number or ID can lose the end of its suffix.
            If StrId2.Length > 30 Then
                StrId2 = StrId2.Substring(0, 30)
            End If

            Dim MySheet As ISheet = Workbook.CreateSheet(StrId2)



            ' Row indexes are 0-based. The title goes in index 2, Datum in 3 and Broj in 4; index
            ' 5 stays blank and the column header is in 6.
            Dim Red As Integer = 2
            Dim oCell As ICell
            'Kreiranje zaglavlja
            '####################
            'Kreiranje Retka Zaglavlja
            'naslov 

            oCell = MySheet.CreateRow(Red).CreateCell(0)
            ' Labels in the title block are plain text cells using the left-aligned title style.
            oCell.SetCellType(CellType.String)
            oCell.SetCellValue("VIŠAK - MANJAK")
            oCell.CellStyle = FontNaslovLijevo1
            Red = Red + 1
            Dim oRow As IRow = MySheet.CreateRow(Red)
            'Datum
            oCell = oRow.CreateCell(0)
            oCell.SetCellType(CellType.String)
            oCell.SetCellValue("Datum :")
            oCell.CellStyle = FontNaslovLijevo1


            oCell = oRow.CreateCell(1)
            ' CDate needs Datum to be convertible to a date; otherwise the export stops with an
            ' exception.
            oCell.SetCellValue(CDate(drow("Datum")))
            oCell.CellStyle = FontNaslovLijevo
            Red = Red + 1
            Dim oRow1 As IRow = MySheet.CreateRow(Red)

            'Broj 
            oCell = oRow1.CreateCell(0)
            oCell.SetCellType(CellType.String)
            oCell.SetCellValue("Broj :")
            oCell.CellStyle = FontNaslovLijevo1


            oCell = oRow1.CreateCell(1)
            oCell.SetCellType(CellType.String)
            ' The number cell repeats the formatted id with a prefix, e.g. "INVENTURA
            ' br.005/<year>".
            oCell.SetCellValue(StrId1)
            oCell.CellStyle = FontNaslovLijevo1

            ' Adds 2, leaving one empty row between the Broj line and the column header.
            Red = Red + 2

            Dim RowMaster As IRow = MySheet.CreateRow(Red)
            ' SadRedak holds the current column index. Header columns run 0 to 10, and the item
            ' rows write their values into the same indexes.
            Dim SadRedak As Integer = 0

            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira
            oCell.SetCellValue(bTrenutniJezik.Rbr)
            ' Widths are in 1/256 of a character, so 10 * 256 is about ten characters wide.
            MySheet.SetColumnWidth(SadRedak, (10 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira
            oCell.SetCellValue(bTrenutniJezik.Sifra)
            MySheet.SetColumnWidth(SadRedak, (20 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira
            oCell.SetCellValue(bTrenutniJezik.NazivArtikla)
            MySheet.SetColumnWidth(SadRedak, (40 * 256))

            SadRedak = SadRedak + 1
            MySheet.SetColumnWidth(SadRedak, (20 * 256))
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira
            oCell.SetCellValue(bTrenutniJezik.MjernaJedinica)

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira1
            ' Most headers come from the bTrenutniJezik texts; the quantity header is upper-cased,
            ' and the two value headers are fixed strings.
            oCell.SetCellValue(bTrenutniJezik.Kolicina.ToUpper)
            MySheet.SetColumnWidth(SadRedak, (10 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira1
            oCell.SetCellValue(bTrenutniJezik.NabavnaCijena)
            MySheet.SetColumnWidth(SadRedak, (20 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira1
            oCell.SetCellValue("Nabavna vrijednost")
            MySheet.SetColumnWidth(SadRedak, (20 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira1
            oCell.SetCellValue(bTrenutniJezik.NabavnaCijena & " (AVG)")
            MySheet.SetColumnWidth(SadRedak, (20 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira
            oCell.SetCellValue("Nabavna vrijednost (AVG)")
            MySheet.SetColumnWidth(SadRedak, (20 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira1
            oCell.SetCellValue(bTrenutniJezik.Cijena)
            MySheet.SetColumnWidth(SadRedak, (20 * 256))

            SadRedak = SadRedak + 1
            oCell = RowMaster.CreateCell(SadRedak)
            oCell.CellStyle = StilUkupnoBezOkvira1
            oCell.SetCellValue(bTrenutniJezik.Global_ProdajnaVrijednostMalo)
            MySheet.SetColumnWidth(SadRedak, (20 * 256))


            'TABLICA STAVKA izlaza

            Red = Red + 1
            ' The filter built from this count's ID picks its items, sorted by rbr. A count
            ' without items gets only the header and the totals.
            Dim RowStavkaIzlaz() As DataRow = _TablicaArtikli.Select("IDInventure = " & drow("ID").ToString, "rbr")

            Dim drowS As DataRow

            ' Each item takes four rows: old values, the NOVA row, the RAZLIKA row and a blank
            ' row. Items start at index 7, so the first uses 7 to 9, 10 stays blank and the second
            ' starts at 11.
            For i As Integer = 0 To RowStavkaIzlaz.Length - 1

                drowS = RowStavkaIzlaz(i)
                SadRedak = 0

                Dim Row As IRow = MySheet.CreateRow(Red)


                oCell = Row.CreateCell(SadRedak)
                oCell.CellStyle = VelikiNaslov
                ' The four text columns go through ToString, so a DBNull value becomes an empty
                ' string rather than an error.
                oCell.SetCellValue(drowS("rbr").ToString)
                SadRedak = SadRedak + 1

                oCell = Row.CreateCell(SadRedak)
                oCell.CellStyle = VelikiNaslov
                oCell.SetCellValue(drowS("Sifra").ToString)

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.CellStyle = VelikiNaslov
                oCell.SetCellValue(drowS("Naziv").ToString)

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.CellStyle = VelikiNaslov
                oCell.SetCellValue(drowS("Mjera").ToString)

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliIznos
                If drowS("KolicinaStara").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("KolicinaStara"))))
                End If

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                ' Column 5, the purchase price, uses the two-decimal style.
                oCell.CellStyle = StiliKolicina
                If drowS("NabCijena").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabCijena"))))
                End If


                ' Columns 6 to 10 hold, in order: the old purchase value, the average purchase
                ' price, the old average purchase value, the selling price and the old sales
                ' value.
                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("NabVrijednostStara").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabVrijednostStara"))))
                End If

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("NabCijenaAVG").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabCijenaAVG"))))
                End If

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("NabVrijednostAVGStara").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabVrijednostAVGStara"))))
                End If

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("Cijena").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("Cijena"))))
                End If

                SadRedak = SadRedak + 1
                oCell = Row.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("ProdVrijednostStara").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("ProdVrijednostStara"))))
                End If

                Red = Red + 1
                ' The NOVA and RAZLIKA rows put their label in column 3, under the unit, so the
                ' quantity lands in column 4 beneath the old quantity.
                SadRedak = 3
                Dim RowKolNova As IRow = MySheet.CreateRow(Red)
                oCell = RowKolNova.CreateCell(SadRedak)
                oCell.CellStyle = StiliKolicina
                oCell.SetCellValue("NOVA")

                SadRedak = SadRedak + 1
                oCell = RowKolNova.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliIznos
                If drowS("KolicinaNova").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("KolicinaNova"))))
                End If

                ' Steps of 2 skip the price columns, so the values land in 6, 8 and 10, under the
                ' matching old values.
                SadRedak = SadRedak + 2
                oCell = RowKolNova.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("NabVrijednost").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabVrijednost"))))
                End If


                SadRedak = SadRedak + 2
                oCell = RowKolNova.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("NabVrijednostAVG").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabVrijednostAVG"))))
                End If

                SadRedak = SadRedak + 2
                oCell = RowKolNova.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("ProdVrijednost").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("ProdVrijednost"))))
                End If


                ' The difference row uses the same columns as the NOVA row: the quantity in 4 and
                ' the values in 6, 8 and 10.
                Red = Red + 1
                SadRedak = 3
                Dim RowKolR As IRow = MySheet.CreateRow(Red)
                oCell = RowKolR.CreateCell(SadRedak)
                oCell.CellStyle = StiliKolicina
                oCell.SetCellValue("RAZLIKA")

                SadRedak = SadRedak + 1
                oCell = RowKolR.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliIznos
                If drowS("KolicinaRazlika").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("KolicinaRazlika"))))
                End If

                SadRedak = SadRedak + 2
                oCell = RowKolR.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("NabVrijednostRazlika").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabVrijednostRazlika"))))
                End If

                SadRedak = SadRedak + 2
                oCell = RowKolR.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("NabVrijednostAVGRazlika").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("NabVrijednostAVGRazlika"))))

                End If

                SadRedak = SadRedak + 2
                oCell = RowKolR.CreateCell(SadRedak)
                oCell.SetCellType(CellType.Numeric)
                oCell.CellStyle = StiliKolicina
                If drowS("ProdVrijednostRazlika").ToString.Length > 0 Then
                    oCell.SetCellValue(Convert.ToDouble(CDec(drowS("ProdVrijednostRazlika"))))
                End If

                ' Adding 2 moves past the difference row and leaves one blank separator row before
                ' the next item.
                Red = Red + 2

            Next

            'Ukupan iznos
            SadRedak = 0
            ' The totals start directly after the last item's blank row, or at index 7 when the
            ' count has no items.
            Dim RowUkupno As IRow = MySheet.CreateRow(Red)

            ' The totals use three columns: the section label in 8, the caption in 9 and the
            ' amount in 10, the sales-value column above.
            SadRedak = 8
            oCell = RowUkupno.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("STARO STANJE")

            SadRedak = 9
            oCell = RowUkupno.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Nabava ukupno :")

            SadRedak = 10
            oCell = RowUkupno.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            ' The amount is what InventuraDajUkupno returns for the named item column and this
            ' count's ID. It is converted to Double and shown bold with two decimals.
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("NabVrijednostStara", _TablicaArtikli, CInt(drow("ID")))))

            ' Each section (old, new, difference) has three rows: purchase, average purchase and
            ' sales. Only the first row of a section carries its label in column 8.
            Red = Red + 1
            Dim RowUkupnoNabAVG As IRow = MySheet.CreateRow(Red)
            SadRedak = 9
            oCell = RowUkupnoNabAVG.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Nabava (AVG) ukupno :")

            SadRedak = 10
            oCell = RowUkupnoNabAVG.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("NabVrijednostAVGStara", _TablicaArtikli, CInt(drow("ID")))))

            Red = Red + 1
            Dim RowUkupnoProd As IRow = MySheet.CreateRow(Red)
            SadRedak = 9
            oCell = RowUkupnoProd.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Prodaja ukupno :")

            SadRedak = 10
            oCell = RowUkupnoProd.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("ProdVrijednostStara", _TablicaArtikli, CInt(drow("ID")))))


            Red = Red + 1
            ' The new-state section passes the new-value column names to InventuraDajUkupno.
            Dim RowNovoStanje As IRow = MySheet.CreateRow(Red)

            SadRedak = 8
            oCell = RowNovoStanje.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("NOVO STANJE")

            SadRedak = 9
            oCell = RowNovoStanje.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Nabava ukupno :")

            SadRedak = 10
            oCell = RowNovoStanje.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("NabVrijednost", _TablicaArtikli, CInt(drow("ID")))))


            Red = Red + 1
            Dim RowUkupnoNovoAVG As IRow = MySheet.CreateRow(Red)
            SadRedak = 9
            oCell = RowUkupnoNovoAVG.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Nabava (AVG) ukupno :")

            SadRedak = 10
            oCell = RowUkupnoNovoAVG.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("NabVrijednostAVG", _TablicaArtikli, CInt(drow("ID")))))

            Red = Red + 1
            Dim RowUkupnoNovoProd As IRow = MySheet.CreateRow(Red)
            SadRedak = 9
            oCell = RowUkupnoNovoProd.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Prodaja ukupno :")

            SadRedak = 10
            oCell = RowUkupnoNovoProd.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("ProdVrijednost", _TablicaArtikli, CInt(drow("ID")))))


            ' The difference section passes the difference column names, the same ones shown in
            ' the RAZLIKA rows.
            Red = Red + 1
            Dim RowRazlika As IRow = MySheet.CreateRow(Red)

            SadRedak = 8
            oCell = RowRazlika.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("RAZLIKA")

            SadRedak = 9
            oCell = RowRazlika.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Nabava ukupno :")

            SadRedak = 10
            oCell = RowRazlika.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("NabVrijednostRazlika", _TablicaArtikli, CInt(drow("ID")))))



            Red = Red + 1
            Dim RowUkupnoRazlikaAVG As IRow = MySheet.CreateRow(Red)
            SadRedak = 9
            oCell = RowUkupnoRazlikaAVG.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Nabava (AVG) ukupno :")

            SadRedak = 10
            oCell = RowUkupnoRazlikaAVG.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("NabVrijednostAVGRazlika", _TablicaArtikli, CInt(drow("ID")))))

            Red = Red + 1
            Dim RowUkupnoRazlikaProd As IRow = MySheet.CreateRow(Red)
            SadRedak = 9
            oCell = RowUkupnoRazlikaProd.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesno1
            oCell.SetCellValue("Prodaja ukupno :")

            SadRedak = 10
            oCell = RowUkupnoRazlikaProd.CreateCell(SadRedak)
            oCell.SetCellType(CellType.String)
            oCell.CellStyle = StilDesnoUkupno
            oCell.SetCellValue(Convert.ToDouble(InventuraDajUkupno("ProdVrijednostRazlika", _TablicaArtikli, CInt(drow("ID")))))

            Red = 0
            SadRedak = 0
        Next

        ' Write the workbook data to the file
        If JeHtml = False Then
            ' FileMode.Create overwrites an existing file. Any failure to open or write the file
            ' is shown in a message box and the function returns False.
            Try
                ' Using closes the stream even when Write throws, so a failed export does not
                ' leave the file locked.
                Using file As New FileStream(strFileName, FileMode.Create)
                    Workbook.Write(file)
                    file.Close()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else

            ' The HTML branch converts the whole in-memory workbook into one document, which is
            ' saved to strFileName. There is no Try here, so an error reaches the caller instead
            ' of returning False.
            Dim xlHtml As New NPOI.SS.Converter.ExcelToHtmlConverter
            ' Column letters are left out, row numbers are shown, and hidden rows and columns are
            ' still written.
            xlHtml.OutputColumnHeaders = False
            xlHtml.OutputHiddenColumns = True
            xlHtml.OutputHiddenRows = True
            xlHtml.OutputLeadingSpacesAsNonBreaking = False
            xlHtml.OutputRowNumbers = True
            xlHtml.UseDivsToSpan = True
            xlHtml.ProcessWorkbook(Workbook)
            xlHtml.Document.Save(strFileName)

        End If

        ' Reached after either branch. Only a caught .xls write error returns False.
        Return True
    End Function

End Class
