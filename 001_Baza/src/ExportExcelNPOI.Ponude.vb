' Builds an Excel workbook of price offers with one worksheet per row of the offers table. It
' writes the result as binary .xls or, when JeHtml is set, as HTML converted from that same
' workbook. Cell styles and number formats are created once before the loop and shared by every
' sheet. For each offer, the loop derives a document number and then writes a partner header, a
' title, optional intro text, the item table through RedosljedKolonaPisiExcel, a totals block
' chosen by which discount columns are visible, an optional amount in words, a tax recapitulation
' and closing text. Merged ranges are collected in mergeLista while rows are written and are
' applied only when the sheet is finished.
Imports System.Collections.Generic
Imports Baza.Module1
Imports System.Drawing
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.Converter
Imports NPOI.HPSF
Imports System.Runtime.InteropServices
Imports Tipovi.Class1

Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Returns True once the output is saved, and False only when opening or writing the .xls
    ''' stream fails. A failed item table throws, and HTML conversion errors are not caught here.
    ''' _Tablica holds the offer headers. _TablicaArtikli and _TablicaPorezi are filtered per offer
    ''' by IDFakture equal to that offer's ID. Header columns read include Broj, Datum, ID, Partner,
    ''' Adresa, Mjesto, Drzava, Maticni, OIB, PorezniBroj, Dodatno, BrojDodatno, IznosPlusRabat,
    ''' Rabat, Popust, Iznos, Pdv and Ukupno.
    ''' </summary>
    Public Function ExcelIzvozPonude(ByVal strFileName As String, ByVal _Tablica As DataTable,
                                     ByVal _TablicaArtikli As DataTable, ByVal _TablicaPorezi As DataTable,
                                     ByVal _PrintajOsnovniJezik As Boolean, ByVal _PrintajOsnovnuValutu As Boolean,
                                     Optional JeHtml As Boolean = False) As Boolean

        ' Set for each offer by the numbering Select below, then used in the title, the sheet name
        ' and the text templates.
        Dim DokumentBroj As String

        ' HSSF produces the legacy binary format. Every sheet of the export lives in this one
        ' workbook, which is written out once after the loop.
        Dim _work As New HSSFWorkbook

        ' Document properties: the company name comes from the company settings, while author and
        ' title are fixed strings.
        Dim _osnovneInfo As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation
        _osnovneInfo.Company = bOpcijeTvrtka.NazivTvrtke
        _work.DocumentSummaryInformation = _osnovneInfo

        Dim _osnovneInfo2 As SummaryInformation = PropertySetFactory.CreateSummaryInformation
        _osnovneInfo2.Author = "InFarkturiranje"
        _osnovneInfo2.Title = "Ponuda"
        _work.SummaryInformation = _osnovneInfo2

        Dim txtPonuda As String

        ' Number of visible item columns. Every full-width merge below ends at brojVidljivihKolona
        ' - 1, and the totals rows split at brojVidljivihKolona - 3 and brojVidljivihKolona - 2.
        Dim brojVidljivihKolona As Integer = bPredlozakPonuda.BrojVidljivihKolona()

        ' Called once before the loop, so every label later read from bTrenutniJezik is read after
        ' this call.
        bTrenutniJezik.UcitajOsnovni()

        ' Reused for every sheet: it is cleared at the start of each offer and its ranges are
        ' applied to that sheet at the end.
        Dim mergeLista As New List(Of NPOI.SS.Util.CellRangeAddress)

        ' An empty filter selects all rows, sorted by Broj, so sheets appear in ascending offer
        ' number.
        Dim drovi() As DataRow = _Tablica.Select(String.Empty, "Broj")
            'FORMATI
            Dim df = _work.CreateDataFormat()

            'CELIJA FORMAT- ukupno iznos broj
            Dim cellStyleCurrency = _work.CreateCellStyle

            ' Base content style: template font and colour, an optional thin top border in the
            ' item colour, and text wrap. Several styles below clone it, so changes here carry
            ' over to them.
            cellStyleCurrency.SetFont(KreirajFont(_work, bPredlozakPonuda.PonudaFontM, bPredlozakPonuda.PonudaBojaContent))
            If bPredlozakPonuda.PonudaGraniceArtikli Then
                cellStyleCurrency.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
                cellStyleCurrency.TopBorderColor = KreirajBoju(_work, bPredlozakPonuda.IspisPonudaBojaArtikli)
            End If

            cellStyleCurrency.WrapText = True

            ' Same look without the top border. It is used for the amount in words and, when no
            ' tax recap is printed, for the closing text.
            Dim cellStyleCurrencySlovima = _work.CreateCellStyle
            cellStyleCurrencySlovima.CloneStyleFrom(cellStyleCurrency)
            cellStyleCurrencySlovima.BorderTop = NPOI.SS.UserModel.BorderStyle.None

            'artikli cijena jedinicna
            Dim AccountingStyle = _work.CreateCellStyle
            ' Right-aligned number style for unit prices and the tax recap amounts; its format
            ' string is built below.
            AccountingStyle.CloneStyleFrom(cellStyleCurrency)
            AccountingStyle.Alignment = HorizontalAlignment.Right 'desno'

            Dim cellStyleCurrencyWrap As ICellStyle = _work.CreateCellStyle
            cellStyleCurrencyWrap.CloneStyleFrom(cellStyleCurrency)
            cellStyleCurrencyWrap.WrapText = True

            ' The decimal count sets the digits after the point, and the point is added only once,
            ' before the first zero. With PonudaCijenaDecimala 2 the format becomes
            ' ###,###,##0.00. With 0 or less the loop does not run, and the format stays
            ' ###,###,##0 with no point.
            Dim accountingFormat As String = "###,###,##0"
            Dim hasDot As Boolean = False
            For i As Integer = 1 To bOpcijeTvrtka.PonudaCijenaDecimala
                If Not hasDot Then
                    accountingFormat += "."
                    hasDot = True
                End If

                accountingFormat += "0"
            Next
            AccountingStyle.DataFormat = df.GetFormat(accountingFormat)

            'artikli cijena total
            Dim AccountingStyleTotal = _work.CreateCellStyle
            AccountingStyleTotal.CloneStyleFrom(cellStyleCurrency)
            AccountingStyleTotal.Alignment = HorizontalAlignment.Right 'desno'

            ' hasDot must be reset here, otherwise the second format would get zeros appended with
            ' no decimal point.
            hasDot = False

            ' Built exactly like accountingFormat, so totals and unit prices show the same number
            ' of decimals.
            Dim accountingFormatTotal As String = "###,###,##0"
            For i As Integer = 1 To bOpcijeTvrtka.PonudaCijenaDecimala
                If Not hasDot Then
                    accountingFormatTotal += "."
                    hasDot = True
                End If

                accountingFormatTotal += "0"
            Next
            AccountingStyleTotal.DataFormat = df.GetFormat(accountingFormatTotal)

            'CELIJA FORMAT- ukupno iznos broj i slovima tekst
            Dim cellStyleCurrencyBold = _work.CreateCellStyle

            ' Font of the totals block: bold only when PonudaUkupnoBold is set, otherwise regular,
            ' with the same family, size and colour as the base style.
            Dim cellStyleCurrencyBoldDbl As ICellStyle = _work.CreateCellStyle
            If bPredlozakPonuda.PonudaUkupnoBold Then
                cellStyleCurrencyBoldDbl.SetFont(KreirajFont(_work, New System.Drawing.Font(bPredlozakPonuda.PonudaFontM.FontFamily, bPredlozakPonuda.PonudaFontM.Size, FontStyle.Bold), bPredlozakPonuda.PonudaBojaContent))
            Else
                cellStyleCurrencyBoldDbl.SetFont(KreirajFont(_work, New System.Drawing.Font(bPredlozakPonuda.PonudaFontM.FontFamily, bPredlozakPonuda.PonudaFontM.Size, FontStyle.Regular), bPredlozakPonuda.PonudaBojaContent))
            End If

            cellStyleCurrencyBoldDbl.Alignment = HorizontalAlignment.Right 'desno'
            ' Thin top border variant, used for the first line of the totals block to separate it
            ' from the items.
            Dim cellStyleCurrencyBoldDblThin As ICellStyle = _work.CreateCellStyle
            cellStyleCurrencyBoldDblThin.CloneStyleFrom(cellStyleCurrencyBoldDbl)
            cellStyleCurrencyBoldDblThin.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

            ' Numeric variant of the totals style that uses accountingFormat, so total amounts
            ' show PonudaCijenaDecimala decimals.
            Dim cellStyleCurrencyBoldDbl6 As ICellStyle = _work.CreateCellStyle
            cellStyleCurrencyBoldDbl6.CloneStyleFrom(cellStyleCurrencyBoldDbl)
            cellStyleCurrencyBoldDbl6.Alignment = HorizontalAlignment.Right 'desno'
            cellStyleCurrencyBoldDbl6.DataFormat = df.GetFormat(accountingFormat)

            ' cellStyleCurrencyBold is always bold, independent of PonudaUkupnoBold. It is the
            ' base for the bordered header styles below.
            cellStyleCurrencyBold.SetFont(KreirajFont(_work, New System.Drawing.Font(bPredlozakPonuda.PonudaFontM.FontFamily, bPredlozakPonuda.PonudaFontM.Size, FontStyle.Bold), bPredlozakPonuda.PonudaBojaContent))

            Dim cellStyleCurrencyBoldDbl6Thin As ICellStyle = _work.CreateCellStyle
            cellStyleCurrencyBoldDbl6Thin.CloneStyleFrom(cellStyleCurrencyBoldDbl6)
            cellStyleCurrencyBoldDbl6Thin.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

            ' Bold with top and bottom borders; used for the item table header and the tax recap
            ' header.
            Dim cellStyleCurrencyBigThinLeftBot As ICellStyle = _work.CreateCellStyle
            cellStyleCurrencyBigThinLeftBot.CloneStyleFrom(cellStyleCurrencyBold)
            cellStyleCurrencyBigThinLeftBot.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
            cellStyleCurrencyBigThinLeftBot.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

            'artikli cijena total
            Dim cellStyleCurrencyBigThinLeftBotRi As ICellStyle = _work.CreateCellStyle
            cellStyleCurrencyBigThinLeftBotRi.CloneStyleFrom(cellStyleCurrencyBigThinLeftBot)
            cellStyleCurrencyBigThinLeftBotRi.Alignment = HorizontalAlignment.Right 'desno'

            'CELIJA FORMAT- ARTIKLI dodatno  
            Dim cellStyleCurrencyBigThinLeftBotRiArtiklDodatno As ICellStyle = _work.CreateCellStyle
            ' Style for the extra text lines under items, with its own font and colour and an
            ' optional coloured top separator.
            cellStyleCurrencyBigThinLeftBotRiArtiklDodatno.SetFont(KreirajFont(_work, bPredlozakPonuda.PonudaFontDodatno, bPredlozakPonuda.PonudaFontDodatnoBoja))
            cellStyleCurrencyBigThinLeftBotRiArtiklDodatno.WrapText = True
            If bPredlozakPonuda.PonudaArtikliDodatnoCrta = True Then
                cellStyleCurrencyBigThinLeftBotRiArtiklDodatno.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
                cellStyleCurrencyBigThinLeftBotRiArtiklDodatno.TopBorderColor = KreirajBoju(_work, bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja)
            End If

            'CELIJA FORMAT- Zaglavlje  
            Dim cellStyleCurrencyBigThinLeftBotRiNaslov As ICellStyle = _work.CreateCellStyle
            ' Centred title style. Its colour comes from the extra-text colour setting, not the
            ' content colour.
            cellStyleCurrencyBigThinLeftBotRiNaslov.SetFont(KreirajFont(_work, bPredlozakPonuda.PonudaFontNaslov, bPredlozakPonuda.PonudaFontDodatnoBoja))
            cellStyleCurrencyBigThinLeftBotRiNaslov.Alignment = HorizontalAlignment.Center

            'CELIJA FORMAT- Zaglavlje- datum  
            Dim cellStyleCurrencyBigThinLeftBotRiNaslovDatum As ICellStyle = _work.CreateCellStyle
            cellStyleCurrencyBigThinLeftBotRiNaslovDatum.CloneStyleFrom(cellStyleCurrencyBigThinLeftBotRiNaslov)
            ' In Excel format codes, mm between dd and yyyy means month, so the date shows as
            ' day.month.year.
            cellStyleCurrencyBigThinLeftBotRiNaslovDatum.DataFormat = df.GetFormat("dd.mm.yyyy")
            cellStyleCurrencyBigThinLeftBotRiNaslovDatum.Alignment = HorizontalAlignment.Left

            'CELIJA FORMAT- Zaglavlje, sve bez centrirano
            Dim cellStyleCurrencyBigThinLeftBotRiNaslovCenter As ICellStyle = _work.CreateCellStyle
            ' Left-aligned copy of the title font, used for the partner data and the date label.
            cellStyleCurrencyBigThinLeftBotRiNaslovCenter.CloneStyleFrom(cellStyleCurrencyBigThinLeftBotRiNaslov)
            cellStyleCurrencyBigThinLeftBotRiNaslovCenter.Alignment = HorizontalAlignment.Left
        ' Each offer gets its own sheet. Because the styles above are shared, the number of cell
        ' styles in the workbook does not grow with the number of offers.
        For Each dr As DataRow In drovi
            ' Base currency id valid at the offer date, used only to spell the total in words.
            Dim _OsnovnaValuta As Integer = kGlavna.DajParametarOsnovneValute("Id", CDate(dr("Datum")))
            mergeLista.Clear()
            'lista naziva mergiranih kolona za svaki artikl.
            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                ' Broj 7 gives 007, a slash and the four-digit year. The format 00# pads to at
                ' least three digits and leaves longer numbers whole, so 1234 stays 1234.
                Case NumColNum.Broj_Godina
                    DokumentBroj = Format(dr("Broj"), "00#") + "/" + Format(dr("Datum"), "yyyy")
                ' Four-digit year, a hyphen, the two-digit month and then the padded number with
                ' no separator, so Broj 7 puts 007 directly after the month.
                Case NumColNum.Godina_Mjesec_Broj
                    DokumentBroj = Format(dr("Datum"), "yyyy") + "-" + Format(dr("Datum"), "MM") + Format(dr("Broj"), "00#")
                Case NumColNum.CustomString
                    ' An empty custom pattern falls back to the Broj_Godina form.
                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                        Dim CustomBroj As String = bOpcijeTvrtka.NumeriranjeCustomString
                        ' Each placeholder includes its angle brackets, so <G> cannot match inside
                        ' <GG> and the order of these replacements does not matter. The % prefix
                        ' lets a single-letter pattern act as a custom format, so <G>, <M> and <D>
                        ' give the year, month and day without leading zeros.
                        CustomBroj = CustomBroj.Replace("<G>", Format(dr("Datum"), "%y"))
                        CustomBroj = CustomBroj.Replace("<GG>", Format(dr("Datum"), "yy"))
                        CustomBroj = CustomBroj.Replace("<GGG>", Format(dr("Datum"), "yyy"))
                        CustomBroj = CustomBroj.Replace("<GGGG>", Format(dr("Datum"), "yyyy"))

                        CustomBroj = CustomBroj.Replace("<M>", Format(dr("Datum"), "%M"))
                        CustomBroj = CustomBroj.Replace("<MM>", Format(dr("Datum"), "MM"))
                        ' MMM and MMMM, like ddd and dddd below, give abbreviated and full month
                        ' and day names in the current culture.
                        CustomBroj = CustomBroj.Replace("<MMM>", Format(dr("Datum"), "MMM"))
                        CustomBroj = CustomBroj.Replace("<MMMM>", Format(dr("Datum"), "MMMM"))

                        CustomBroj = CustomBroj.Replace("<D>", Format(dr("Datum"), "%d"))
                        CustomBroj = CustomBroj.Replace("<DD>", Format(dr("Datum"), "dd"))
                        CustomBroj = CustomBroj.Replace("<DDD>", Format(dr("Datum"), "ddd"))
                        CustomBroj = CustomBroj.Replace("<DDDD>", Format(dr("Datum"), "dddd"))

                        ' Plain number with no padding.
                        CustomBroj = CustomBroj.Replace("<B>", dr("Broj").ToString)

                        ' This handles placeholders of two or more B's, padded to that many
                        ' digits. For example, i = 2 gives "<BBB>" with format "00#", and i = 3
                        ' gives "<BBBB>" with "000#", so Broj 7 becomes "007" or "0007". "<B>" was
                        ' already replaced above with the plain number.
                        For i As Integer = 1 To CustomBroj.Length - 1
                            ' The For bound is evaluated once, from the pattern length before the
                            ' loop. A placeholder with n B's is n + 2 characters long, so every
                            ' placeholder that fits in the pattern is reached.
                            Dim zamjenski As String = "<"
                            For j As Integer = 0 To i
                                zamjenski += "B"
                            Next
                            zamjenski += ">"
                            Dim formatBroja As String = String.Empty
                            For j As Integer = 0 To i - 1
                                formatBroja += "0"
                            Next
                            formatBroja += "#"
                            ' Each pass replaces every occurrence of that width; a width with no
                            ' match leaves the string unchanged.
                            CustomBroj = CustomBroj.Replace(zamjenski, Format(dr("Broj"), formatBroja))
                        Next

                        ' A null BrojDodatno removes <DODATNO> rather than leaving the placeholder
                        ' in the number.
                        If Not dr("BrojDodatno").Equals(DBNull.Value) Then
                            CustomBroj = CustomBroj.Replace("<DODATNO>", dr("BrojDodatno").ToString)
                        Else
                            CustomBroj = CustomBroj.Replace("<DODATNO>", String.Empty)
                        End If

                        DokumentBroj = CustomBroj
                    Else
                        DokumentBroj = Format(dr("Broj"), "00#") + "/" + Format(dr("Datum"), "yyyy")
                    End If
            End Select

            'dodano jer se naslov ne prenosi preko stranog jezika
            txtPonuda = String.Empty
            ' Base language uses the template heading, or the fixed PONUDA br. prefix when the
            ' heading is empty; any other language uses the translated prefix. The number is
            ' appended directly, so a custom heading must carry its own trailing space.
            If _PrintajOsnovniJezik Then
                If bPredlozakPonuda.NaslovPonuda.Length = 0 Then
                    txtPonuda = "PONUDA br. " + DokumentBroj
                Else
                    txtPonuda = bPredlozakPonuda.NaslovPonuda + DokumentBroj
                End If
            Else
                txtPonuda = bTrenutniJezik.BrojPonude + DokumentBroj
            End If


            ' Slashes and backslashes are swapped for underscores because Excel sheet names may
            ' not contain them. The id is appended so that two offers with the same number still
            ' get distinct sheet names. The name is then cut to 30 characters, taken from the
            ' number, so the id is kept.
            Dim strime As String = DokumentBroj.Replace("/", "_").Replace("\", "_") + " (id" + dr("ID").ToString + ")"
            Dim strSufiks As String = " (id" + dr("ID").ToString + ")"
            ' With ID 123 the suffix " (id123)" is 8 characters, so a longer name keeps the first
            ' 22 characters of the number followed by the suffix, exactly 30 in total.
            If strime.Length > 30 Then strime = strime.Substring(0, Math.Max(0, 30 - strSufiks.Length)) + strSufiks
            Dim _sheet = _work.CreateSheet(strime)


            Dim _bR, _col As Integer
            ' Rows 0 and 1 stay empty; the partner block starts on row 2.
            _bR = 2

            _col = 0
            ' The partner column moves right by one for a visible ordinal column, and by one more
            ' when the code column is visible and shown before the name.
            If bPredlozakPonuda.ArtikliKolonaVidljiva("RedniBroj") Then
                _col = _col + 1
            End If
            If bPredlozakPonuda.PonudaRedosljedNazivSifra = NazivSifra.ŠifraNaziv And bPredlozakPonuda.ArtikliKolonaVidljiva("Sifra") Then
                _col = _col + 1
            End If

            Dim _row = _sheet.CreateRow(_bR)
            ' The cell is created even for an empty partner name; only its value and style are
            ' conditional.
            Dim _cell = _row.CreateCell(_col)

            'dodano iz PDFa predložak
            If dr("Partner").ToString.Length > 0 Then
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.SetCellValue(dr("Partner").ToString)
                _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
            End If

            _cell = _row.CreateCell(_col + 1)
            _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
            _cell.SetCellValue("Datum ponude :")
            _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
            ' The date label spans two columns, and the date itself spans from _col + 3 to the
            ' last visible column.
            mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, _col + 1, _col + 2))

            _cell = _row.CreateCell(_col + 3)
            _cell.SetCellValue(CDate(dr("Datum")))
            _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovDatum
            mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, _col + 3, brojVidljivihKolona - 1))

            _bR += 1
            ' Each header line creates its row even when the value is empty, so address, place, id
            ' and tax number always sit on rows 3 to 6.
            _row = _sheet.CreateRow(_bR)
            If dr("Adresa").ToString.Length > 0 Then
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.SetCellValue(dr("Adresa").ToString)
                _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
            End If

            _bR += 1
            _row = _sheet.CreateRow(_bR)
            If dr("Mjesto").ToString.Length > 0 Then
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                ' With a country present the line reads country, comma, place; a null or empty
                ' country is left out.
                If Not IsDBNull(dr("Drzava")) AndAlso dr("Drzava").ToString.Length > 0 Then
                    _cell.SetCellValue(dr("Drzava").ToString & ", " & dr("Mjesto").ToString)
                Else
                    _cell.SetCellValue(dr("Mjesto").ToString)
                End If
                _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
            End If

            _bR += 1
            _row = _sheet.CreateRow(_bR)
            ' PartnerIspisMBOIB 0 prints the registration number with a fixed MB label; any other
            ' value prints the OIB with the translated label.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If dr("Maticni").ToString.Length > 0 Then
                    _cell = _row.CreateCell(_col)
                    _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                    _cell.SetCellValue("MB : " & dr("Maticni").ToString)
                    _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
                End If
            Else
                If dr("OIB").ToString.Length > 0 Then
                    _cell = _row.CreateCell(_col)
                    _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                    _cell.SetCellValue(bTrenutniJezik.OIB_TEXT + dr("OIB").ToString)
                    _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
                End If
            End If

            'PDV ID + Dodatno
            Dim _slDodatno As Boolean = False
            _bR += 1
            _row = _sheet.CreateRow(_bR)
            ' Only one of tax number or Dodatno goes in this row, and the tax number wins when
            ' both apply. _slDodatno records that Dodatno was already written.
            If bPredlozakPonuda.PrimateljPDVID AndAlso dr("PorezniBroj").ToString.Length > 0 Then
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.SetCellValue(bTrenutniJezik.PDV_ID + dr("PorezniBroj").ToString)
                _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
            ElseIf bOpcijeTvrtka.PartnerIspisDodatno AndAlso dr("Dodatno").ToString.Length > 0 Then
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.SetCellValue(dr("Dodatno").ToString)
                _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter
                _slDodatno = True
            End If

            _bR += 1
            _row = _sheet.CreateRow(_bR)
            ' Dodatno gets its own row here only when it was not written above, so it never
            ' appears twice. _bR then moves one row further.
            If Not _slDodatno AndAlso bOpcijeTvrtka.PartnerIspisDodatno Then
                If dr("Dodatno").ToString.Length > 0 Then
                    _cell = _row.CreateCell(_col)
                    _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                    _cell.SetCellValue(dr("Dodatno").ToString)
                    _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter

                    _bR += 1
                End If
            End If
            _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslovCenter

            ''dodao  TITLE VELIKIM SLOVIMA
            _bR = _bR + 2
            ' A blank row separates the partner block from the title, which is merged across all
            ' visible columns.
            _row = _sheet.CreateRow(_bR)

            'dodano iz PDFa
            _cell = _row.CreateCell(0)
            _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
            _cell.SetCellValue(txtPonuda)
            'dodao boldanje, 19.1.2012
            _cell.CellStyle = cellStyleCurrencyBigThinLeftBotRiNaslov
            mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 0, brojVidljivihKolona - 1))

            _bR += 2
            _row = _sheet.CreateRow(_bR)

            ' Intro text is built by DokumentDajKomentar from the template, the offer row and its
            ' number, then merged across the full width.
            If bPredlozakPonuda.PonudaTekstPrijeArtikala.Length > 0 Then
                _row = _sheet.CreateRow(_bR)
                _cell = _row.CreateCell(0)

                Dim txtt As String = kGlavna.DokumentDajKomentar(bPredlozakPonuda.PonudaTekstPrijeArtikala, dr, DokumentBroj, ArtikalDodatnoParent.Ponuda)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.SetCellValue(txtt)

                _cell.CellStyle = cellStyleCurrency
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 0, brojVidljivihKolona - 1))
                _bR += 1
            End If

            'ARTIKLI
            Dim _drArtikli() As DataRow = _TablicaArtikli.Select("IDFakture = " & dr("ID").ToString, "rbr")

            ' Items for this offer, ordered by rbr, are written by RedosljedKolonaPisiExcel
            ' starting at _bR. It uses the template column order, the styles above and the shared
            ' mergeLista.
            _row = _sheet.CreateRow(_bR)

            Dim ArtikliFillUkupno As Single = bPredlozakPonuda.KoloneFillUkupno
            ' A False result throws, which ends the whole export before anything is written to
            ' disk.
            If RedosljedKolonaPisiExcel(bPredlozakPonuda.RedosljedKolona, _sheet, _row, _cell, _col, cellStyleCurrencyBigThinLeftBot, cellStyleCurrencyBigThinLeftBotRi,
                                             cellStyleCurrency, AccountingStyle, AccountingStyleTotal, cellStyleCurrencyBigThinLeftBotRiArtiklDodatno, mergeLista,
                                             ArtikliFillUkupno, bPredlozakPonuda.PonudaArtikliDodatno, brojVidljivihKolona, _drArtikli, _bR) = False Then
                Throw New Exception("Ispis kolona nije uspio !")
            End If

            'dodao vidljivost, 06.08.2008.
            _col = 0

            _row = _sheet.CreateRow(_bR)

            ' uKolonu records that the bordered first totals line is already written. Later lines
            ' then use borderless styles, so the thin separator appears only once, above the first
            ' line.
            Dim uKolonu As Boolean = False


            ' Three layouts. With any rabat column: amount before rabat, rabat total and, if a
            ' popust column is visible, the popust total. With only popust columns: amount and
            ' popust total. With neither, nothing is written here. Labels are merged from column 1
            ' to brojVidljivihKolona - 3, and values over the last two columns.
            If bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Or
           bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") Or bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") Then

                _col = 0
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDblThin
                uKolonu = True

                _col = 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDblThin
                _cell.SetCellValue(bTrenutniJezik.IznosIznos)

                ' Empty cells across the label span carry the bordered style, so the top line runs
                ' across the whole merged range and not just its first cell.
                For index = 2 To brojVidljivihKolona - 3
                    _cell = _row.CreateCell(index)
                    _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                    _cell.CellStyle = cellStyleCurrencyBoldDblThin
                Next
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

                'fixt-font iznos ukupno
                _col = brojVidljivihKolona - 2

                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                _cell.CellStyle = cellStyleCurrencyBoldDbl6Thin
                ' NPOI takes numeric values as Double. CDec throws on a null amount, which ends
                ' the export.
                _cell.SetCellValue(Convert.ToDouble(CDec(dr("IznosPlusRabat"))))
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

                _bR += 1
                _col = 0
                _row = _sheet.CreateRow(_bR)  'bon3 = Iznos orginalni

                _col = 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDbl
                _cell.SetCellValue(bTrenutniJezik.RabatUkupno)
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

                _col = brojVidljivihKolona - 2
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                _cell.CellStyle = cellStyleCurrencyBoldDbl6
                _cell.SetCellValue(Convert.ToDouble(CDec(dr("Rabat"))))
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

                _bR += 1
                ' The popust line is added only when a popust column is visible.
                If bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") Then  'ne printaj, ako nemaja niti jednu od popust kolona

                    _col = 0
                    _row = _sheet.CreateRow(_bR)  'bon3=StornoIznos

                    If bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") Then
                        _col = 1
                        _cell = _row.CreateCell(_col)
                        _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                        _cell.CellStyle = cellStyleCurrencyBoldDbl
                        _cell.SetCellValue(bTrenutniJezik.PopustUkupno)
                        mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

                        _col = brojVidljivihKolona - 2
                        _cell = _row.CreateCell(_col)
                        _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        _cell.CellStyle = cellStyleCurrencyBoldDbl6
                        _cell.SetCellValue(Convert.ToDouble(CDec(dr("Popust"))))
                        mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

                        _bR += 1
                    End If
                End If

            ElseIf bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") Then
                ' Only popust columns are visible: same first line as the rabat branch, followed
                ' by the popust total instead of the rabat total.
                _col = 0
                _row = _sheet.CreateRow(_bR)  'bon3=StornoIznos

                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDblThin
                uKolonu = True

                _col = 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDblThin
                _cell.SetCellValue(bTrenutniJezik.IznosIznos)

                For index = 2 To brojVidljivihKolona - 3
                    _cell = _row.CreateCell(index)
                    _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                    _cell.CellStyle = cellStyleCurrencyBoldDblThin
                Next
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

                _col = brojVidljivihKolona - 2
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                _cell.CellStyle = cellStyleCurrencyBoldDbl6Thin
                _cell.SetCellValue(Convert.ToDouble(CDec(dr("IznosPlusRabat"))))

                ' Here the last column also gets a bordered cell, so the line spans both value
                ' columns.
                _col = brojVidljivihKolona - 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDblThin
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

                _bR += 1
                _col = 0
                _row = _sheet.CreateRow(_bR)  'bon3 = Iznos orginalni

                _col = 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDbl
                _cell.SetCellValue(bTrenutniJezik.PopustUkupno)
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

                _col = brojVidljivihKolona - 2
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                _cell.CellStyle = cellStyleCurrencyBoldDbl6
                _cell.SetCellValue(Convert.ToDouble(CDec(dr("Popust"))))
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

                _bR += 1
            End If

            ' Non-retail offers show the amount and the tax before the grand total. If no discount
            ' line came first, this line carries the border, and uKolonu is then set so the
            ' following lines do not.
            If bPredlozakPonuda.PonudeIspisMaloprodaja = False Then
                _col = 0
                _row = _sheet.CreateRow(_bR)

                If Not uKolonu Then
                    _cell = _row.CreateCell(_col)
                    _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                    _cell.CellStyle = cellStyleCurrencyBoldDblThin
                End If

                _col = 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                If uKolonu Then
                    _cell.CellStyle = cellStyleCurrencyBoldDbl
                Else
                    _cell.CellStyle = cellStyleCurrencyBoldDblThin
                End If
                _cell.SetCellValue(bTrenutniJezik.IznosUkupno)
                If Not uKolonu Then
                    For index = 2 To brojVidljivihKolona - 3
                        _cell = _row.CreateCell(index)
                        _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                        _cell.CellStyle = cellStyleCurrencyBoldDblThin
                    Next
                End If
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

                _col = brojVidljivihKolona - 2

                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                If uKolonu Then
                    _cell.CellStyle = cellStyleCurrencyBoldDbl6
                Else
                    _cell.CellStyle = cellStyleCurrencyBoldDbl6Thin
                End If
                ' Iznos here, and Pdv on the next row, both come from the offer row.
                _cell.SetCellValue(Convert.ToDouble(CDec(dr("Iznos"))))

                _col = brojVidljivihKolona - 1
                _cell = _row.CreateCell(_col)
                If uKolonu Then
                    _cell.CellStyle = cellStyleCurrencyBoldDbl6
                Else
                    _cell.CellStyle = cellStyleCurrencyBoldDbl6Thin
                End If
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

                uKolonu = True

                _bR += 1
                _row = _sheet.CreateRow(_bR)  'ukupnoPDV original

                _col = 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDbl
                _cell.SetCellValue(bTrenutniJezik.PorezUkupno)
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

                _col = brojVidljivihKolona - 2

                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                _cell.CellStyle = cellStyleCurrencyBoldDbl6
                _cell.SetCellValue(Convert.ToDouble(CDec(dr("Pdv"))))
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

                _bR += 1
            End If

            ' The document total always prints. It takes the border only when nothing came before
            ' it, that is, a retail offer with no discount columns visible.
            _col = 1
            _row = _sheet.CreateRow(_bR)  'ukupnoPDV original

            _cell = _row.CreateCell(_col)
            _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
            If uKolonu Then
                _cell.CellStyle = cellStyleCurrencyBoldDbl
            Else
                _cell.CellStyle = cellStyleCurrencyBoldDblThin
            End If
            _cell.SetCellValue(bTrenutniJezik.DokumentUkupno)
            If Not uKolonu Then
                For index = 2 To brojVidljivihKolona - 3
                    _cell = _row.CreateCell(index)
                    _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                    _cell.CellStyle = cellStyleCurrencyBoldDblThin
                Next
            End If
            mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 1, brojVidljivihKolona - 3))

            _col = brojVidljivihKolona - 2
            _cell = _row.CreateCell(_col)
            _cell.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
            If uKolonu Then
                _cell.CellStyle = cellStyleCurrencyBoldDbl6
            Else
                _cell.CellStyle = cellStyleCurrencyBoldDbl6Thin
            End If
            ' Ukupno is also the value spelled out in words below.
            _cell.SetCellValue(Convert.ToDouble(CDec(dr("Ukupno"))))
            If Not uKolonu Then
                _col = brojVidljivihKolona - 1
                _cell = _row.CreateCell(_col)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.CellStyle = cellStyleCurrencyBoldDblThin
            End If
            mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, brojVidljivihKolona - 2, brojVidljivihKolona - 1))

            ' Leaves one blank row after the total whether or not the words line follows.
            _bR += 2  'u erroru kad je odabrao da nema slovima  / 27.2.2013.

            'Ispis slovima 
            If bPredlozakPonuda.PonudaIspisSlovima Then
                ' The total is spelled by KuneString in the base currency of the offer date and
                ' merged across the full width. Two rows are then advanced so a blank row follows.
                _col = 0
                _row = _sheet.CreateRow(_bR)

                _cell = _row.CreateCell(_col)
                _cell.CellStyle = cellStyleCurrencySlovima
                _cell.SetCellValue("slovima : " + KuneString(CDec(dr("Ukupno")), _OsnovnaValuta))
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 0, brojVidljivihKolona - 1))

                _bR += 2
            End If
            'PORESKA Rekap.
            If bPredlozakPonuda.IspisRekapitulacijaPorezaPonude Then
                ' Tax recap rows for this offer, in table order; nothing is written, not even the
                ' header, when there are none. Each row gives the tax name, its base and its
                ' amount in the unit price format.
                Dim _drPor() As DataRow = _TablicaPorezi.Select("IDFakture = " & dr("ID").ToString)
                If _drPor.Length > 0 Then
                    _col = 0
                    _row = _sheet.CreateRow(_bR)

                    _cell = _row.CreateCell(_col)
                    _cell.CellStyle = cellStyleCurrencyBigThinLeftBot
                    _cell.SetCellValue("Porez")

                    _col = _col + 1
                    _cell = _row.CreateCell(_col)
                    _cell.CellStyle = cellStyleCurrencyBigThinLeftBot
                    _cell.SetCellValue("Osnovica")

                    _col = _col + 1
                    _cell = _row.CreateCell(_col)
                    _cell.CellStyle = cellStyleCurrencyBigThinLeftBot
                    _cell.SetCellValue("Iznos")

                    _bR += 1
                    For i = 0 To _drPor.Length - 1
                        Dim _drP As DataRow = _drPor(i)
                        _col = 0
                        _row = _sheet.CreateRow(_bR)

                        _cell = _row.CreateCell(_col)
                        _cell.CellStyle = cellStyleCurrency
                        _cell.SetCellValue(_drP("Naziv").ToString)

                        _col = _col + 1
                        _cell = _row.CreateCell(_col)
                        _cell.CellStyle = AccountingStyle
                        _cell.SetCellValue(Convert.ToDouble(CDec(_drP("Osnovica"))))

                        _col = _col + 1
                        _cell = _row.CreateCell(_col)
                        _cell.CellStyle = AccountingStyle
                        _cell.SetCellValue(Convert.ToDouble(CDec(_drP("Porez"))))

                        _bR += 1
                    Next
                End If
            End If


            ' Closing text from the template, expanded the same way as the intro. After a tax
            ' recap, the first three cells use the bordered base style so a line runs above the
            ' text; otherwise the borderless style is used.
            If bPredlozakPonuda.PonudaTXTDodatni.Length > 0 Then
                _row = _sheet.CreateRow(_bR)
                _cell = _row.CreateCell(0)
                Dim txtt As String = kGlavna.DokumentDajKomentar(bPredlozakPonuda.PonudaTXTDodatni, dr, DokumentBroj, ArtikalDodatnoParent.Ponuda)
                _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                _cell.SetCellValue(txtt)
                If bPredlozakPonuda.IspisRekapitulacijaPorezaPonude Then
                    _cell.CellStyle = cellStyleCurrency
                    For i = 1 To 2
                        _cell = _row.CreateCell(i)
                        _cell.SetCellType(NPOI.SS.UserModel.CellType.String)
                        _cell.CellStyle = cellStyleCurrency
                    Next
                Else
                    _cell.CellStyle = cellStyleCurrencySlovima
                End If
                mergeLista.Add(New NPOI.SS.Util.CellRangeAddress(_bR, _bR, 0, brojVidljivihKolona - 1))
                _bR += 1
            End If

            ' Merges are applied only after all cells are written. Each is added on its own, so a
            ' range NPOI rejects is skipped without affecting the rest.
            For i As Integer = 0 To mergeLista.Count - 1
                Try
                    _sheet.AddMergedRegion(mergeLista(i))
                Catch ex As Exception
                End Try
            Next

            _col = 0
        Next

        Dim nekiStream As System.IO.FileStream = Nothing
        ' The workbook is HSSF, so the output is the binary .xls format whatever extension
        ' strFileName has. FileMode.Create overwrites an existing file. A write error is shown in
        ' a message box and the method returns False.
        If Not JeHtml Then
            Try
                nekiStream = New System.IO.FileStream(strFileName, IO.FileMode.Create)
                _work.Write(nekiStream)
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                ' Closing in Finally releases the file handle on both success and failure.
                If nekiStream IsNot Nothing Then nekiStream.Close()
            End Try
        Else

            ' Converts the in-memory workbook with row numbers but without column letters,
            ' including hidden rows and columns. The resulting document is saved to strFileName,
            ' and errors on this path are not caught.
            Dim converter = New ExcelToHtmlConverter() With {
                .OutputColumnHeaders = False,
                .OutputHiddenColumns = True,
                .OutputHiddenRows = True,
                .OutputLeadingSpacesAsNonBreaking = False,
                .OutputRowNumbers = True,
                .UseDivsToSpan = True
            }

            converter.ProcessWorkbook(_work)
            converter.Document.Save(strFileName)

        End If


        ' Reached after either output path completes.
        Return True
    End Function

End Class
