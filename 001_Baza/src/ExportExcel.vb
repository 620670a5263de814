' Builds Excel workbooks from report data held in a Printanje object: a stock summary with one
' line per article, and a stock card listing each article's movements with running balances. Both
' functions follow the same path. Each creates a new document with one nine-column table and
' registers named cell styles through the shared ExcelCellStyle.AddCellStyle. It then writes title
' and period rows, a two-row column header, the data rows and bold total rows. Finally it either
' saves to file_name or, when the name is empty, copies the shared style registry into out_styles
' so the caller can use the document handed back through exDokument. Any exception is shown in a
' message box, and the function then returns False.
Imports Baza.veleprodaja
Imports System.Data.SqlClient

Partial Public Class ExportExcel

    Private ImaVisePdva As Byte

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Writes one row per row of kPrintanje.Tablica, reading the columns Sifra, Naziv, Ulaz, Izlaz
    ''' and Stanje, plus either the average-price column family or the plain one as _NabCijenaAVG
    ''' selects. It returns True once the document is saved or the styles are copied out. exDokument
    ''' is replaced on every call, so a caller's document passed in is not reused.
    ''' </summary>
    Public Function RobnoStanjeExportExcel(ByVal file_name As String, _DatumOd As Date, _datumDo As Date, _NabCijenaAVG As Boolean, kPrintanje As Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean

        Try

            exDokument = New ExcelExportLib.ExcelDocument
            Dim exTable As ExcelExportLib.ExcelTable = exDokument.AddTable("Robno stanje")
            ' Nine columns: the first is 75 wide, the second 175 for names, and the other seven
            ' are 75. The merges below are computed from columns.Count, so adding or removing a
            ' column shifts every title and total span.
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 175)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)

            ' Cells refer to styles only by these name strings, so each cellStyle assignment below
            ' must match a name registered here exactly.
            Dim exStyle As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("MojHeader")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.Font.Bold = True

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.Font.Bold = True
            exStyle.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            exStyle.AddBorder(ExcelExportLib.eBorderPosition.Right, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, Color.Black)

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.Font.Bold = True
            exStyle.AddBorder(ExcelExportLib.eBorderPosition.Right, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            exStyle.numberFormat = "#,##0.00"
            exStyle.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("UkupnoDole")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            exStyle.Font.Bold = True

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            exStyle.numberFormat = "#,##0.00"
            exStyle.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            exStyle.Font.Bold = True

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            exStyle.numberFormat = "dd.MM.yyyy"
            exStyle.Font.Bold = True

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            exStyle.numberFormat = "dd.MM.yyyy"


            Dim exRow As ExcelExportLib.ExcelRow
            Dim exCell As ExcelExportLib.ExcelCell

            exRow = exTable.AddRow

            exCell = exRow.AddCell("ROBNO STANJE")
            exCell.cellStyle = "MojHeader"
            ' A merge of columns.Count - 1 = 8 extra cells makes the title span all nine columns.
            exCell._cellMergeAcros = exTable.columns.Count - 1

            exRow = exTable.AddRow

            ' The period dates are formatted as text, so this row is a plain string rather than
            ' Excel dates.
            exCell = exRow.AddCell(("Za period od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_datumDo, "dd.MM.yyyy")))
            exCell.cellStyle = "MojHeader"
            exCell._cellMergeAcros = exTable.columns.Count - 1


            ' Blank spacer row between the title block and the column header.
            exRow = exTable.AddRow

            ' sad pisem sadrzaj tabele
            Dim tekst As String = String.Empty
            ' Select() with no filter or sort returns every row of the table as an array.
            Dim rows() As DataRow = kPrintanje.Tablica.Select()

            exRow = exTable.AddRow

            ' The upper header row puts each group caption (KOLIČINA, VRIJEDNOST) over the first
            ' of the three sub-columns named in the lower row. Both rows have exactly nine cells
            ' so the borders line up with the data.
            exRow.AddCell("ŠIFRA").cellStyle = "HeaderKolonaGornja"
            exRow.AddCell("NAZIV").cellStyle = "HeaderKolonaGornja"
            exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
            exRow.AddCell("KOLIČINA").cellStyle = "HeaderKolonaGornja"
            exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
            exRow.AddCell("Nab. cijena").cellStyle = "HeaderKolonaGornja"
            exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
            exRow.AddCell("VRIJEDNOST").cellStyle = "HeaderKolonaGornja"
            exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

            exRow = exTable.AddRow

            exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell("Ulaz").cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell("Izlaz").cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell("Saldo").cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell("Ulaza").cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell("Izlaza").cellStyle = "HeaderKolonaDoljnja"
            exRow.AddCell("Saldo").cellStyle = "HeaderKolonaDoljnja"

            ' Decimals start at 0 and accumulate over all rows for the footer totals.
            Dim _TotalIznosUlaz As Decimal
            Dim _TotalIznosIzlaz As Decimal

            Dim i As Integer
            For i = 0 To rows.Length - 1
                Dim row As DataRow = rows(i)

                exRow = exTable.AddRow

                ' Cell order must match the header: code, name, in/out/balance quantity, price,
                ' then in/out/balance value. A DBNull in any numeric column makes CDec throw,
                ' which ends up in the Catch below.
                exRow.AddCell(row("Sifra").ToString)
                exRow.AddCell(row("Naziv").ToString)
                exRow.AddCell(CDec(row("Ulaz"))).cellStyle = "Broj2"
                exRow.AddCell(CDec(row("Izlaz"))).cellStyle = "Broj2"
                exRow.AddCell(CDec(row("Stanje"))).cellStyle = "Broj2"

                ' One flag picks the average-price family for the price and all three value cells.
                ' The totals follow the same choice, so the footer always matches the values shown
                ' in the rows.
                If _NabCijenaAVG = True Then
                    exRow.AddCell(CDec(row("NabCijenaAVG"))).cellStyle = "Broj2"
                Else
                    exRow.AddCell(CDec(row("NabCijena"))).cellStyle = "Broj2"
                End If

                If _NabCijenaAVG = True Then
                    exRow.AddCell(CDec(row("IznosUlazAVG"))).cellStyle = "Broj2"
                    _TotalIznosUlaz += CDec(row("IznosUlazAVG"))
                Else
                    exRow.AddCell(CDec(row("IznosUlaz"))).cellStyle = "Broj2"
                    _TotalIznosUlaz += CDec(row("IznosUlaz"))
                End If

                If _NabCijenaAVG = True Then
                    exRow.AddCell(CDec(row("IznosIzlazAVG"))).cellStyle = "Broj2"
                    _TotalIznosIzlaz += CDec(row("IznosIzlazAVG"))
                Else
                    exRow.AddCell(CDec(row("IznosIzlaz"))).cellStyle = "Broj2"
                    _TotalIznosIzlaz += CDec(row("IznosIzlaz"))
                End If

                If _NabCijenaAVG = True Then
                    exRow.AddCell(CDec(row("IznosStanjeAVG"))).cellStyle = "Broj2"
                Else
                    exRow.AddCell(CDec(row("IznosStanje"))).cellStyle = "Broj2"
                End If

            Next


            exRow = exTable.AddRow

            ' The label merges columns.Count - 3 = 6 extra cells, covering columns 1–7. SkipCell
            ' then passes those six merged positions, and the value cell, merged with one more
            ' cell, covers the last two columns, which fills all nine.
            exCell = exRow.AddCell("UKUPNO NABAVA :")
            exCell.cellStyle = "UkupnoDole"
            exCell._cellMergeAcros = exTable.columns.Count - 3
            exRow.SkipCell(exTable.columns.Count - 3)

            exCell = exRow.AddCell(_TotalIznosUlaz)
            exCell.cellStyle = "Broj2Bold"
            exCell._cellMergeAcros = 1

            exRow = exTable.AddRow

            exCell = exRow.AddCell("UKUPNO PRODAJA :")
            exCell.cellStyle = "UkupnoDole"
            exCell._cellMergeAcros = exTable.columns.Count - 3
            exRow.SkipCell(exTable.columns.Count - 3)

            exCell = exRow.AddCell(_TotalIznosIzlaz)
            exCell.cellStyle = "Broj2Bold"
            exCell._cellMergeAcros = 1

            exRow = exTable.AddRow

            exCell = exRow.AddCell("SVEUKUPNO (nabava - prodaja) :")
            exCell.cellStyle = "UkupnoDole"
            exCell._cellMergeAcros = exTable.columns.Count - 3
            exRow.SkipCell(exTable.columns.Count - 3)

            ' Net of the two totals. For example, 1000.00 received and 400.00 issued gives 600.00.
            exCell = exRow.AddCell(_TotalIznosUlaz - _TotalIznosIzlaz)
            exCell.cellStyle = "Broj2Bold"
            exCell._cellMergeAcros = 1

            ' Trailing empty row after the totals.
            exRow = exTable.AddRow

            ' A non-empty file name saves the workbook directly. An empty name leaves the document
            ' unsaved in exDokument for the caller.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else

                ' A fresh dictionary receives every entry of the shared ExcelCellStyle.styles
                ' registry. That includes styles registered by other calls, not only the ones
                ' added above.
                out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
                For Each kvp In ExcelExportLib.ExcelCellStyle.styles
                    out_styles.Add(kvp.Key, kvp.Value)
                Next

            End If

            Return True

        Catch ex As Exception

            ' After the message, control reaches End Function, so the result is False. exDokument
            ' may still hold the partly built document because it was assigned at the start.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")

        End Try

    End Function

    ''' <summary>
    ''' For each article row in kPrintanje.Tablica, this pulls its movements from
    ''' kPrintanje.TablicaArtikli and writes a block with a header, dated movement lines and running
    ''' quantity and value balances. It then adds grand totals across all blocks. _SviRacuni and
    ''' _SamoIzlazni control which movement kinds (Vrsta) are included.
    ''' _UkupnoNabavnaVrijednostProdaje adds an extra purchase-value-of-sales line.
    ''' </summary>
    Public Function RobnaKarticaExportExcelSinglePage(ByVal file_name As String, _DatumOd As Date, _datumDo As Date, _SviRacuni As Boolean, _SamoIzlazni As Boolean, _UkupnoNabavnaVrijednostProdaje As Boolean, kPrintanje As Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean

        Try


            exDokument = New ExcelExportLib.ExcelDocument
            Dim exTable As ExcelExportLib.ExcelTable = exDokument.AddTable("Robna kartica")
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 175)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)

            Dim exStyle As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("MojHeader")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.Font.Bold = True

            ' Three decimals, used only for quantities. Prices and amounts use Broj2.
            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj3")
            exStyle.numberFormat = "#,##0.000"
            exStyle.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.Font.Bold = True
            exStyle.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)
            exStyle.AddBorder(ExcelExportLib.eBorderPosition.Right, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, Color.Black)

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.Font.Bold = True
            exStyle.AddBorder(ExcelExportLib.eBorderPosition.Right, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Color.Black)

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            exStyle.numberFormat = "#,##0.00"
            exStyle.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("UkupnoDole")
            exStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            exStyle.numberFormat = String.Empty
            exStyle.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            exStyle.Font.Bold = True

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            exStyle.numberFormat = "#,##0.00"
            exStyle.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            exStyle.Font.Bold = True

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            exStyle.numberFormat = "dd.MM.yyyy"
            exStyle.Font.Bold = True

            exStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            exStyle.numberFormat = "dd.MM.yyyy"


            Dim exRow As ExcelExportLib.ExcelRow
            Dim exCell As ExcelExportLib.ExcelCell

            exRow = exTable.AddRow

            exCell = exRow.AddCell("ROBNA KARTICA")
            exCell.cellStyle = "MojHeader"
            exCell._cellMergeAcros = exTable.columns.Count - 1

            exRow = exTable.AddRow

            exCell = exRow.AddCell(("Za period od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_datumDo, "dd.MM.yyyy")))
            exCell.cellStyle = "MojHeader"
            exCell._cellMergeAcros = exTable.columns.Count - 1

            exRow = exTable.AddRow

            ' sad pisem sadrzaj tabele
            Dim tekst As String = String.Empty

            ' Grand totals over every article block. Unlike the per-article balances, they are
            ' never reset.
            Dim _IznosNabavaUkupno As Decimal
            Dim _IznosProdaja As Decimal

            Dim row As DataRow
            For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
                row = kPrintanje.Tablica.Rows.Item(i)

                ' Builds the DataTable filter. For example, ID 15 with _SviRacuni False and
                ' _SamoIzlazni True gives "IDArtikal = 15 AND Vrsta = 1". With _SviRacuni True,
                ' both kinds pass. The ID is concatenated without quotes, so it is compared as a
                ' number.
                tekst = "IDArtikal = " & row("ID").ToString
                If _SviRacuni = False Then
                    If _SamoIzlazni = True Then
                        tekst = tekst & " AND Vrsta = 1"
                    Else
                        tekst = tekst & " AND Vrsta = 0"
                    End If
                End If

                ' Sorting by Datum ascending makes the running quantity and value balances
                ' accumulate in date order.
                Dim rows() As DataRow = kPrintanje.TablicaArtikli.Select(tekst, "Datum")

                ' An article with no matching movements gets no block at all, not even its header.
                If rows.Length > 0 Then
                    exRow = exTable.AddRow

                    ' The label takes column 1, and the value merges columns.Count - 2 = 7 extra
                    ' cells to fill the remaining eight columns.
                    exRow.AddCell("ŠIFRA :").cellStyle = "MojHeader"
                    exCell = exRow.AddCell(row("Sifra").ToString)
                    exCell.cellStyle = "MojHeader"
                    exCell._cellMergeAcros = exTable.columns.Count - 2

                    exRow = exTable.AddRow

                    exRow.AddCell("NAZIV :").cellStyle = "MojHeader"
                    exCell = exRow.AddCell(row("Naziv").ToString)
                    exCell.cellStyle = "MojHeader"
                    exCell._cellMergeAcros = exTable.columns.Count - 2

                    ' The first AddRow leaves a blank spacer line. The second row receives the
                    ' header cells below.
                    exRow = exTable.AddRow
                    exRow = exTable.AddRow

                    exRow.AddCell("DATUM").cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell("SADRŽAJ").cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell("KOLIČINA").cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell("Nab. cijena").cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell("VRIJEDNOST").cellStyle = "HeaderKolonaGornja"
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

                    exRow = exTable.AddRow

                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell("Ulaz").cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell("Izlaz").cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell("Saldo").cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell("Ulaza").cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell("Izlaza").cellStyle = "HeaderKolonaDoljnja"
                    exRow.AddCell("Saldo").cellStyle = "HeaderKolonaDoljnja"

                    ' Running balances restart at zero for each article, so each block's Saldo
                    ' columns start from its first listed movement.
                    Dim _IznosNabava As Decimal = 0
                    Dim _Kolicina As Decimal = 0

                    Dim j As Integer
                    For j = 0 To rows.Length - 1

                        Dim row_art As DataRow = rows(j)

                        exRow = exTable.AddRow

                        exRow.AddCell(ExcelExportLib.eDateType.Date, CDate(row_art("Datum"))).cellStyle = "Datum"
                        exRow.AddCell(row_art("Naziv").ToString)

                        ' Each branch writes seven more cells after date and name, giving nine in
                        ' total. Vrsta 0 puts the quantity under Ulaz and Vrsta 1 under Izlaz. Any
                        ' other Vrsta value leaves the row with only its date and name.
                        Select Case CInt(row_art("Vrsta"))
                            Case 0 ' Nabava
                                exRow.AddCell(CDec(row_art("Kolicina"))).cellStyle = "Broj3"
                                _Kolicina += CDec(row_art("Kolicina"))
                                exRow.AddCell(String.Empty)

                                ' Running quantity. For example, receiving 10 then issuing 4 shows
                                ' balances 10 and then 6.
                                exRow.AddCell(_Kolicina).cellStyle = "Broj3"

                                exRow.AddCell(CDec(row_art("NabCijena"))).cellStyle = "Broj2"
                                exRow.AddCell(CDec(row_art("IznosNabava"))).cellStyle = "Broj2"
                                exRow.AddCell(String.Empty)
                                ' The purchase amount raises both this article's running value and
                                ' the grand purchase total.
                                _IznosNabava += CDec(row_art("IznosNabava"))
                                _IznosNabavaUkupno += CDec(row_art("IznosNabava"))
                                exRow.AddCell(_IznosNabava).cellStyle = "Broj2"
                            Case 1 ' Izlaz
                                exRow.AddCell(String.Empty)
                                exRow.AddCell(CDec(row_art("Kolicina"))).cellStyle = "Broj3"
                                _Kolicina -= CDec(row_art("Kolicina"))
                                exRow.AddCell(_Kolicina).cellStyle = "Broj3"

                                exRow.AddCell(CDec(row_art("NabCijena"))).cellStyle = "Broj2"
                                exRow.AddCell(String.Empty)
                                ' The sale amount Iznos is shown under the Izlaza value column and
                                ' added to the sales total. The running value, however, falls by
                                ' Kolicina × Cijena: 4 units at 2.50 lower it by 10.00.
                                exRow.AddCell(CDec(row_art("Iznos"))).cellStyle = "Broj2"

                                _IznosNabava -= (CDec(row_art("Kolicina")) * CDec(row_art("Cijena")))
                                _IznosProdaja += CDec(row_art("Iznos"))
                                exRow.AddCell(_IznosNabava).cellStyle = "Broj2"
                        End Select

                    Next


                    exRow = exTable.AddRow

                    ' A closing row of nine empty cells with the lower header style draws a border
                    ' under the article's block.
                    For k As Integer = 0 To exTable.columns.Count - 1

                        exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"

                    Next

                End If

            Next

            ' These totals cover only the rows actually listed. Purchases come from Vrsta 0 lines
            ' and sales from Vrsta 1 lines, so with the Vrsta filter active one of them stays 0.
            exRow = exTable.AddRow

            exCell = exRow.AddCell("UKUPNO NABAVA :")
            exCell.cellStyle = "UkupnoDole"
            exCell._cellMergeAcros = exTable.columns.Count - 3
            exRow.SkipCell(exTable.columns.Count - 3)

            exCell = exRow.AddCell(_IznosNabavaUkupno)
            exCell.cellStyle = "Broj2Bold"
            exCell._cellMergeAcros = 1

            exRow = exTable.AddRow

            exCell = exRow.AddCell("UKUPNO PRODAJA :")
            exCell.cellStyle = "UkupnoDole"
            exCell._cellMergeAcros = exTable.columns.Count - 3
            exRow.SkipCell(exTable.columns.Count - 3)

            exCell = exRow.AddCell(_IznosProdaja)
            exCell.cellStyle = "Broj2Bold"
            exCell._cellMergeAcros = 1

            exRow = exTable.AddRow

            exCell = exRow.AddCell("SVEUKUPNO (nabava - prodaja) :")
            exCell.cellStyle = "UkupnoDole"
            exCell._cellMergeAcros = exTable.columns.Count - 3
            exRow.SkipCell(exTable.columns.Count - 3)

            ' Example: 1200.00 purchased and 900.00 sold gives 300.00.
            exCell = exRow.AddCell(_IznosNabavaUkupno - _IznosProdaja)
            exCell.cellStyle = "Broj2Bold"
            exCell._cellMergeAcros = 1

            ' Shown only when the flag is set and outgoing rows were included by the filter.
            If _UkupnoNabavnaVrijednostProdaje = True AndAlso (_SviRacuni = True Or _SamoIzlazni = True) Then
                ' Nabavna vrijednost prodaje
                Dim _IznosNabavaProdaja As Decimal = CDec(kPrintanje.TablicaArtikli.Compute("SUM(IznosNabava)", "Vrsta = 1"))

                ' Compute sums IznosNabava over every Vrsta 1 row in TablicaArtikli, whether or
                ' not its article appears in Tablica. When no row matches, Compute yields DBNull,
                ' CDec throws, and the Catch handles it.
                exRow = exTable.AddRow

                exCell = exRow.AddCell("NABAVNA VRIJEDNOST PRODAJE :")
                exCell.cellStyle = "UkupnoDole"
                exCell._cellMergeAcros = exTable.columns.Count - 3
                exRow.SkipCell(exTable.columns.Count - 3)

                exCell = exRow.AddCell(_IznosNabavaProdaja)
                exCell.cellStyle = "Broj2Bold"
                exCell._cellMergeAcros = 1
            End If

            ' Trailing empty row after the totals.
            exRow = exTable.AddRow

            ' The same save-or-hand-back rule as the stock summary: an empty name keeps the
            ' document in exDokument.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else

                ' The caller receives a copy of the whole shared style registry, including styles
                ' registered by other calls.
                out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
                For Each kvp In ExcelExportLib.ExcelCellStyle.styles
                    out_styles.Add(kvp.Key, kvp.Value)
                Next

            End If

            Return True

        Catch ex As Exception

            ' The message is shown and the function then returns False. exDokument may hold a
            ' partial document.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")

        End Try

    End Function

End Class
