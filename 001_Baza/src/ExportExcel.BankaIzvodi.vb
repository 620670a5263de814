' Builds a spreadsheet export of the rows in kPrintanje.Tablica, each followed by its matching
' rows from kPrintanje.TablicaArtikli. Both functions register the same named cell styles on
' ExcelCellStyle's class-level collection and use the same eight-column layout: a header block, a
' column-title row, one row per matched TablicaArtikli entry, a bottom-border row, two totals rows
' and a closing separator row. BankaIzvodiExportExcelSinglePage stacks every block on one sheet,
' while BankaIzvodiExportExcelMultiPage gives each Tablica row its own sheet. With a non-empty
' file_name the document is saved; with an empty one it is returned through exDokument and the
' styles through out_styles.
Imports System.Data.SqlClient
Imports Tipovi.KontrolaProlaza
Imports Baza.Printanje
Imports ExcelExportLib
Imports System.Drawing
Partial Public Class ExportExcel

    ''' <summary>
    ''' Puts every Tablica row and its detail rows on one sheet, one block under another. Returns
    ''' True after saving or handing back the document, or shows the error and returns False.
    ''' exDokument is assigned before anything else, so on failure the caller's ByRef variable still
    ''' holds the partly built document.
    ''' </summary>
    Public Function BankaIzvodiExportExcelSinglePage(file_name As String, kPrintanje As Baza.Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean

        Try

            exDokument = New ExcelExportLib.ExcelDocument

            Dim exTable As ExcelExportLib.ExcelTable
            ' A single table is shared by all blocks, so its rows keep accumulating across
            ' iterations of the outer loop.
            exTable = exDokument.AddTable("Kartice artikala")


            'postavljanje stilova


            Dim stil As ExcelExportLib.ExcelCellStyle
            ' AddCellStyle is called on the class and not on exDokument, and cells below refer to
            ' these styles only by their string names. Renaming a style here means changing every
            ' cellStyle assignment that uses it.
            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("MojHeader")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBold")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True

            Dim stil_dole As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("UkupnoDole")
            stil_dole.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil_dole.numberFormat = String.Empty
            stil_dole.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            stil_dole.Font.Bold = True

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True
            ' Thin left and bottom borders frame each cell of the column-title row.
            stil.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)
            stil.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True
            ' Bottom border only, used on the empty row that closes the detail rows.
            stil.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDebela")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True
            ' Thick left border, applied to every cell of the last row of each block.
            stil.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, Color.Black)

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            ' Two decimals with grouping, so a value of 1234.5 displays as 1,234.50.
            stil.numberFormat = "#,##0.00"
            stil.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            stil.numberFormat = "#,##0.00"
            stil.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            stil.Font.Bold = True

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            stil.numberFormat = "dd.MM.yyyy"
            stil.Font.Bold = True

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            stil.numberFormat = "dd.MM.yyyy"

            'dodavanje stupaca

            exTable.AddColumn(True, 35)
            ' Together with the 35-wide column above, eight columns are defined. The eight titles
            ' in the header row and the totals merges computed from columns.Count depend on this
            ' count.
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 175)
            exTable.AddColumn(True, 175)
            exTable.AddColumn(True, 100)
            exTable.AddColumn(True, 100)
            exTable.AddColumn(True, 75)
            exTable.AddColumn(True, 75)

            For rBr As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
                Dim rw As DataRow
                rw = kPrintanje.Tablica.Rows(rBr)

                Dim exRow As ExcelExportLib.ExcelRow
                ' This row gets no cells because exRow is replaced at once by the next AddRow.
                ' That leaves one empty row ahead of each block, including the first.
                exRow = exTable.AddRow

                exRow = exTable.AddRow

                Dim cell As ExcelExportLib.ExcelCell

                'postavljanje zaglavlja
                cell = exRow.AddCell("Izvadak broj : ")
                cell.cellStyle = "MojHeader"
                ' A merge of 1 spans two columns. SkipCell(1) moves past the covered column, so
                ' the value that follows lands in column 3.
                cell._cellMergeAcros = 1
                exRow.SkipCell(1)
                exRow.AddCell(rw("RedniBroj").ToString()).cellStyle = "HeaderBold"

                exRow = exTable.AddRow
                cell = exRow.AddCell("Datum izvatka :")
                cell.cellStyle = "MojHeader"
                cell._cellMergeAcros = 1
                exRow.SkipCell(1)
                ' CDate and CDec throw if the field is DBNull or not convertible. The Catch below
                ' then ends the whole export with False.
                exRow.AddCell(eDateType.Date, CDate(rw("DatumIzvadka"))).cellStyle = "DatumBold"
                ' The label goes in column 4 and the amount in column 5, beside the merged label
                ' and value in columns 1 to 3.
                exRow.AddCell("Početno stanje računa :").cellStyle = "MojHeader"
                exRow.AddCell(CDec(rw("PocetnoStanje"))).cellStyle = "Broj2Bold"

                exRow = exTable.AddRow
                cell = exRow.AddCell("VBDI - broj računa :")
                cell.cellStyle = "MojHeader"
                cell._cellMergeAcros = 1
                exRow.SkipCell(1)
                exRow.AddCell(rw("BrojRacun").ToString()).cellStyle = "HeaderBold"
                exRow.AddCell("Završno stanje računa :").cellStyle = "MojHeader"
                exRow.AddCell(CDec(rw("ZavrsnoStanje"))).cellStyle = "Broj2Bold"

                exRow = exTable.AddRow
                exRow.AddCell("Rbr.").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Datum valute").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Opis transakcije").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Uplatitelj/Primatelj").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Poz.na br. zaduženja").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Poz.na br. odobrenja").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Duguje").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Potražuje").cellStyle = "HeaderKolonaGornja"

                Dim s As String
                s = String.Empty
                s = "IDIzvod = " & rw("ID").ToString()
                ' The header row's ID is concatenated into a DataTable.Select filter, and the
                ' matches are sorted by rbr ascending. With no match the array is empty and the
                ' block goes straight from the title row to the border row.
                Dim RowArtikl() As System.Data.DataRow = kPrintanje.TablicaArtikli.Select(s, "rbr ASC")
                For aBr As Integer = 0 To RowArtikl.Length - 1
                    Dim rwA As DataRow
                    rwA = RowArtikl(aBr)

                    exRow = exTable.AddRow
                    exRow.AddCell(rwA("rbr").ToString())
                    exRow.AddCell(eDateType.Date, CDate(rwA("DatumValute"))).cellStyle = "Datum"
                    exRow.AddCell(rwA("Opis").ToString())
                    exRow.AddCell(rwA("PartnerGenerirano").ToString())
                    exRow.AddCell(rwA("BrojZaduzenje").ToString())
                    exRow.AddCell(rwA("BrojOdobrenje").ToString())
                    ' DBNull.ToString gives an empty string, so a missing Isplata leaves an empty
                    ' cell. SkipCell keeps Uplata in the last column instead of shifting it left.
                    If (rwA("Isplata").ToString.Length > 0) Then
                        exRow.AddCell(CDec(rwA("Isplata"))).cellStyle = "Broj2"
                    Else
                        exRow.SkipCell()
                    End If
                    ' An empty Uplata gets no cell at all, so that row simply ends after column 7.
                    If (rwA("Uplata").ToString.Length > 0) Then exRow.AddCell(CDec(rwA("Uplata"))).cellStyle = "Broj2"


                Next

                exRow = exTable.AddRow
                ' One empty cell per column carries the bottom border under the detail rows. It
                ' covers all eight columns because columns.Count is the full column count.
                For kolona As Integer = 0 To (exTable.columns.Count - 1)
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                Next

                'ukupno uplate
                exRow = exTable.AddRow
                cell = exRow.AddCell("UKUPNO UPLATA :")
                cell.cellStyle = "UkupnoDole"
                ' With 8 columns, a merge of 5 spans columns 1 to 6 and SkipCell(5) skips the
                ' covered cells. The amount then starts in column 7 and its merge of 1 extends it
                ' to column 8.
                cell._cellMergeAcros = exTable.columns.Count - 3
                exRow.SkipCell((exTable.columns.Count - 3))
                cell = exRow.AddCell(CDec(rw("UkupnoUplata")))
                cell.cellStyle = "Broj2Bold"
                cell._cellMergeAcros = 1

                'ukupno isplate
                exRow = exTable.AddRow
                cell = exRow.AddCell("UKUPNO ISPLATA :")
                cell.cellStyle = "UkupnoDole"
                cell._cellMergeAcros = exTable.columns.Count - 3
                exRow.SkipCell((exTable.columns.Count - 3))
                ' Same layout as the row above: the label merged over columns 1 to 6 and the
                ' amount over columns 7 and 8.
                cell = exRow.AddCell(CDec(rw("UkupnoIsplata")))
                cell.cellStyle = "Broj2Bold"
                cell._cellMergeAcros = 1

                'crta toliko za broj kolona
                exRow = exTable.AddRow
                ' Each of the eight cells gets the thick-left-border style, closing the block
                ' before the next row's spacer.
                For kolona As Integer = 0 To (exTable.columns.Count - 1)
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDebela"
                Next

            Next

            ' file_name must not be Nothing; that throws here and the method returns False. An
            ' empty string skips saving and returns the document for the caller to handle.
            If (file_name.Length > 0) Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelCellStyle)
                ' Every entry of the class-level style collection is copied, including any styles
                ' registered elsewhere. The caller needs them to render exDokument, since cells
                ' hold only style names.
                For Each st In ExcelExportLib.ExcelCellStyle.styles
                    out_styles.Add(st.Key, st.Value)
                Next
            End If

            ' True is returned both after a save and after handing back the document and styles.
            Return True

        Catch ex As Exception
            ' Any failure in building or saving is reported to the user in a message box instead
            ' of being rethrown. The caller only sees the False result.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same content and layout as the single-page export, but each Tablica row gets its own table.
    ''' Any number of rows therefore produces that many sheets, and zero rows produces a document
    ''' with no tables.
    ''' </summary>
    Public Function BankaIzvodiExportExcelMultiPage(file_name As String, kPrintanje As Baza.Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean

        Try

            ' Assigned first for the same reason as in the single-page export: the caller's ByRef
            ' variable holds the document even when a later step fails.
            exDokument = New ExcelExportLib.ExcelDocument

            'postavljanje stilova


            Dim stil As ExcelExportLib.ExcelCellStyle
            ' The same style names and settings as in the single-page export are registered, so
            ' the two outputs look identical cell by cell.
            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("MojHeader")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBold")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True

            Dim stil_dole As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("UkupnoDole")
            stil_dole.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil_dole.numberFormat = String.Empty
            stil_dole.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            stil_dole.Font.Bold = True

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True
            stil.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)
            stil.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True
            stil.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Color.Black)

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDebela")
            stil.vertical = ExcelExportLib.eVerticalAlignment.Center
            stil.numberFormat = String.Empty
            stil.Font.Bold = True
            stil.AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, Color.Black)

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            stil.numberFormat = "#,##0.00"
            stil.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            stil.numberFormat = "#,##0.00"
            stil.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            stil.Font.Bold = True

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            stil.numberFormat = "dd.MM.yyyy"
            stil.Font.Bold = True

            stil = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            stil.numberFormat = "dd.MM.yyyy"

            For rBr As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
                Dim rw As DataRow
                rw = kPrintanje.Tablica.Rows(rBr)

                ' The sheet name is built from RedniBroj and DatumIzvadka formatted as dd.MM.yyyy.
                ' For RedniBroj 12 it is "Br. 12 - " plus ten date characters, 19 in total.
                Dim naziv_stranice As String = "Br. " & rw("RedniBroj").ToString() & " - " & Format(rw("DatumIzvadka"), "dd.MM.yyyy")

                ' The fixed text and date take 17 characters, so only a RedniBroj longer than 13
                ' characters triggers the cut. The 30-character cap stays within Excel's
                ' 31-character sheet name limit.
                If naziv_stranice.Length > 30 Then naziv_stranice = naziv_stranice.Substring(0, 30)

                ' A fresh table per row means the eight columns must be added again each time.
                ' That keeps columns.Count at 8 for the border and totals rows of this sheet.
                Dim exTable As ExcelExportLib.ExcelTable = exDokument.AddTable(naziv_stranice)

                'dodavanje stupaca

                exTable.AddColumn(True, 35)
                exTable.AddColumn(True, 75)
                exTable.AddColumn(True, 175)
                exTable.AddColumn(True, 175)
                exTable.AddColumn(True, 100)
                exTable.AddColumn(True, 100)
                exTable.AddColumn(True, 75)
                exTable.AddColumn(True, 75)

                Dim exRow As ExcelExportLib.ExcelRow
                ' As in the single-page export, this first row is left empty above the header
                ' block.
                exRow = exTable.AddRow

                exRow = exTable.AddRow

                Dim cell As ExcelExportLib.ExcelCell

                'postavljanje zaglavlja
                cell = exRow.AddCell("Izvadak broj : ")
                cell.cellStyle = "MojHeader"
                cell._cellMergeAcros = 1
                exRow.SkipCell(1)
                exRow.AddCell(rw("RedniBroj").ToString()).cellStyle = "HeaderBold"

                exRow = exTable.AddRow
                cell = exRow.AddCell("Datum izvatka :")
                cell.cellStyle = "MojHeader"
                cell._cellMergeAcros = 1
                exRow.SkipCell(1)
                exRow.AddCell(eDateType.Date, CDate(rw("DatumIzvadka"))).cellStyle = "DatumBold"
                exRow.AddCell("Početno stanje računa :").cellStyle = "MojHeader"
                exRow.AddCell(CDec(rw("PocetnoStanje"))).cellStyle = "Broj2Bold"

                exRow = exTable.AddRow
                cell = exRow.AddCell("VBDI - broj računa :")
                cell.cellStyle = "MojHeader"
                cell._cellMergeAcros = 1
                exRow.SkipCell(1)
                exRow.AddCell(rw("BrojRacun").ToString()).cellStyle = "HeaderBold"
                exRow.AddCell("Završno stanje računa :").cellStyle = "MojHeader"
                exRow.AddCell(CDec(rw("ZavrsnoStanje"))).cellStyle = "Broj2Bold"

                exRow = exTable.AddRow
                exRow.AddCell("Rbr.").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Datum valute").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Opis transakcije").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Uplatitelj/Primatelj").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Poz.na br. zaduženja").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Poz.na br. odobrenja").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Duguje").cellStyle = "HeaderKolonaGornja"
                exRow.AddCell("Potražuje").cellStyle = "HeaderKolonaGornja"

                Dim s As String
                s = String.Empty
                s = "IDIzvod = " & rw("ID").ToString()
                ' Only TablicaArtikli rows whose IDIzvod equals this row's ID land on this sheet,
                ' ordered by rbr.
                Dim RowArtikl() As System.Data.DataRow = kPrintanje.TablicaArtikli.Select(s, "rbr ASC")
                For aBr As Integer = 0 To RowArtikl.Length - 1
                    Dim rwA As DataRow
                    rwA = RowArtikl(aBr)

                    exRow = exTable.AddRow
                    exRow.AddCell(rwA("rbr").ToString())
                    exRow.AddCell(eDateType.Date, CDate(rwA("DatumValute"))).cellStyle = "Datum"
                    exRow.AddCell(rwA("Opis").ToString())
                    exRow.AddCell(rwA("PartnerGenerirano").ToString())
                    exRow.AddCell(rwA("BrojZaduzenje").ToString())
                    exRow.AddCell(rwA("BrojOdobrenje").ToString())
                    ' A missing Isplata still leaves an empty cell, so Uplata stays aligned under
                    ' its title.
                    If (rwA("Isplata").ToString.Length > 0) Then
                        exRow.AddCell(CDec(rwA("Isplata"))).cellStyle = "Broj2"
                    Else
                        exRow.SkipCell()
                    End If
                    If (rwA("Uplata").ToString.Length > 0) Then exRow.AddCell(CDec(rwA("Uplata"))).cellStyle = "Broj2"
                Next

                exRow = exTable.AddRow
                For kolona As Integer = 0 To (exTable.columns.Count - 1)
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                Next

                'ukupno uplate
                exRow = exTable.AddRow
                cell = exRow.AddCell("UKUPNO UPLATA :")
                cell.cellStyle = "UkupnoDole"
                ' Eight columns give a label merged over columns 1 to 6 and an amount over columns
                ' 7 and 8.
                cell._cellMergeAcros = exTable.columns.Count - 3
                exRow.SkipCell((exTable.columns.Count - 3))
                cell = exRow.AddCell(CDec(rw("UkupnoUplata")))
                cell.cellStyle = "Broj2Bold"
                cell._cellMergeAcros = 1

                'ukupno isplate
                exRow = exTable.AddRow
                cell = exRow.AddCell("UKUPNO ISPLATA :")
                cell.cellStyle = "UkupnoDole"
                cell._cellMergeAcros = exTable.columns.Count - 3
                exRow.SkipCell((exTable.columns.Count - 3))
                cell = exRow.AddCell(CDec(rw("UkupnoIsplata")))
                cell.cellStyle = "Broj2Bold"
                cell._cellMergeAcros = 1

                'crta toliko za broj kolona
                exRow = exTable.AddRow
                For kolona As Integer = 0 To (exTable.columns.Count - 1)
                    exRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDebela"
                Next

            Next

            ' An empty file_name returns the document and a copy of the style collection instead
            ' of saving.
            If (file_name.Length > 0) Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelCellStyle)
                For Each st In ExcelExportLib.ExcelCellStyle.styles
                    out_styles.Add(st.Key, st.Value)
                Next
            End If

            Return True

        Catch ex As Exception
            ' The error message is shown and the method returns False, leaving exDokument with
            ' whatever sheets were built so far.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")

        End Try

        Return False

    End Function

End Class
