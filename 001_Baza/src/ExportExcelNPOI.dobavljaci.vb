' Exports supplier delivery notes to a binary .xls workbook built with NPOI. Each row of the
' header table becomes one worksheet, which lists the rows of the item table whose IDFakture
' matches that header's ID. A shared set of cell styles is created once, from the invoice and
' offer templates, and reused by every sheet. Each sheet gets a partner block, a centred title, a
' nine-column item table and a totals block, and its merged regions are collected in a list and
' applied after the sheet's cells exist. The finished workbook is then either written to the given
' path as .xls or converted to HTML and saved there.
Imports System.Drawing
Imports System.IO
Imports ExcelExportLib
Imports NPOI.HPSF
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.Converter
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Returns False only when writing the .xls stream throws, after the error text has been shown;
    ''' otherwise returns True. _Tablica must supply Broj, Datum, ID, Partner, Adresa, Mjesto,
    ''' Drzava, Maticni, OIB, Dodatno, PartnerBroj, Iznos, Porez, Sveukupno and Ovisni.
    ''' _TablicaArtikli must supply IDFakture, rbr, Naziv, Sifra, Mjera, Kolicina, Cijena, Rabat,
    ''' Iznos, Porez and Ukupno.
    ''' </summary>
    Public Function ExcelIzvozDostavniceDobavljaca(strFileName As String, _Tablica As DataTable, _TablicaArtikli As DataTable, Optional JeHtml As Boolean = False) As Boolean

        Dim document As New HSSFWorkbook()
        ' The company name goes into the document summary property set, and the author and title
        ' go into the summary set, so they appear in the file's properties rather than on any
        ' sheet.
        Dim dsi = PropertySetFactory.CreateDocumentSummaryInformation()
        '
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        document.DocumentSummaryInformation = dsi
        '
        Dim si = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Dostavnica dobavljača"
        document.SummaryInformation = si
        '
        Dim Broj As String
        ' Width of the item table in columns. The title merge, the date merge and every totals
        ' merge are computed from it, so it must stay equal to the nine item columns written
        ' below.
        Dim BrojKol = 9

        'set lang for new doc
        bTrenutniJezik.UcitajOsnovni()
        '
        Dim MergeCells As New List(Of CellRangeAddress)
        '
            Dim dataFormat As IDataFormat = document.CreateDataFormat()
            '
            Dim sNormalText As ICellStyle = document.CreateCellStyle()
            ' Base style for item text: the template's main font in the content colour, wrapped
            ' text, and a thin top line in the template's item colour only when item borders are
            ' enabled.
            sNormalText.SetFont(KreirajFont(document, bPredlozakFaktura.FakturaFontM, bPredlozakPonuda.PonudaBojaContent))
            If bPredlozakPonuda.PonudaGraniceArtikli Then
                sNormalText.BorderTop = BorderStyle.Thin
                sNormalText.TopBorderColor = KreirajBoju(document, bPredlozakPonuda.IspisPonudaBojaArtikli)
            End If
            sNormalText.WrapText = True
            '
            '-----------------------------------------
            Dim sBrojRight As ICellStyle = document.CreateCellStyle()
            ' CloneStyleFrom copies font, wrapping and borders, so each copy of sNormalText only
            ' overrides the properties that differ.
            sBrojRight.CloneStyleFrom(sNormalText)
            sBrojRight.BorderTop = BorderStyle.None
            '
            Dim sBrojRightPoreziArt As ICellStyle = document.CreateCellStyle()
            sBrojRightPoreziArt.CloneStyleFrom(sNormalText)
            sBrojRightPoreziArt.Alignment = HorizontalAlignment.Right
            '
            Dim sDodatnoText As ICellStyle = document.CreateCellStyle()
            sDodatnoText.CloneStyleFrom(sNormalText)
            sDodatnoText.WrapText = True
            '
            Dim BrojFormat = "###,###,##0.00"
            ' Two-decimal grouped format used for price, discount, amount, tax and line total. For
            ' example, 1234.5 displays as 1,234.50 and 0.5 as 0.50 because of the 0 before the
            ' point; the separators follow Excel's locale.
            sBrojRightPoreziArt.DataFormat = dataFormat.GetFormat(BrojFormat)
            '
            Dim sBrojRightKolicina As ICellStyle = document.CreateCellStyle()
            sBrojRightKolicina.CloneStyleFrom(sNormalText)
            sBrojRightKolicina.Alignment = HorizontalAlignment.Right
            ' Quantities keep three decimals, so 2 displays as 2.000 and 0.125 as 0.125.
            Dim BrojFormat_3dec = "###,###,##0.000"
            sBrojRightKolicina.DataFormat = dataFormat.GetFormat(BrojFormat_3dec)
            '
            Dim sBrojRightParam As ICellStyle = document.CreateCellStyle()
            Dim sBrojUkupno As ICellStyle = document.CreateCellStyle()
            '
            If bPredlozakPonuda.PonudaUkupnoBold Then
                ' The totals font uses the main font's family and size, bold or regular as the
                ' offer template chooses, and always the content colour.
                sBrojUkupno.SetFont(KreirajFont(document, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakPonuda.PonudaBojaContent))
            Else
                sBrojUkupno.SetFont(KreirajFont(document, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Regular), bPredlozakPonuda.PonudaBojaContent))
            End If
            sBrojUkupno.Alignment = HorizontalAlignment.Right            '
            '
            Dim sBrojUkupnoTop As ICellStyle = document.CreateCellStyle()
            ' sBrojUkupno with a thin top line, used on the first totals row so that the line
            ' spans the label columns.
            sBrojUkupnoTop.CloneStyleFrom(sBrojUkupno)
            sBrojUkupnoTop.BorderTop = BorderStyle.Thin
            '
            Dim sBrojRightParamTop As ICellStyle = document.CreateCellStyle()
            ' The totals font plus the two-decimal format, used for the tax, grand total and
            ' dependent cost amounts.
            sBrojRightParamTop.CloneStyleFrom(sBrojUkupno)
            sBrojRightParamTop.Alignment = HorizontalAlignment.Right
            sBrojRightParamTop.DataFormat = dataFormat.GetFormat(BrojFormat)
            '
            sBrojRightParam.SetFont(KreirajFont(document, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakPonuda.PonudaBojaContent))
            '
            Dim sBrojRightParamTopSum As ICellStyle = document.CreateCellStyle()
            ' Adds a top line to the amount style for the first totals row. It is applied to both
            ' columns of the merged amount so the line reaches the right edge of the table.
            sBrojRightParamTopSum.CloneStyleFrom(sBrojRightParamTop)
            sBrojRightParamTopSum.BorderTop = BorderStyle.Thin
            '
            Dim sBrojRightParamBot As ICellStyle = document.CreateCellStyle()
            ' Header style: the main font in bold, with thin lines above and below each caption.
            sBrojRightParamBot.CloneStyleFrom(sBrojRightParam)
            sBrojRightParamBot.BorderBottom = BorderStyle.Thin
            sBrojRightParamBot.BorderTop = BorderStyle.Thin
            '
            Dim sBrojRightParamBotCenter As ICellStyle = document.CreateCellStyle()
            ' Right-aligned variant of the header style, used for the numeric column captions.
            sBrojRightParamBotCenter.CloneStyleFrom(sBrojRightParamBot)
            sBrojRightParamBotCenter.Alignment = HorizontalAlignment.Right
            '
            Dim sArtikliDodatno As ICellStyle = document.CreateCellStyle()
            ' Built from the invoice template's extra font and colour, with a top line in a
            ' separate colour when the offer template enables it.
            sArtikliDodatno.SetFont(KreirajFont(document, bPredlozakFaktura.FakturaFontDodatno, bPredlozakFaktura.FakturaFontDodatnoBoja))
            sArtikliDodatno.WrapText = True
            If bPredlozakPonuda.PonudaArtikliDodatnoCrta Then
                sArtikliDodatno.BorderTop = BorderStyle.Thin
                sArtikliDodatno.TopBorderColor = KreirajBoju(document, bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja)
            End If
            '
            Dim sArtikliNaslov As ICellStyle = document.CreateCellStyle()
            ' Title style: the invoice title font, centred. sArtikliDatum and sArtikliDatumBold
            ' are left-aligned clones of it.
            sArtikliNaslov.SetFont(KreirajFont(document, bPredlozakFaktura.FakturaFontNaslov, bPredlozakFaktura.FakturaFontDodatnoBoja))
            sArtikliNaslov.Alignment = HorizontalAlignment.Center
            '
            Dim sArtikliDatum As ICellStyle = document.CreateCellStyle()
            sArtikliDatum.CloneStyleFrom(sArtikliNaslov)
            ' In this Excel pattern, mm directly after dd means month, so dates display as
            ' day.month.four-digit year.
            sArtikliDatum.DataFormat = dataFormat.GetFormat("dd.mm.yyyy")
            sArtikliDatum.Alignment = HorizontalAlignment.Left
            '
            Dim sArtikliDatumBold As ICellStyle = document.CreateCellStyle()
            ' Partner block style: the title font, left-aligned, with no number format.
            sArtikliDatumBold.CloneStyleFrom(sArtikliNaslov)
            sArtikliDatumBold.Alignment = HorizontalAlignment.Left
            '
        For Each dr As DataRow In _Tablica.Select("", "Broj")
            '
            Dim IDValute As Integer = kGlavna.DajParametarOsnovneValute("Id", CDate(dr("Datum")))
            '
            MergeCells.Clear()

            ' The document number is padded to at least three digits, followed by a slash and the
            ' year of Datum; Broj 5 becomes 005 and Broj 1234 stays 1234. Datum must convert to a
            ' date, or CDate throws.
            Broj = Format(dr("Broj"), "00#") & "/" & Format(dr("Datum"), "yyyy")
            '   sheetname is invoice number (Invoice number is part of filename so with some luck invoice numbers are unique) [invoice number (id from db)]
            Dim Naslov = "DOSTAVNICA DOBAVLJAČA br." & Broj
            ' Slashes and backslashes become underscores, and the database ID is appended so that
            ' two documents with the same number and year get different sheet names. For example,
            ' Broj 12 with ID 42 gives 012_, the year, and " (id42)".
            Dim sheetname As String = Broj.Replace("/", "_").Replace("\", "_") & " (id" & dr("ID").ToString & ")"   'name of worksheet can be max 31 characters
            ' Names longer than 30 characters are cut to their first 30, which can remove part of
            ' the ID suffix.
            If sheetname.Length > 30 Then sheetname = sheetname.Substring(0, 30)
            '-------------------------------------------------------------------
            Dim sheet1 = document.CreateSheet(sheetname)
            '
            '------------------------------------------------------------------------------------------------
            'KUPAC
            Dim ExcelRow As Integer = 2
            ' Rows 0 and 1 stay empty. The partner block starts on row 2, with the partner name in
            ' column 0 and the date on the same row.
            Dim row = sheet1.CreateRow(ExcelRow)
            Dim cell = row.CreateCell(0)
            ' When Partner is empty, the cell is still created but gets neither a value nor a
            ' style.
            If dr("Partner").ToString.Length > 0 Then
                cell.SetCellType(CellType.String)
                cell.SetCellValue(dr("Partner").ToString)
                cell.CellStyle = sArtikliDatumBold
            End If
            '
            cell = row.CreateCell(2)
            cell.SetCellType(CellType.String)
            cell.SetCellValue("Datum :")
            cell.CellStyle = sArtikliDatumBold
            ' The date caption spans columns 2 and 3, and the date value spans columns 4 to 8, so
            ' the date sits above the right part of the item table.
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 2, 3))
            '
            cell = row.CreateCell(4)
            cell.SetCellValue(CDate(dr("Datum")))
            cell.CellStyle = sArtikliDatum
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 4, BrojKol - 1))
            '
            '----------------------------------------------
            ExcelRow += 1
            row = sheet1.CreateRow(ExcelRow)
            '
            If dr("Adresa").ToString.Length > 0 Then
                cell = row.CreateCell(0)
                cell.SetCellType(CellType.String)
                cell.SetCellValue(dr("Adresa").ToString)
                cell.CellStyle = sArtikliDatumBold
            End If
            '----------------------------------------------
            ExcelRow += 1
            ' Each partner line gets its own row even when its value is empty, so the block keeps
            ' fixed row positions.
            row = sheet1.CreateRow(ExcelRow)
            '
            If dr("Mjesto").ToString.Length > 0 Then
                cell = row.CreateCell(0)
                cell.SetCellType(CellType.String)
                ' The country is put in front of the place only when it is neither DBNull nor
                ' empty; otherwise only the place is written.
                If Not IsDBNull(dr("Drzava")) AndAlso dr("Drzava").ToString.Length > 0 Then
                    cell.SetCellValue(dr("Drzava").ToString & ", " & dr("Mjesto").ToString)
                Else
                    cell.SetCellValue(dr("Mjesto").ToString)
                End If
                cell.CellStyle = sArtikliDatumBold
            End If
            '----------------------------------------------
            ExcelRow += 1
            row = sheet1.CreateRow(ExcelRow)
            '
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If dr("Maticni").ToString.Length > 0 Then
                    cell = row.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue("MB : " & dr("Maticni").ToString)
                    cell.CellStyle = sArtikliDatumBold
                End If
            Else
                If dr("OIB").ToString.Length > 0 Then
                    row = sheet1.CreateRow(ExcelRow)
                    cell = row.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue(bTrenutniJezik.OIB_TEXT & dr("OIB").ToString)
                    cell.CellStyle = sArtikliDatumBold
                End If
            End If
            ExcelRow += 1
            '----------------------------------------------
            row = sheet1.CreateRow(ExcelRow)
            '
            Dim bDodatnoIspisan As Boolean
            ' Extra partner text is printed only when the company option allows it and the field
            ' is not empty. bDodatnoIspisan records that it was written on this row.
            If bOpcijeTvrtka.PartnerIspisDodatno AndAlso dr("Dodatno").ToString.Length > 0 Then
                '
                cell = row.CreateCell(0)
                cell.SetCellType(CellType.String)
                cell.SetCellValue(dr("Dodatno").ToString)
                cell.CellStyle = sArtikliDatumBold
                '
                bDodatnoIspisan = True
            End If
            '----------------------------------------------
            ExcelRow += 1
            row = sheet1.CreateRow(ExcelRow)
            '
            If Not bDodatnoIspisan Then
                If bOpcijeTvrtka.PartnerIspisDodatno AndAlso dr("Dodatno").ToString.Length > 0 Then
                    cell = row.CreateCell(0)
                    cell.SetCellType(CellType.String)
                    cell.SetCellValue(dr("Dodatno").ToString)
                    cell.CellStyle = sArtikliDatumBold
                    ExcelRow += 1
                End If
            End If
            '--------------------------------------------------------------------------------------
            If cell.ColumnIndex = 0 Then cell.CellStyle = sArtikliDatumBold
            '--------------------------------------------------------------------------------------
            ExcelRow += 2
            ' Two rows are skipped after the partner block. With no optional rows added, ExcelRow
            ' goes 2, 3, 4, 5, 6, 7 and then 9, so the title lands on row 9 and is merged across
            ' all nine columns.
            row = sheet1.CreateRow(ExcelRow)
            '
            cell = row.CreateCell(0)
            cell.SetCellType(CellType.String)
            cell.SetCellValue(Naslov)
            cell.CellStyle = sArtikliNaslov
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 0, BrojKol - 1)) 'merge Naslov
            '
            ExcelRow += 2
            row = sheet1.CreateRow(ExcelRow)
            '
            If dr("PartnerBroj").ToString.Length > 0 Then
                ' When the supplier's own delivery note number is present, it takes this row,
                ' merged across the full width, and the header row moves down by one.
                row = sheet1.CreateRow(ExcelRow)
                '
                cell = row.CreateCell(0)
                cell.SetCellType(CellType.String)
                cell.SetCellValue("DOBAVLJAČEV BROJ DOSTAVNICE : " & dr("PartnerBroj").ToString)
                cell.CellStyle = sNormalText

                MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 0, BrojKol - 1)) 'merge Naziv
                '
                ExcelRow += 1
            End If
            '
            row = sheet1.CreateRow(ExcelRow)
            ' One caption per item column, in the same order the item loop writes its cells: name,
            ' code, unit, quantity, price, discount, amount, tax and line total.
            Dim Col = 0
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBot
            cell.SetCellValue(bTrenutniJezik.NazivArtikla) '"Naziv artikla")
            ' Widths are counted in 1/256 of a character, so 70 * 256 makes the name column about
            ' 70 characters wide. The code and line total columns get 20, and the others get 10.
            sheet1.SetColumnWidth(Col, 70 * 256)
            '
            Col = Col + 1
            sheet1.SetColumnWidth(Col, 20 * 256)
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBot
            cell.SetCellValue(bTrenutniJezik.Sifra) '"Šifra")
            '
            Col = Col + 1
            sheet1.SetColumnWidth(Col, 10 * 256)
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBot
            cell.SetCellValue(bTrenutniJezik.MjernaJedinica) '"JM")
            '
            Col = Col + 1
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBotCenter
            cell.SetCellValue(bTrenutniJezik.Kolicina) '"Količina")
            sheet1.SetColumnWidth(Col, 10 * 256)
            '
            Col = Col + 1
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBotCenter
            cell.SetCellValue(bTrenutniJezik.Cijena) '"Cijena")
            sheet1.SetColumnWidth(Col, 10 * 256)
            '
            Col = Col + 1
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBotCenter
            cell.SetCellValue(bTrenutniJezik.RabatIznos) '"Ukupni popust")
            sheet1.SetColumnWidth(Col, 10 * 256)
            '
            Col = Col + 1
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBot
            cell.SetCellValue(bTrenutniJezik.Iznos)
            sheet1.SetColumnWidth(Col, 10 * 256)
            '
            Col = Col + 1
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBotCenter
            cell.SetCellValue("Porez")
            sheet1.SetColumnWidth(Col, 10 * 256)
            '
            Col = Col + 1
            cell = row.CreateCell(Col)
            cell.CellStyle = sBrojRightParamBotCenter
            cell.SetCellValue(bTrenutniJezik.IznosUkupno) '"Ukupna cijena artikla")
            sheet1.SetColumnWidth(Col, 20 * 256)
            '
            Col = Col + 1
            ExcelRow = ExcelRow + 1
            '
            Dim ArtRows() As DataRow = _TablicaArtikli.Select("IDFakture = " & dr("ID").ToString, "rbr")
            Dim iArt As Int32
            For iArt = 0 To ArtRows.Length - 1
                '
                Col = 0
                row = sheet1.CreateRow(ExcelRow)
                '
                cell = row.CreateCell(Col)
                cell.CellStyle = sNormalText
                cell.SetCellValue(ArtRows(iArt)("Naziv").ToString)
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.CellStyle = sNormalText
                cell.SetCellValue(ArtRows(iArt)("Sifra").ToString)
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.CellStyle = sNormalText
                cell.SetCellValue(ArtRows(iArt)("Mjera").ToString)
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = sBrojRightKolicina
                ' Numeric fields pass through CDec, so a DBNull or non-numeric Kolicina, Cijena,
                ' Iznos or Ukupno throws and stops the whole export.
                cell.SetCellValue(CDec(ArtRows(iArt)("Kolicina")))
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = sBrojRightPoreziArt
                cell.SetCellValue(CDec(ArtRows(iArt)("Cijena")))
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = sBrojRightPoreziArt
                ' The discount is written only when its text is not empty, so a DBNull discount
                ' leaves a styled empty cell instead of failing in CDec. Porez below follows the
                ' same rule.
                If ArtRows(iArt)("Rabat").ToString.Length > 0 Then
                    cell.SetCellValue(CDec(ArtRows(iArt)("Rabat")))
                End If
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = sBrojRightPoreziArt
                cell.SetCellValue(CDec(ArtRows(iArt)("Iznos")))
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = sBrojRightPoreziArt
                If ArtRows(iArt)("Porez").ToString.Length > 0 Then
                    cell.SetCellValue(CDec(ArtRows(iArt)("Porez"))) '"PDV %")
                End If
                '
                Col = Col + 1
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = sBrojRightPoreziArt
                cell.SetCellValue(CDec(ArtRows(iArt)("Ukupno")))
                '
                Col = Col + 1
                ExcelRow = ExcelRow + 1
            Next
            Col = 0
            ' The totals block starts on the row directly below the last item row.
            row = sheet1.CreateRow(ExcelRow)
            '-------------------------------------------------------------------------
            Col = 0
            cell = row.CreateCell(Col)
            cell.SetCellType(CellType.String)
            cell.CellStyle = sBrojUkupnoTop
            '
            Col = 1
            cell = row.CreateCell(Col)
            cell.SetCellType(CellType.String)
            cell.CellStyle = sBrojUkupnoTop
            cell.SetCellValue(bTrenutniJezik.IznosUkupno)
            '
            For Crta = 2 To BrojKol - 3
                cell = row.CreateCell(Crta)
                cell.SetCellType(CellType.String)
                cell.CellStyle = sBrojUkupnoTop
            Next
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 1, BrojKol - 3))
            '
            Col = BrojKol - 1
            cell = row.CreateCell(Col)
            ' Column 8 gets the bordered amount style so that the amount merged across columns 7
            ' and 8 carries the top line across both.
            cell.CellStyle = sBrojRightParamTopSum
            '
            Col = BrojKol - 2
            cell = row.CreateCell(Col)
            cell.SetCellType(CellType.Numeric)
            cell.CellStyle = sBrojRightParamTopSum
            ' The amount comes from the header row, not from summing the item cells, so the sheet
            ' shows whatever value the table holds.
            cell.SetCellValue(CDec(dr("Iznos")))
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, BrojKol - 2, BrojKol - 1))
            '
            ExcelRow += 1
            Col = 0
            row = sheet1.CreateRow(ExcelRow)
            '
            Col = 1
            cell = row.CreateCell(Col)
            cell.SetCellType(CellType.String)
            cell.CellStyle = sBrojUkupno
            cell.SetCellValue(bTrenutniJezik.PorezUkupno)
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 1, BrojKol - 3))
            '
            Col = BrojKol - 2
            cell = row.CreateCell(Col)
            cell.SetCellType(CellType.Numeric)
            cell.CellStyle = sBrojRightParamTop
            ' The tax total is left empty when the header's Porez is empty. Every totals row uses
            ' the same label span, columns 1 to 6, and the same amount span, columns 7 and 8.
            If dr("Porez").ToString.Length > 0 Then
                cell.SetCellValue(CDec(dr("Porez"))) '"PDV ukupno")
            End If
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, BrojKol - 2, BrojKol - 1))
            '
            ExcelRow += 1
            Col = 1
            row = sheet1.CreateRow(ExcelRow)
            cell = row.CreateCell(Col)
            cell.SetCellType(CellType.String)
            cell.CellStyle = sBrojUkupno
            cell.SetCellValue(bTrenutniJezik.DokumentUkupno) '"Ukupno:")
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 1, BrojKol - 3))
            '
            Col = BrojKol - 2
            cell = row.CreateCell(Col)
            cell.SetCellType(CellType.Numeric)
            cell.CellStyle = sBrojRightParamTop
            cell.SetCellValue(CDec(dr("Sveukupno")))
            MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, BrojKol - 2, BrojKol - 1))

            ExcelRow += 1

            ' The dependent costs row appears only when Ovisni is present and not zero. AndAlso
            ' checks the length first, so CDec never receives an empty value.
            If dr("Ovisni").ToString.Length > 0 AndAlso CDec(dr("Ovisni")) <> 0 Then
                Col = 1
                row = sheet1.CreateRow(ExcelRow)
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.String)
                cell.CellStyle = sBrojUkupno
                cell.SetCellValue("OVISNI TROŠKOVI :")
                MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, 1, BrojKol - 3))
                '
                Col = BrojKol - 2
                cell = row.CreateCell(Col)
                cell.SetCellType(CellType.Numeric)
                cell.CellStyle = sBrojRightParamTop
                cell.SetCellValue(CDec(dr("Ovisni")))
                MergeCells.Add(New CellRangeAddress(ExcelRow, ExcelRow, BrojKol - 2, BrojKol - 1))
            End If
            '
            '--------------------------------------------------------------------------
            '

            For iMerge = 0 To MergeCells.Count - 1
                ' Merges are applied only after all of the sheet's cells exist. A region that
                ' throws is skipped, and the remaining ones are still added. The list is cleared
                ' at the start of each header row, so regions never carry over to the next sheet.
                Try
                    sheet1.AddMergedRegion(MergeCells(iMerge))
                Catch ex As Exception

                End Try
            Next
            Col = 0
        Next
        '
        '
        If JeHtml = False Then
            Try
                ' FileMode.Create overwrites an existing file. A write error is shown in a
                ' message box, and the function returns False.
                Using fs As FileStream = New FileStream(strFileName, FileMode.Create)
                    ' The whole workbook, with every sheet, is written to the stream in one call.
                    document.Write(fs)
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            ' Converter options: spans are rendered with divs, hidden rows and columns are
            ' included, row numbers are shown, and column letters are left out.
            Dim _HtmlConverter As New ExcelToHtmlConverter() With {
                    .UseDivsToSpan = True,
                    .OutputLeadingSpacesAsNonBreaking = False,
                    .OutputHiddenColumns = True,
                    .OutputHiddenRows = True,
                    .OutputRowNumbers = True,
                    .OutputColumnHeaders = False
                }
            ' The HTML branch has no error handling of its own, so a conversion or save failure
            ' reaches the caller instead of returning False.
            _HtmlConverter.ProcessWorkbook(document)
            _HtmlConverter.Document.Save(strFileName)
            '
        End If
        '        
        Return True
    End Function

End Class
