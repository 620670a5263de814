' Builds an Excel 97-2003 (HSSF) workbook listing ordered goods and saves it to the given path.
' When grouping by supplier is on, each row of the supplier table gets its own sheet. That sheet
' has the supplier's name, address and seat at the top, column headings below them, and then that
' supplier's items. Items with no supplier go on one extra sheet. When grouping is off, every item
' goes on a single sheet. Each sheet is laid out with the same rows and columns, and the method
' returns True only when the file write succeeds.
Option Explicit On
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.HPSF
Imports Tipovi
Partial Public Class ExportExcelNPOI

#Region "Narudzba"
    ''' <summary>
    ''' The supplier table must have an ID column. The item table must have IDDobavljac, rbr, Sifra,
    ''' Naziv, DodatniTekst, Kataloski, Mjera, Kolicina and NabCijena. Only the final file write is
    ''' inside the Try, so exceptions raised while building sheets reach the caller rather than
    ''' producing False.
    ''' </summary>
    Public Function ExcelIzvozNarudzbeRobe(ByVal strFileName As String, _TablicaDobavljaci As DataTable, _TablicaArtikli As DataTable, GrupirajPoDobavljacima As Boolean) As Boolean
        Dim workBook As New HSSFWorkbook()
        ' The company name from bOpcijeTvrtka is stored in the file's document properties, not in
        ' any cell.
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        workBook.DocumentSummaryInformation = dsi
        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje" ' fill in the Author
        si.Title = "Narudžba robe" ' fill in the Title
        workBook.SummaryInformation = si
        ' With grouping, sheet order follows the row order of the supplier table, and the
        ' no-supplier sheet comes last.
        If GrupirajPoDobavljacima Then
            For i = 0 To _TablicaDobavljaci.Rows.Count - 1
                ' create a sheet
                Dim partner = kGlavna.TablaPartneri.Select("ID = " & _TablicaDobavljaci.Rows(i)("ID").ToString)(0)
                ' Strips the listed characters so the supplier name can serve as a sheet name, and
                ' turns slashes into underscores. For example, "A/B d.o.o." becomes "A_B doo".
                Dim strNazivSheeta As String = partner("Naziv").ToString.Trim().Replace("'", String.Empty).Replace(".", String.Empty).Replace("/", "_").Replace("\", String.Empty).Replace("]", String.Empty).Replace("[", String.Empty) _
                .Replace("*", String.Empty).Replace("?", String.Empty).Replace("""", String.Empty).Replace(":", String.Empty)
                ' For example, a 45-character name keeps only its first 30 characters.
                If strNazivSheeta.Length > 30 Then strNazivSheeta = strNazivSheeta.Substring(0, 30) 'max duzina naziva lista je 31 znak
                ' Suppliers whose names are equal after the cleaning and the cut get a numbered suffix.
                Dim osnovniNaziv As String = strNazivSheeta, brojNaziva As Integer = 1
                ' Tries suffixes _2, _3 and so on until the name is unused. The base is shortened
                ' so the result fits 31 characters: a 30-character base becomes 29 characters plus
                ' "_2", and 28 plus "_10".
                While workBook.GetSheet(strNazivSheeta) IsNot Nothing
                    brojNaziva += 1
                    strNazivSheeta = osnovniNaziv.Substring(0, Math.Min(osnovniNaziv.Length, 31 - ("_" & brojNaziva).Length)) & "_" & brojNaziva
                End While
                Dim sheet As ISheet = workBook.CreateSheet(strNazivSheeta)
                ' The workbook's format table; GetFormat below looks up or registers the number
                ' formats used by the quantity and price cells.
                Dim format As IDataFormat = workBook.CreateDataFormat()

                Dim rowIndex As Integer = 1
                ' create a row
                Dim row As IRow = sheet.CreateRow(1) '  1 formula cacke
                ' Styles and fonts are created anew for each sheet, so every supplier adds entries
                ' to the workbook's style and font tables.
                Dim cellStyle, cellStyleBold As ICellStyle
                cellStyle = workBook.CreateCellStyle()
                cellStyleBold = workBook.CreateCellStyle()
                Dim Font, fontMain As IFont
                Font = workBook.CreateFont()
                fontMain = workBook.CreateFont()
                ' fontMain is the heavy-weight font shared by the header block and the column
                ' headings; Font keeps the default settings.
                fontMain.Boldweight = Short.MaxValue
                cellStyleBold.SetFont(fontMain)
                cellStyle.SetFont(Font)
                ' Only items whose IDDobavljac equals this supplier's ID, sorted by rbr. An item
                ' whose supplier ID is not in the supplier table lands on no sheet at all.
                Dim TablicaArtikli = _TablicaArtikli.Select("IDDobavljac = " & partner("ID").ToString, "rbr")
                Dim CnrCell As ICell = row.CreateCell(0)
                CnrCell.SetCellType(CellType.STRING)
                ' The original, uncleaned partner name is shown here, so it may differ from the
                ' sheet tab name.
                CnrCell.SetCellValue(partner("Naziv").ToString)
                CnrCell.CellStyle = cellStyleBold

                ' create a row
                Dim row__ As IRow = sheet.CreateRow(2) '  2 formula cacke
                Dim CnrCellADR As ICell = row__.CreateCell(0)
                CnrCellADR.SetCellType(CellType.STRING)
                CnrCellADR.SetCellValue(partner("Adresa").ToString)
                CnrCellADR.CellStyle = cellStyleBold
                ' create a row
                Dim rowmjsto As IRow = sheet.CreateRow(3) '  3 formula cacke 
                Dim CnrCellmjesto As ICell = rowmjsto.CreateCell(0)
                CnrCellmjesto.SetCellType(CellType.STRING)
                CnrCellmjesto.SetCellValue(partner("Sjediste").ToString)
                CnrCellmjesto.CellStyle = cellStyleBold

                ' create a row

                Dim rowrbranal As IRow = sheet.CreateRow(5) '  formula cacke  
                'rbr 
                Dim cnrSfr As ICell = rowrbranal.CreateCell(0)
                ' SetCellValue with a string makes this a text cell even without an explicit
                ' SetCellType.
                cnrSfr.SetCellValue("Šifra")
                cnrSfr.CellStyle = cellStyleBold

                Dim CnrCellNaz As ICell = rowrbranal.CreateCell(1)
                CnrCellNaz.SetCellType(CellType.STRING)
                CnrCellNaz.SetCellValue("Naziv")
                CnrCellNaz.CellStyle = cellStyleBold

                Dim CnrCellDodtxt As ICell = rowrbranal.CreateCell(2)
                CnrCellDodtxt.SetCellType(CellType.STRING)
                CnrCellDodtxt.SetCellValue("Dodatni tekst")
                CnrCellDodtxt.CellStyle = cellStyleBold
                Dim CnrCellKat As ICell = rowrbranal.CreateCell(3)
                CnrCellKat.SetCellType(CellType.STRING)
                CnrCellKat.SetCellValue("Kataloški broj")
                CnrCellKat.CellStyle = cellStyleBold

                Dim cnrMjera As ICell = rowrbranal.CreateCell(4)
                cnrMjera.SetCellType(CellType.STRING)
                cnrMjera.SetCellValue("Mjera")
                cnrMjera.CellStyle = cellStyleBold

                Dim cnrKolicina As ICell = rowrbranal.CreateCell(5)
                cnrKolicina.SetCellType(CellType.STRING)
                cnrKolicina.SetCellValue("Količina")
                cnrKolicina.CellStyle = cellStyleBold
                Dim cnrCijena As ICell = rowrbranal.CreateCell(6)
                cnrCijena.SetCellType(CellType.STRING)
                cnrCijena.SetCellValue("Nab. cijena")
                cnrCijena.CellStyle = cellStyleBold

                ' Replaces the style made above with a fresh one that is shared by the quantity
                ' and price cells of every item row on this sheet.
                cellStyle = workBook.CreateCellStyle()
                Dim RowCnt As Integer = 0
                ' Items start at row index 6, directly under the headings, in the rbr order from
                ' Select. An empty selection leaves a sheet with only the header.
                For RowCnt = 0 To TablicaArtikli.Length - 1
                    Dim rowRba As IRow = sheet.CreateRow(RowCnt + 6) '  formula cacke  
                    'rbr 
                    Dim CnrCellRb As ICell = rowRba.CreateCell(0)
                    CnrCellRb.SetCellType(CellType.STRING)
                    CnrCellRb.SetCellValue(TablicaArtikli(RowCnt)("Sifra").ToString)

                    Dim CnrCell02 As ICell = rowRba.CreateCell(1)
                    CnrCell02.SetCellType(CellType.STRING)
                    CnrCell02.SetCellValue(TablicaArtikli(RowCnt)("Naziv").ToString)

                    Dim CnrCell025 As ICell = rowRba.CreateCell(2)
                    CnrCell025.SetCellType(CellType.STRING)
                    CnrCell025.SetCellValue(TablicaArtikli(RowCnt)("DodatniTekst").ToString)

                    Dim CnrCellkat___ As ICell = rowRba.CreateCell(3)
                    CnrCellkat___.SetCellType(CellType.STRING)
                    CnrCellkat___.SetCellValue(TablicaArtikli(RowCnt)("Kataloski").ToString)

                    Dim cCnrMjera As ICell = rowRba.CreateCell(4)
                    cCnrMjera.SetCellType(CellType.STRING)
                    cCnrMjera.SetCellValue(TablicaArtikli(RowCnt)("Mjera").ToString)

                    Dim ccCnrKolicina As ICell = rowRba.CreateCell(5)
                    ccCnrKolicina.SetCellType(CellType.NUMERIC)
                    ' CDec needs a value convertible to Decimal; a DBNull quantity throws here,
                    ' outside the Try.
                    ccCnrKolicina.SetCellValue(CDec(TablicaArtikli(RowCnt)("Kolicina")))
                    cellStyle.DataFormat = format.GetFormat("###,###,##0.000")
                    ccCnrKolicina.CellStyle = cellStyle

                    Dim CnrCijenaCjena As ICell = rowRba.CreateCell(6)
                    CnrCijenaCjena.SetCellType(CellType.NUMERIC)
                    CnrCijenaCjena.SetCellValue(CDec(TablicaArtikli(RowCnt)("NabCijena")))
                    cellStyle.DataFormat = format.GetFormat("###,###,##0.00")
                    CnrCijenaCjena.CellStyle = cellStyle

                Next
                ' Runs after all rows are filled, so each of the seven columns is widened to fit
                ' its longest heading or value.
                For iKol As Integer = 0 To 6
                    sheet.AutoSizeColumn(iKol)
                Next
            Next
            ' Rows whose IDDobavljac is NULL never match any supplier filter above, so they are
            ' collected here, again ordered by rbr.
            Dim TablicaArtikliBezDob = _TablicaArtikli.Select("IDDobavljac IS NULL", "rbr")
            If TablicaArtikliBezDob.Length > 0 Then
                'Bez dobavljaca
                Dim sheet As ISheet = workBook.CreateSheet("Bez dobavljača")
                Dim format As IDataFormat = workBook.CreateDataFormat()

                Dim rowIndex As Integer = 1
                ' create a row
                Dim row As IRow = sheet.CreateRow(1) '  1 formula cacke
                Dim cellStyle, cellStyleBold As ICellStyle
                cellStyle = workBook.CreateCellStyle()
                cellStyleBold = workBook.CreateCellStyle()
                Dim Font, fontMain As IFont
                Font = workBook.CreateFont()
                fontMain = workBook.CreateFont()
                fontMain.Boldweight = Short.MaxValue
                cellStyleBold.SetFont(fontMain)
                cellStyle.SetFont(Font)
                ' With no partner, row index 1 gets just an empty bold cell, and rows 2 and 3 of
                ' the header block are not created.
                Dim CnrCell = row.CreateCell(0)
                CnrCell.SetCellType(CellType.STRING)
                CnrCell.SetCellValue(String.Empty)
                CnrCell.CellStyle = cellStyleBold

                ' create a row

                Dim rowrbranal As IRow = sheet.CreateRow(5) '  formula cacke  
                'rbr 
                Dim cnrSfr As ICell = rowrbranal.CreateCell(0)

                cnrSfr.SetCellValue("Šifra")
                cnrSfr.CellStyle = cellStyleBold

                Dim CnrCellNaz As ICell = rowrbranal.CreateCell(1)
                CnrCellNaz.SetCellType(CellType.STRING)
                CnrCellNaz.SetCellValue("Naziv")
                CnrCellNaz.CellStyle = cellStyleBold

                Dim CnrCellDodtxt As ICell = rowrbranal.CreateCell(2)
                CnrCellDodtxt.SetCellType(CellType.STRING)
                CnrCellDodtxt.SetCellValue("Dodatni tekst")
                CnrCellDodtxt.CellStyle = cellStyleBold
                Dim CnrCellKat As ICell = rowrbranal.CreateCell(3)
                CnrCellKat.SetCellType(CellType.STRING)
                CnrCellKat.SetCellValue("Kataloški broj")
                CnrCellKat.CellStyle = cellStyleBold

                Dim cnrMjera As ICell = rowrbranal.CreateCell(4)
                cnrMjera.SetCellType(CellType.STRING)
                cnrMjera.SetCellValue("Mjera")
                cnrMjera.CellStyle = cellStyleBold

                Dim cnrKolicina As ICell = rowrbranal.CreateCell(5)
                cnrKolicina.SetCellType(CellType.STRING)
                cnrKolicina.SetCellValue("Količina")
                cnrKolicina.CellStyle = cellStyleBold
                Dim cnrCijena As ICell = rowrbranal.CreateCell(6)
                cnrCijena.SetCellType(CellType.STRING)
                cnrCijena.SetCellValue("Nab. cijena")
                cnrCijena.CellStyle = cellStyleBold

                ' As on supplier sheets, one new style is shared by the numeric cells of all item
                ' rows.
                cellStyle = workBook.CreateCellStyle()
                Dim RowCnt As Integer = 0
                ' Item rows again start at index 6, keeping the same layout as the supplier
                ' sheets.
                For RowCnt = 0 To TablicaArtikliBezDob.Length - 1
                    Dim rowRba As IRow = sheet.CreateRow(RowCnt + 6) '  formula cacke  
                    'rbr 
                    Dim CnrCellRb As ICell = rowRba.CreateCell(0)
                    CnrCellRb.SetCellType(CellType.STRING)
                    CnrCellRb.SetCellValue(TablicaArtikliBezDob(RowCnt)("Sifra").ToString)

                    Dim CnrCell02 As ICell = rowRba.CreateCell(1)
                    CnrCell02.SetCellType(CellType.STRING)
                    CnrCell02.SetCellValue(TablicaArtikliBezDob(RowCnt)("Naziv").ToString)

                    Dim CnrCell025 As ICell = rowRba.CreateCell(2)
                    CnrCell025.SetCellType(CellType.STRING)
                    CnrCell025.SetCellValue(TablicaArtikliBezDob(RowCnt)("DodatniTekst").ToString)

                    Dim CnrCellkat___ As ICell = rowRba.CreateCell(3)
                    CnrCellkat___.SetCellType(CellType.STRING)
                    CnrCellkat___.SetCellValue(TablicaArtikliBezDob(RowCnt)("Kataloski").ToString)

                    Dim cCnrMjera As ICell = rowRba.CreateCell(4)
                    cCnrMjera.SetCellType(CellType.STRING)
                    cCnrMjera.SetCellValue(TablicaArtikliBezDob(RowCnt)("Mjera").ToString)

                    Dim ccCnrKolicina As ICell = rowRba.CreateCell(5)
                    ccCnrKolicina.SetCellType(CellType.NUMERIC)
                    ccCnrKolicina.SetCellValue(CDec(TablicaArtikliBezDob(RowCnt)("Kolicina")))
                    cellStyle.DataFormat = format.GetFormat("###,###,##0.000")
                    ccCnrKolicina.CellStyle = cellStyle

                    Dim CnrCijenaCjena As ICell = rowRba.CreateCell(6)
                    CnrCijenaCjena.SetCellType(CellType.NUMERIC)
                    ' A DBNull purchase price throws in CDec, just as a missing quantity does.
                    CnrCijenaCjena.SetCellValue(CDec(TablicaArtikliBezDob(RowCnt)("NabCijena")))
                    cellStyle.DataFormat = format.GetFormat("###,###,##0.00")
                    CnrCijenaCjena.CellStyle = cellStyle

                Next
                ' Sizes columns after the last item row is written, so the widths cover all
                ' content.
                For iKol As Integer = 0 To 6
                    sheet.AutoSizeColumn(iKol)
                Next

            End If
        Else
            ' An empty filter selects every row, sorted by rbr, so IDDobavljac is ignored and
            ' items of all suppliers appear together.
            Dim TablicaArtikliBezDob = _TablicaArtikli.Select("", "rbr")
            ' With no items at all, no sheet is created and the workbook is written with zero
            ' sheets.
            If TablicaArtikliBezDob.Length > 0 Then
                'Bez dobavljaca Sve u Artikli 
                Dim sheet As ISheet = workBook.CreateSheet("Artikli")
                Dim format As IDataFormat = workBook.CreateDataFormat()

                Dim rowIndex As Integer = 1
                ' create a row
                Dim row As IRow = sheet.CreateRow(1) '  1 formula cacke
                Dim cellStyle, cellStyleBold As ICellStyle
                cellStyle = workBook.CreateCellStyle()
                cellStyleBold = workBook.CreateCellStyle()
                Dim Font, fontMain As IFont
                Font = workBook.CreateFont()
                fontMain = workBook.CreateFont()
                fontMain.Boldweight = Short.MaxValue
                cellStyleBold.SetFont(fontMain)
                cellStyle.SetFont(Font)
                ' As on the no-supplier sheet, the header block holds only an empty bold cell in
                ' row index 1.
                Dim CnrCell = row.CreateCell(0)
                CnrCell.SetCellType(CellType.STRING)
                CnrCell.SetCellValue(String.Empty)
                CnrCell.CellStyle = cellStyleBold

                ' create a row

                Dim rowrbranal As IRow = sheet.CreateRow(5) '  formula cacke  
                'rbr 
                Dim cnrSfr As ICell = rowrbranal.CreateCell(0)
                cnrSfr.SetCellValue("Šifra")
                cnrSfr.CellStyle = cellStyleBold

                Dim CnrCellNaz As ICell = rowrbranal.CreateCell(1)
                CnrCellNaz.SetCellType(CellType.STRING)
                CnrCellNaz.SetCellValue("Naziv")
                CnrCellNaz.CellStyle = cellStyleBold

                Dim CnrCellDodtxt As ICell = rowrbranal.CreateCell(2)
                CnrCellDodtxt.SetCellType(CellType.STRING)
                CnrCellDodtxt.SetCellValue("Dodatni tekst")
                CnrCellDodtxt.CellStyle = cellStyleBold
                Dim CnrCellKat As ICell = rowrbranal.CreateCell(3)
                CnrCellKat.SetCellType(CellType.STRING)
                CnrCellKat.SetCellValue("Kataloški broj")
                CnrCellKat.CellStyle = cellStyleBold

                Dim cnrMjera As ICell = rowrbranal.CreateCell(4)
                cnrMjera.SetCellType(CellType.STRING)
                cnrMjera.SetCellValue("Mjera")
                cnrMjera.CellStyle = cellStyleBold

                Dim cnrKolicina As ICell = rowrbranal.CreateCell(5)
                cnrKolicina.SetCellType(CellType.STRING)
                cnrKolicina.SetCellValue("Količina")
                cnrKolicina.CellStyle = cellStyleBold
                Dim cnrCijena As ICell = rowrbranal.CreateCell(6)
                cnrCijena.SetCellType(CellType.STRING)
                cnrCijena.SetCellValue("Nab. cijena")
                cnrCijena.CellStyle = cellStyleBold

                ' A fresh style shared by the quantity and price cells of every item row.
                cellStyle = workBook.CreateCellStyle()
                Dim RowCnt As Integer = 0
                ' Every selected item becomes one row, starting at index 6 beneath the headings.
                For RowCnt = 0 To TablicaArtikliBezDob.Length - 1
                    Dim rowRba As IRow = sheet.CreateRow(RowCnt + 6) '  formula cacke  
                    'rbr 
                    Dim CnrCellRb As ICell = rowRba.CreateCell(0)
                    CnrCellRb.SetCellType(CellType.STRING)
                    CnrCellRb.SetCellValue(TablicaArtikliBezDob(RowCnt)("Sifra").ToString)

                    Dim CnrCell02 As ICell = rowRba.CreateCell(1)
                    CnrCell02.SetCellType(CellType.STRING)
                    CnrCell02.SetCellValue(TablicaArtikliBezDob(RowCnt)("Naziv").ToString)

                    Dim CnrCell025 As ICell = rowRba.CreateCell(2)
                    CnrCell025.SetCellType(CellType.STRING)
                    CnrCell025.SetCellValue(TablicaArtikliBezDob(RowCnt)("DodatniTekst").ToString)

                    Dim CnrCellkat___ As ICell = rowRba.CreateCell(3)
                    CnrCellkat___.SetCellType(CellType.STRING)
                    CnrCellkat___.SetCellValue(TablicaArtikliBezDob(RowCnt)("Kataloski").ToString)

                    Dim cCnrMjera As ICell = rowRba.CreateCell(4)
                    cCnrMjera.SetCellType(CellType.STRING)
                    cCnrMjera.SetCellValue(TablicaArtikliBezDob(RowCnt)("Mjera").ToString)

                    Dim ccCnrKolicina As ICell = rowRba.CreateCell(5)
                    ccCnrKolicina.SetCellType(CellType.NUMERIC)
                    ' Quantity and price are written as numbers, not text, so the spreadsheet can
                    ' calculate with them.
                    ccCnrKolicina.SetCellValue(CDec(TablicaArtikliBezDob(RowCnt)("Kolicina")))
                    cellStyle.DataFormat = format.GetFormat("###,###,##0.000")
                    ccCnrKolicina.CellStyle = cellStyle

                    Dim CnrCijenaCjena As ICell = rowRba.CreateCell(6)
                    CnrCijenaCjena.SetCellType(CellType.NUMERIC)
                    CnrCijenaCjena.SetCellValue(CDec(TablicaArtikliBezDob(RowCnt)("NabCijena")))
                    cellStyle.DataFormat = format.GetFormat("###,###,##0.00")
                    CnrCijenaCjena.CellStyle = cellStyle

                Next
                ' Fits the seven column widths after the sheet is complete.
                For iKol As Integer = 0 To 6
                    sheet.AutoSizeColumn(iKol)
                Next

            End If
        End If
        Try
            ' FileMode.Create replaces an existing file at the path or creates a new one; a locked
            ' file or an invalid path fails here.
            Using fs As New FileStream(strFileName, FileMode.Create)
                workBook.Write(fs)
                fs.Close()
            End Using
        Catch ex As Exception
            ' The error is shown to the user, and the workbook built in memory is discarded
            ' without being saved.
            MsgBox(ex.Message)
            Return False
        End Try

        ' A failed write has returned False above, so the file was written.
        Return True
    End Function
#End Region


End Class
