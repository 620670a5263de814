' Turns purchase-value data held in two DataTables into a legacy .xls workbook with NPOI and saves
' it to a file. ExcelIzvozNabavaPoRacunima first sets the document properties and a few shared
' cell styles. It then builds one of two layouts: one sheet per document row, with that document's
' items found in the article table by IDDokument, or a single sheet of all articles under a period
' heading. Both layouts use the same column order (code, name, price, quantity, total) and end
' with a summed total two rows below the last item. Company data and numbering options are read
' from bOpcijeTvrtka, and the workbook stays in memory until the final write.
Imports System.Data.SqlClient
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.Util
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.Model
Imports NPOI.HSSF.Extractor
Imports System.Data.OleDb
Imports NPOI.HPSF
Imports System.IO
Imports NPOI.DDF

Partial Public Class ExportExcelNPOI


#Region "EXPORT"
    ''' <summary>
    ''' Builds an .xls workbook from the given tables and writes it to strFileName. With _Razvrstaj
    ''' each row of _TablicaDokumenti gets its own sheet listing its items. Otherwise all rows of
    ''' _TablicaArtikli go on one sheet named Artikli. The result is True on both paths.
    ''' </summary>
    Public Function ExcelIzvozNabavaPoRacunima(ByVal strFileName As String, _TablicaDokumenti As DataTable, _TablicaArtikli As DataTable, _
   ByVal _VrstaDokumenta As Integer, _UkljuciPorez As Boolean, _Razvrstaj As Boolean, _
   ByVal _DatumOd As Date, ByVal _DatumDo As Date, ByVal _Sustav As Integer) As Boolean

        ' Result flag. It is set to True only after the layout has been built, and cleared if the
        ' write to disk throws.
        Dim M As Boolean
        'HSSFWorkbook je spremljena verzija Excela
        Dim WB As NPOI.HSSF.UserModel.HSSFWorkbook = New HSSFWorkbook()

        ' The company name goes into the file's document summary properties and is read from
        ' bOpcijeTvrtka when the export runs.
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        WB.DocumentSummaryInformation = dsi

        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Nabavna vrijednost prodane robe"
        WB.SummaryInformation = si

        'FONTOVI
        Dim Bold_Default As ICellStyle = WB.CreateCellStyle
        ' These styles are shared by every sheet of the workbook and differ only in font and
        ' number format. Break_Default and Break2_Default carry FontBoldno; Bold_Default,
        ' Break3_Default and Break4_Default carry FontNormalno.
        Dim Break_Default As ICellStyle = WB.CreateCellStyle
        Dim Break3_Default As ICellStyle = WB.CreateCellStyle
        Dim Break4_Default As ICellStyle = WB.CreateCellStyle

        Dim Break2_Default As ICellStyle = WB.CreateCellStyle
        Dim formatDecimal2 As IDataFormat = WB.CreateDataFormat()

        ' Prices and line totals show two decimals with digit grouping, and quantities
        ' (Break4_Default) show three. So 1234.5 displays as 1,234.50 and a quantity of 2.5 as
        ' 2.500.
        Break3_Default.DataFormat = formatDecimal2.GetFormat("###,###,##0.00")
        Break2_Default.DataFormat = formatDecimal2.GetFormat("###,###,##0.00")
        Break4_Default.DataFormat = formatDecimal2.GetFormat("###,###,##0.000")

        Dim FontNormalno As IFont = WB.CreateFont()
        Dim FontBoldno As IFont = WB.CreateFont()
        FontBoldno.Boldweight = 32767
        Break2_Default.SetFont(FontBoldno)
        Break3_Default.SetFont(FontNormalno)
        Break4_Default.SetFont(FontNormalno)
        Break_Default.SetFont(FontBoldno)
        Bold_Default.SetFont(FontNormalno)

        Dim rowsArtikli As DataRow()
        Dim Suma As Decimal
        Dim r As DataRow

        If _Razvrstaj = True Then

            ' One sheet is built per document row. Suma is reset at the top of each pass, so each
            ' sheet totals only its own items.
            For broj As Integer = 0 To _TablicaDokumenti.Rows.Count - 1

                Suma = 0
                r = _TablicaDokumenti.Rows(broj)

                Dim NazivExcelSheeta As String
                ' The sheet name uses the fiscal number when present, with slashes swapped for
                ' dashes because Excel rejects / in sheet names. Without it, the 00# format pads
                ' Broj to at least three digits and joins it to the document year, so Broj 7 gives
                ' 007, a dash and the year. Sheet names must be unique, so two documents that map
                ' to the same name make CreateSheet throw.
                If r("BrojFiskalizacija").ToString.Length > 0 Then
                    NazivExcelSheeta = r("BrojFiskalizacija").ToString.Replace("/", "-")
                Else
                    NazivExcelSheeta = Format(r("Broj"), "00#") & "-" & Format(r("Datum"), "yyyy")
                End If
                'AKO JE NAZIV FAKTURE VEĆI OD 30 ZNAKOVA
                'JER EXCEL NE DOZVOLJAVA VEĆI NAZIV
                If NazivExcelSheeta.Length > 30 Then
                    ' Keeps the name within Excel's sheet-name length limit. Only the first 30
                    ' characters survive, so names that differ only after that point collide.
                    NazivExcelSheeta = NazivExcelSheeta.Substring(0, 30)
                End If

                'otvaramo tablicu koja je zapravo jedan Excel Sheet
                'ime sheeta na spremanje odjednom
                Dim SheetDokumenta As ISheet
                SheetDokumenta = WB.CreateSheet(NazivExcelSheeta)

                ' ROW 1 - PRVI RED
                Dim MojRed As NPOI.SS.UserModel.IRow = SheetDokumenta.CreateRow(1)

                ' Items of this document are matched on IDDokument and sorted by Naziv. The filter
                ' is built from the ID's text, so a numeric ID is expected. A document with no
                ' items still gets a sheet with headers and a total of 0.
                rowsArtikli = _TablicaArtikli.Select("IDDokument = " & r("ID").ToString, "Naziv")

                '(CELL 0 ) = ISPISUJE OVO
                '(Cell 1) Račun Broj apsolutna vrijednost:

                Dim MojCell As NPOI.SS.UserModel.ICell = MojRed.CreateCell(0)
                MojCell.SetCellType(CellType.String)

                ' A _VrstaDokumenta of 0 labels the document as an invoice; any other value labels
                ' it as a delivery note.
                If _VrstaDokumenta = 0 Then
                    MojCell.SetCellValue("Račun br.")
                Else
                    MojCell.SetCellValue("Otpremnica br.")
                End If
                MojCell.CellStyle = Bold_Default

                MojCell = MojRed.CreateCell(1)
                ' The printed number is the fiscal number when one exists. Otherwise, invoices
                ' pick the wholesale (_Sustav 0) or retail settings, and with fiscal numbering on
                ' they build Broj/premises/device from bOpcijeTvrtka, e.g. Broj 15 gives 15/
                ' followed by those two settings. Every other case uses the padded-number/year
                ' form from the sheet name, but with a slash.
                If r("BrojFiskalizacija").ToString.Length > 0 Then
                    MojCell.SetCellValue(r("BrojFiskalizacija").ToString)
                ElseIf _VrstaDokumenta = 0 Then
                    If _Sustav = 0 Then
                        'VELEPRODAJA
                        If bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja = True Then
                            MojCell.SetCellValue(r("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja)
                        Else 'VELEPRODAJA
                            MojCell.SetCellValue(Format(r("Broj"), "00#") & "/" & Format(r("Datum"), "yyyy"))
                        End If

                    Else
                        'MALOPRODAJA AKO IMA VIŠE RAČUNA DODAJEMO PARAMETRE
                        If bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja = True Then
                            MojCell.SetCellValue(r("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja)
                        Else 'MALOPRODAJA
                            MojCell.SetCellValue(Format(r("Broj"), "00#") & "/" & Format(r("Datum"), "yyyy"))
                        End If
                    End If
                Else
                    MojCell.SetCellValue(Format(r("Broj"), "00#") & "/" & Format(r("Datum"), "yyyy"))
                End If

                MojCell.CellStyle = Break_Default
                'ROW 2  - DRUGI RED
                Dim MojRed2 As NPOI.SS.UserModel.IRow = SheetDokumenta.CreateRow(2)

                'PODATCI RED 2 KOLONA A (CELL 0):
                MojCell = MojRed2.CreateCell(0)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Datum izrade :")
                MojCell.CellStyle = Bold_Default

                'PODATCI RED 2 KOLONA B (CELL 1):
                MojCell = MojRed2.CreateCell(1)
                ' The date is stored as a text cell in day.month.year form, not as an Excel date
                ' value.
                MojCell.SetCellValue(Format(r("Datum"), "dd.MM.yyyy"))
                MojCell.CellStyle = Break_Default

                ' ROW 3  - TREĆI RED
                Dim MojRed3 As NPOI.SS.UserModel.IRow = SheetDokumenta.CreateRow(3)

                'NAZIV KUPCA RED 3 KOLONA A (CELL 0):
                MojCell = MojRed3.CreateCell(0)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Kupac :")
                MojCell.CellStyle = Bold_Default

                'PODATCI RED 3 KOLONA B (CELL 1):
                MojCell = MojRed3.CreateCell(1)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue(r("Kupac").ToString)
                MojCell.CellStyle = Break_Default

                ' RED 5 - ISPIS SVIH KOLONA ZA PREGLED
                Dim RedKolone As NPOI.SS.UserModel.IRow = SheetDokumenta.CreateRow(5)

                ' The header row sits at index 5, and rows 0 and 4 stay empty. The price heading
                ' follows _UkljuciPorez to say whether tax is included, while the values
                ' themselves come unchanged from Cijena.
                MojCell = RedKolone.CreateCell(0)
                MojCell.SetCellValue("Šifra")
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(1)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Naziv")
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(2)
                MojCell.SetCellType(CellType.String)
                If _UkljuciPorez = True Then
                    MojCell.SetCellValue("Nab.cij. + porez")
                Else
                    MojCell.SetCellValue("Nabavna cijena")
                End If
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(3)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Količina")
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(4)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Ukupno")
                MojCell.CellStyle = Break_Default

                ' After the first sheet's labels are styled, Bold_Default is replaced by a new
                ' style with no font or format set. Cells that already hold the old style keep it,
                ' so label cells on the first sheet are styled differently from those on later
                ' sheets.
                If broj = 0 Then Bold_Default = WB.CreateCellStyle

                For i = 0 To rowsArtikli.Length - 1
                    ' Item rows start at index 6, one per matched item. The total row goes at
                    ' Length + 7, leaving one blank row; for example, 3 items fill rows 6 to 8 and
                    ' the total lands on row 10.
                    Dim Red As NPOI.SS.UserModel.IRow = SheetDokumenta.CreateRow(i + 6)

                    MojCell = Red.CreateCell(0)
                    MojCell.SetCellType(CellType.String)
                    MojCell.SetCellValue(rowsArtikli(i)("Sifra").ToString)

                    MojCell = Red.CreateCell(1)
                    MojCell.SetCellType(CellType.String)
                    MojCell.SetCellValue(rowsArtikli(i)("Naziv").ToString)

                    MojCell = Red.CreateCell(2)
                    MojCell.SetCellType(CellType.Numeric)
                    ' Cijena, Kolicina and Ukupno must hold numeric values. A DBNull in any of
                    ' them makes CDec throw, which ends the export before anything is written.
                    MojCell.SetCellValue(CDec(rowsArtikli(i)("Cijena")))
                    MojCell.CellStyle = Break3_Default

                    MojCell = Red.CreateCell(3)
                    MojCell.SetCellType(CellType.Numeric)
                    MojCell.SetCellValue(CDec(rowsArtikli(i)("Kolicina")))
                    MojCell.CellStyle = Break4_Default

                    MojCell = Red.CreateCell(4)
                    MojCell.SetCellType(CellType.Numeric)
                    MojCell.SetCellValue(CDec(rowsArtikli(i)("Ukupno")))
                    MojCell.CellStyle = Break3_Default
                    ' The sheet total sums the stored Ukupno values rather than recomputing price
                    ' times quantity, so it matches the Ukupno column exactly.
                    Suma = Suma + CDec(rowsArtikli(i)("Ukupno"))

                Next
                Dim Red6 As NPOI.SS.UserModel.IRow = SheetDokumenta.CreateRow(rowsArtikli.Length + 7)

                MojCell = Red6.CreateCell(3)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("UKUPNO")
                MojCell.CellStyle = Break_Default

                MojCell = Red6.CreateCell(4)
                MojCell.SetCellType(CellType.Numeric)
                MojCell.SetCellValue(Suma)
                MojCell.CellStyle = Break2_Default

                ' AUTO DIMENZIJE
                For icol = 0 To 4
                    If icol = 1 Then
                        ' Widths are given in 1/256 of a character: the name column gets 35
                        ' characters and the others 15.
                        SheetDokumenta.SetColumnWidth(icol, 256 * 35)
                    Else : SheetDokumenta.SetColumnWidth(icol, 256 * 15)
                    End If
                Next

                Suma = 0

            Next


        Else
            'ovo ispod je dok ne razvrstava
            rowsArtikli = _TablicaArtikli.Select("", "rbr")
            ' The rbr-sorted selection only decides whether there is anything to export. With no
            ' articles, no sheet is created and the workbook is still written. The rows are
            ' selected again by Naziv below, and that order is the one printed.
            If rowsArtikli.Length > 0 Then

                Dim NazivExcelSheeta As ISheet
                NazivExcelSheeta = WB.CreateSheet("Artikli")

                ' ROW 1 - PRVI RED
                Dim MojRed As NPOI.SS.UserModel.IRow = NazivExcelSheeta.CreateRow(1)

                ' Re-applies the fonts these styles already carry, so no style changes here.
                FontBoldno.Boldweight = 32767
                Break_Default.SetFont(FontBoldno)

                Bold_Default.SetFont(FontNormalno)

                'rowsartikli napravi OPET SORT PO NAZIVU
                rowsArtikli = _TablicaArtikli.Select("", "Naziv")


                Dim MojCell As NPOI.SS.UserModel.ICell = MojRed.CreateCell(0)
                MojCell.SetCellType(CellType.String)

                If _VrstaDokumenta = 0 Then
                    MojCell.SetCellValue("Nabavna vrijednost prodane robe po računima")
                Else
                    MojCell.SetCellValue("Nabavna vrijednost prodane robe po otpremnicama")
                End If
                MojCell.CellStyle = Bold_Default

                '(CELL 1 ) Za razdoblje od 01.01.2017 - 31.01.2017:
                MojCell = MojRed.CreateCell(1)
                ' The period heading uses _DatumOd and _DatumDo, which the per-document layout
                ' ignores; both dates print as day.month.year.
                MojCell.SetCellValue("Za razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
                MojCell.CellStyle = Break_Default

                ' RED 3 - ISPIS SVIH KOLONA ZA PREGLED
                Dim RedKolone As NPOI.SS.UserModel.IRow = NazivExcelSheeta.CreateRow(3)

                ' The header row here is index 3, but item rows still start at index 6, so rows 4
                ' and 5 stay empty. The total row is again placed at Length + 7.
                MojCell = RedKolone.CreateCell(0)
                MojCell.SetCellValue("Šifra")
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(1)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Naziv")
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(2)
                MojCell.SetCellType(CellType.String)
                If _UkljuciPorez = True Then
                    MojCell.SetCellValue("Nab.cij. + porez")
                Else
                    MojCell.SetCellValue("Nabavna cijena")
                End If
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(3)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Količina")
                MojCell.CellStyle = Break_Default

                MojCell = RedKolone.CreateCell(4)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("Ukupno")
                MojCell.CellStyle = Break_Default

                ' Bold_Default is swapped for a fresh style after the header, so the title cell
                ' keeps the original style.
                Bold_Default = WB.CreateCellStyle

                For i = 0 To rowsArtikli.Length - 1
                    Dim Red As NPOI.SS.UserModel.IRow = NazivExcelSheeta.CreateRow(i + 6)

                    'Sifra
                    MojCell = Red.CreateCell(0)
                    MojCell.SetCellType(CellType.String)
                    MojCell.SetCellValue(rowsArtikli(i)("Sifra").ToString)

                    'Naziv
                    MojCell = Red.CreateCell(1)
                    MojCell.SetCellType(CellType.String)
                    MojCell.SetCellValue(rowsArtikli(i)("Naziv").ToString)

                    'Cijena
                    MojCell = Red.CreateCell(2)
                    MojCell.SetCellType(CellType.Numeric)
                    MojCell.SetCellValue(CDec(rowsArtikli(i)("Cijena")))
                    MojCell.CellStyle = Break3_Default

                    'Kolicina
                    MojCell = Red.CreateCell(3)
                    MojCell.SetCellType(CellType.Numeric)
                    MojCell.SetCellValue(CDec(rowsArtikli(i)("Kolicina")))
                    Bold_Default.DataFormat = formatDecimal2.GetFormat("###,###,##0.000")
                    MojCell.CellStyle = Break4_Default

                    'Ukupno
                    MojCell = Red.CreateCell(4)
                    MojCell.SetCellType(CellType.Numeric)
                    MojCell.SetCellValue(CDec(rowsArtikli(i)("Ukupno")))

                    Bold_Default.DataFormat = formatDecimal2.GetFormat("###,###,##0.00")
                    MojCell.CellStyle = Break3_Default
                    ' Suma is not assigned in this branch before the loop, so it starts from the
                    ' Decimal default of 0.
                    Suma = Suma + CDec(rowsArtikli(i)("Ukupno"))
                Next

                Dim Red6 As NPOI.SS.UserModel.IRow = NazivExcelSheeta.CreateRow(rowsArtikli.Length + 7)

                MojCell = Red6.CreateCell(3)
                MojCell.SetCellType(CellType.String)
                MojCell.SetCellValue("UKUPNO")
                MojCell.CellStyle = Break_Default

                MojCell = Red6.CreateCell(4)
                MojCell.SetCellType(CellType.Numeric)
                MojCell.SetCellValue(Suma)
                MojCell.CellStyle = Break2_Default

                ' AUTO DIMENZIJE
                For icol = 0 To 4
                    If icol = 1 Then
                        NazivExcelSheeta.SetColumnWidth(icol, 256 * 35)
                    Else : NazivExcelSheeta.SetColumnWidth(icol, 256 * 15)
                    End If
                Next

            End If

        End If
        ' Reaching this point means the whole layout has been built in memory.
        M = True

        Try
            ' FileMode.Create replaces any existing file of that name. The Using block releases
            ' the stream even when Write throws.
            Using fs As New FileStream(strFileName, FileMode.Create)
                WB.Write(fs)
                fs.Close()
            End Using

        Catch ex As Exception
            ' Any error while opening or writing the file, such as a missing folder or a file held
            ' open elsewhere, is shown to the user instead of propagating.
            MsgBox(ex.Message)
            M = False
        End Try

        ' A failed write shows a message box and the result is False.
        Return M
    End Function

#End Region

End Class
