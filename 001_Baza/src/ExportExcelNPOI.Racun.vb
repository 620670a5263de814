' Builds one .xls workbook with one sheet per invoice row and saves it to strFileName, either as
' the binary workbook or, when JeHtml is set, as HTML converted from that workbook. All cell
' styles and number formats are created once before the loop and shared by every sheet. For each
' invoice the code works out the printed number, writes a header block, hands the article rows to
' RedosljedKolonaPisiExcel, and then adds totals, the JIR and ZKI codes, the amount in words, a
' tax recap and closing text. Merge ranges are collected in Mergedlist while cells are written and
' are applied only after the sheet's last row. Option Compare Text makes string comparisons in
' this file ignore case, including the "<>" test against the dashed JIR placeholder.
Option Compare Text

Imports System.IO
Imports Tipovi.Class1
Imports NPOI.SS
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.Util
Imports NPOI.HPSF
Imports System.Drawing.Font
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.Converter
Imports NPOI.HSSF.Util

Partial Public Class ExportExcelNPOI
    ''' <summary>
    ''' _Tablica has one row per invoice. _TablicaArtikli and _TablicaPorezi are filtered by
    ''' matching their IDFakture column to that row's ID. The method returns False only when writing
    ''' the .xls file fails. An exception raised while sheets are being built, such as the one
    ''' thrown when the column writer fails, leaves the method before any file is written.
    ''' </summary>
    Public Function ExcelIzvozRacun(ByVal strFileName As String, ByVal _Tablica As DataTable, ByVal _TablicaArtikli As DataTable, ByVal _TablicaPorezi As DataTable, ByVal _PrintajOsnovniJezik As Boolean, ByVal _PrintajOsnovnuValutu As Boolean, ByVal JeFiskalizacija As Boolean, Optional JeHtml As Boolean = False) As Boolean
        ' Recomputed for every invoice. It feeds the sheet name and the title line, and it is
        ' passed to DokumentDajKomentar as the printed number.
        Dim xBrojFakture As String
        ' Records whether the decimal point has been added yet, so the point appears once before
        ' the first decimal zero and never again.
        Dim xFormatNumberDodatno As Boolean
        ' Kreirajte workbook i popunitit popis
        Dim workbook As HSSFWorkbook = New HSSFWorkbook()

        ' These document properties are stored with the .xls file rather than on any sheet. The
        ' company name comes from the company options.
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        workbook.DocumentSummaryInformation = dsi

        ' Kreirajte si summary list.
        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        ' Author and title are the same fixed strings for every export, whatever invoices the
        ' workbook contains.
        si.Author = "InFarkturiranje"
        si.Title = "Račun"
        workbook.SummaryInformation = si

        ' Every full-width merge ends at xColumnCount - 1, and the totals amounts occupy the last
        ' two columns. For example, with 8 visible columns the amounts are merged over columns 6
        ' and 7.
        Dim xColumnCount As Integer = bPredlozakFaktura.BrojVidljivihKolona

        ' Called once before any sheet is built, so every invoice in this export reads the label
        ' texts of bTrenutniJezik (NacinPlacanja, OIB_TEXT, IznosUkupno and the rest) from the
        ' same state.
        bTrenutniJezik.UcitajOsnovni()

        ' Holds the merge ranges of the current sheet only. It is cleared at the start of each
        ' invoice, and its contents are applied once that sheet is complete.
        Dim Mergedlist As New List(Of CellRangeAddress)

        ' Receives the article rows of the current invoice, sorted by rbr, just before they are
        ' handed to the column writer.
        Dim arrArtikli() As DataRow


            Dim xCell As ICell
            Dim xColumnIndex As Integer
            Dim xRowIndex As Integer

            ' Format strings are registered with the workbook through this object. GetFormat
            ' returns the index to use, and asking for a string that is already known gives back
            ' its existing index.
            Dim formatNum As IDataFormat = workbook.CreateDataFormat()

            ' define options for cell containing artikal data
            Dim styleArtikalContent As ICellStyle = workbook.CreateCellStyle()
            ' This is the base content style: the template's content font and colour. Styles
            ' cloned from it below inherit the font, the wrapping and the optional top border.
            styleArtikalContent.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontM, bPredlozakFaktura.FakturaBojaContent))

            ' When article borders are enabled, a thin top line in the template's article colour
            ' separates article rows.
            If bPredlozakFaktura.FakturaGraniceArtikli Then
                styleArtikalContent.BorderTop = BorderStyle.Thin
                styleArtikalContent.TopBorderColor = KreirajBoju(workbook, bPredlozakFaktura.IspisFakturaBojaArtikli)
            End If

            ' Long text wraps inside its own cell instead of running into the next columns.
            styleArtikalContent.WrapText = True


            ' This is the same look with the top border removed. It is used for the amount in
            ' words and for the closing text when no tax recap is shown.
            Dim styleArtikalContentBezBorder As ICellStyle = workbook.CreateCellStyle()

            ' CloneStyleFrom copies every property of the source style, so it has to run before
            ' the overrides that follow. Run the other way round, it would wipe them.
            styleArtikalContentBezBorder.CloneStyleFrom(styleArtikalContent)
            styleArtikalContentBezBorder.BorderTop = BorderStyle.None

            Dim styleCijenaContent As ICellStyle = workbook.CreateCellStyle()

            styleCijenaContent.CloneStyleFrom(styleArtikalContent)
            styleCijenaContent.Alignment = HorizontalAlignment.Right

            Dim styleCijenaContentWRAP As ICellStyle = workbook.CreateCellStyle()

            styleCijenaContentWRAP.CloneStyleFrom(styleArtikalContent)
            styleCijenaContentWRAP.WrapText = True

            Dim xFormatPrikaza As String
            xFormatNumberDodatno = False

            ' The loop runs once per decimal place in FakturaCijenaDecimala. With 2 it produces
            ' "###,###,##0.00". With 0 the loop body never runs, so the pattern keeps no decimal
            ' point at all.
            xFormatPrikaza = "###,###,##0"
            For i As Integer = 1 To bOpcijeTvrtka.FakturaCijenaDecimala
                If Not xFormatNumberDodatno Then
                    xFormatPrikaza = xFormatPrikaza & "."
                    xFormatNumberDodatno = True
                End If
                xFormatPrikaza = xFormatPrikaza & "0"
            Next
            styleCijenaContent.DataFormat = formatNum.GetFormat(xFormatPrikaza)

            ' styleNumberFormat is also cloned from the content style and right-aligned. It
            ' receives the pattern built again just below, which comes out the same as the price
            ' pattern because both use FakturaCijenaDecimala.
            Dim styleNumberFormat As ICellStyle = workbook.CreateCellStyle()

            styleNumberFormat.CloneStyleFrom(styleArtikalContent)
            styleNumberFormat.Alignment = HorizontalAlignment.Right


            xFormatNumberDodatno = False

            xFormatPrikaza = "###,###,##0"
            For i As Integer = 1 To bOpcijeTvrtka.FakturaCijenaDecimala
                If Not xFormatNumberDodatno Then
                    xFormatPrikaza = xFormatPrikaza & "."
                    xFormatNumberDodatno = True
                End If
                xFormatPrikaza = xFormatPrikaza & "0"
            Next

            styleNumberFormat.DataFormat = formatNum.GetFormat(xFormatPrikaza)


            'define options for cell containing ukupno 
            Dim styleUkupnoContent As ICellStyle = workbook.CreateCellStyle()
            ' styleUkupnoContentNoBorder keeps the family and size of the content font and is bold
            ' only when FakturaUkupnoBold is set. It is the plain style for totals labels after
            ' the first totals row.
            Dim styleUkupnoContentNoBorder As ICellStyle = workbook.CreateCellStyle()

            If bPredlozakFaktura.FakturaUkupnoBold Then
                styleUkupnoContentNoBorder.SetFont(KreirajFont(workbook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, System.Drawing.FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))
            Else
                styleUkupnoContentNoBorder.SetFont(KreirajFont(workbook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, System.Drawing.FontStyle.Regular), bPredlozakFaktura.FakturaBojaContent))
            End If
            styleUkupnoContentNoBorder.Alignment = HorizontalAlignment.Right
            ' This top-bordered copy is used for the first totals row. Its line closes off the
            ' article table above.
            Dim styleUkupnoContentNoBorderTop As ICellStyle = workbook.CreateCellStyle()
            styleUkupnoContentNoBorderTop.CloneStyleFrom(styleUkupnoContentNoBorder)
            styleUkupnoContentNoBorderTop.BorderTop = BorderStyle.Thin

            Dim styleCijenaUkupnoContent As ICellStyle = workbook.CreateCellStyle()

            styleCijenaUkupnoContent.CloneStyleFrom(styleUkupnoContentNoBorder)
            styleCijenaUkupnoContent.Alignment = HorizontalAlignment.Right

            ' The totals amounts reuse the pattern most recently built, so they show as many
            ' decimals as the prices.
            styleCijenaUkupnoContent.DataFormat = formatNum.GetFormat(xFormatPrikaza)

            styleUkupnoContent.SetFont(KreirajFont(workbook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, System.Drawing.FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))

            ' A bold amount style with a top border, for the amount cell in the first totals row.
            ' The copy inherits FakturaUkupnoBold from the plain totals style.
            Dim styleCijenaUkupnoContentBold As ICellStyle = workbook.CreateCellStyle()
            styleCijenaUkupnoContentBold.CloneStyleFrom(styleCijenaUkupnoContent)
            styleCijenaUkupnoContentBold.BorderTop = BorderStyle.Thin

            Dim styleNapomenaSKontinuitetomArtikala As ICellStyle = workbook.CreateCellStyle()
            ' The JIR and ZKI notes use an 8-point font. It keeps the family and style of the
            ' content font.
            styleNapomenaSKontinuitetomArtikala.SetFont(KreirajFont(workbook, New System.Drawing.Font(bPredlozakFaktura.FakturaFontM.FontFamily, 8, bPredlozakFaktura.FakturaFontM.Style), bPredlozakFaktura.FakturaBojaContent))
            styleNapomenaSKontinuitetomArtikala.WrapText = True

            ' The bordered variant is used in the first totals row, so the top line runs unbroken
            ' under the JIR cell as well.
            Dim styleNapomenaSKontinuitetomArtikalaWithBorder As ICellStyle = workbook.CreateCellStyle()
            styleNapomenaSKontinuitetomArtikalaWithBorder.CloneStyleFrom(styleNapomenaSKontinuitetomArtikala)
            styleNapomenaSKontinuitetomArtikalaWithBorder.BorderTop = BorderStyle.Thin

            ' Bold with both a top and a bottom border. It heads the tax recap and is also passed
            ' to the column writer.
            Dim styleNacinPlacanjaContent As ICellStyle = workbook.CreateCellStyle()

            styleNacinPlacanjaContent.CloneStyleFrom(styleUkupnoContent)
            styleNacinPlacanjaContent.BorderBottom = BorderStyle.Thin
            styleNacinPlacanjaContent.BorderTop = BorderStyle.Thin


            ' A right-aligned copy of the bordered header style. It is only passed to the column
            ' writer.
            Dim styleTextContentVAT As ICellStyle = workbook.CreateCellStyle()
            styleTextContentVAT.CloneStyleFrom(styleNacinPlacanjaContent)
            styleTextContentVAT.Alignment = HorizontalAlignment.Right

            Dim styleDodatniPodaci As ICellStyle = workbook.CreateCellStyle()

            ' Extra article text has its own font and colour. It gets an optional separator line
            ' controlled by FakturaArtikliDodatnoCrta.
            styleDodatniPodaci.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontDodatno, bPredlozakFaktura.FakturaFontDodatnoBoja))
            styleDodatniPodaci.WrapText = True
            If bPredlozakFaktura.FakturaArtikliDodatnoCrta Then
                styleDodatniPodaci.BorderTop = BorderStyle.Thin
                styleDodatniPodaci.TopBorderColor = KreirajBoju(workbook, bPredlozakFaktura.FakturaArtikliDodatnoCrtaBoja)
            End If


            'define options for row containing customer/date/no data
            Dim styleDateTimeCell As ICellStyle = workbook.CreateCellStyle()
            ' The title font is centred. Besides its own use, this style is the basis of the
            ' header block and date styles.
            styleDateTimeCell.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontNaslov, bPredlozakFaktura.FakturaFontDodatnoBoja))
            styleDateTimeCell.Alignment = HorizontalAlignment.Center
            Dim styleDateTimeCellDateSatMinuta As ICellStyle = workbook.CreateCellStyle()
            styleDateTimeCellDateSatMinuta.CloneStyleFrom(styleDateTimeCell)

            styleDateTimeCellDateSatMinuta.Alignment = HorizontalAlignment.Left

            ' Only the invoice date can show hours and minutes, depending on the company option.
            If bOpcijeTvrtka.FakturaIspisSatMinuta Then
                styleDateTimeCellDateSatMinuta.DataFormat = formatNum.GetFormat("dd.mm.yyyy hh:mm")
            Else
                styleDateTimeCellDateSatMinuta.DataFormat = formatNum.GetFormat("dd.mm.yyyy")
            End If

            ' The due date and the delivery date always use the date-only format, left-aligned
            ' like the rest of the header.
            Dim styleDateCell As ICellStyle = workbook.CreateCellStyle()
            styleDateCell.CloneStyleFrom(styleDateTimeCell)

            styleDateCell.DataFormat = formatNum.GetFormat("dd.mm.yyyy")
            styleDateCell.Alignment = HorizontalAlignment.Left


            ' A left-aligned copy of the title style, used for every label and value in the header
            ' block.
            Dim styleTekstDesno As ICellStyle = workbook.CreateCellStyle()

            styleTekstDesno.CloneStyleFrom(styleDateTimeCell)
            styleTekstDesno.Alignment = HorizontalAlignment.Left


        ' An empty filter selects all invoice rows, sorted by Broj ascending. Each row becomes one
        ' sheet in that order.
        For Each rw As DataRow In _Tablica.Select("", "Broj")
            ' The currency id is looked up for this invoice's date. It is used only when the total
            ' is spelled out in words.
            Dim IDValute As Integer = kGlavna.DajParametarOsnovneValute("Id", CDate(rw("Datum")))

            Mergedlist.Clear()

            ' A non-empty fiscal number takes priority, but only when JeFiskalizacija is set.
            ' Otherwise the number is composed from the company options below.
            If JeFiskalizacija AndAlso rw("FiskalniBroj").ToString.Length > 0 Then
                xBrojFakture = rw("FiskalniBroj").ToString
            Else
                ' The fiscal form joins Broj, the premises name and the device number with
                ' slashes. kFakture.Sustav 0 selects the Veleprodaja settings and any other value
                ' the Maloprodaja ones.
                If bOpcijeTvrtka.FakturaIspisFiskal Then
                    If kFakture.Sustav = 0 Then
                        xBrojFakture = rw("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja
                    Else
                        xBrojFakture = rw("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja
                    End If
                Else
                    ' This choice applies only when neither fiscal rule applied. Case 0 pads Broj
                    ' to at least three digits and adds a slash and the four-digit year, so Broj 7
                    ' becomes "007/" followed by the year. Case 1 writes the year, a dash, the
                    ' two-digit month and then the padded number with no separator.
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0              ' 001/2009
                            xBrojFakture = Strings.Format(rw("Broj"), "00#") & "/" & Strings.Format(rw("Datum"), "yyyy")
                        Case 1              ' GodinaMjesecBroj
                            xBrojFakture = Strings.Format(rw("Datum"), "yyyy") & "-" & Strings.Format(rw("Datum"), "MM") & Strings.Format(rw("Broj"), "00#")
                        Case 2              ' po zadanom formatu
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim xBrojIzFormata As String = bOpcijeTvrtka.NumeriranjeCustomString

                                ' Tokens include their brackets, so "<G>" never matches inside
                                ' "<GG>" and the replacement order cannot collide. "%y" gives the
                                ' year of the century without a leading zero, "yyy" at least three
                                ' year digits, and MMM/MMMM and ddd/dddd give month and day names
                                ' in the current culture.
                                xBrojIzFormata = xBrojIzFormata.Replace("<G>", Strings.Format(rw("Datum"), "%y"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<GG>", Strings.Format(rw("Datum"), "yy"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<GGG>", Strings.Format(rw("Datum"), "yyy"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<GGGG>", Strings.Format(rw("Datum"), "yyyy"))

                                xBrojIzFormata = xBrojIzFormata.Replace("<M>", Strings.Format(rw("Datum"), "%M"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<MM>", Strings.Format(rw("Datum"), "MM"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<MMM>", Strings.Format(rw("Datum"), "MMM"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<MMMM>", Strings.Format(rw("Datum"), "MMMM"))

                                xBrojIzFormata = xBrojIzFormata.Replace("<D>", Strings.Format(rw("Datum"), "%d"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<DD>", Strings.Format(rw("Datum"), "dd"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<DDD>", Strings.Format(rw("Datum"), "ddd"))
                                xBrojIzFormata = xBrojIzFormata.Replace("<DDDD>", Strings.Format(rw("Datum"), "dddd"))

                                ' "<B>" inserts Broj as stored, without padding.
                                xBrojIzFormata = xBrojIzFormata.Replace("<B>", rw("Broj").ToString)

                                ' Each pass builds a token of i+1 B's and a format of i zeros
                                ' followed by "#", so a token with n B's pads Broj to n digits.
                                ' For example, "<BBBB>" with Broj 42 becomes "0042", and "<BB>"
                                ' with Broj 7 becomes "07".
                                For i As Integer = 1 To xBrojIzFormata.Length - 1
                                    Dim TekstHTML As String = "<"
                                    Dim strBroj As String = String.Empty
                                    For x As Integer = 0 To i
                                        TekstHTML = TekstHTML & "B"
                                    Next
                                    TekstHTML = TekstHTML & ">"
                                    For x As Integer = 0 To i - 1
                                        strBroj = strBroj & "0"
                                    Next
                                    strBroj = strBroj & "#"

                                    xBrojIzFormata = xBrojIzFormata.Replace(TekstHTML, Strings.Format(rw("Broj"), strBroj))
                                Next

                                ' "<DODATNO>" becomes the BrojDodatno column. When that column is
                                ' DBNull the token is removed, leaving nothing in its place.
                                If Not rw("BrojDodatno").Equals(DBNull.Value) Then
                                    xBrojIzFormata = xBrojIzFormata.Replace("<DODATNO>", rw("BrojDodatno").ToString)
                                Else
                                    xBrojIzFormata = xBrojIzFormata.Replace("<DODATNO>", String.Empty)
                                End If

                                xBrojFakture = xBrojIzFormata
                            Else
                                xBrojFakture = Strings.Format(rw("Broj"), "00#") & "/" & Strings.Format(rw("Datum"), "yyyy")
                            End If

                    End Select
                End If
            End If

            ' Kreirajte radni list
            Dim strTekstFakture As String = String.Empty
            ' jezična verzija samo ako je uključen osnovni jezik
            If _PrintajOsnovniJezik Then
                ' A custom title is prefixed directly to the number with nothing added between
                ' them, so any separating space has to be part of the template text. Sustav 0
                ' reads NaslovFaktura and any other value reads NaslovFakturaMalo.
                If kFakture.Sustav = 0 Then
                    If bPredlozakFaktura.NaslovFaktura.Length = 0 Then
                        strTekstFakture = "RAČUN br. " & xBrojFakture
                    Else
                        strTekstFakture = bPredlozakFaktura.NaslovFaktura & xBrojFakture
                    End If
                Else
                    If bPredlozakFaktura.NaslovFakturaMalo.Length = 0 Then
                        strTekstFakture = "RAČUN br. " & xBrojFakture
                    Else
                        strTekstFakture = bPredlozakFaktura.NaslovFakturaMalo & xBrojFakture
                    End If
                End If
            Else
                'pita za broj fakture
                If bTrenutniJezik.BrojRacuna.Length > 0 Then
                    ' Without _PrintajOsnovniJezik, the title comes from the language's BrojRacuna
                    ' text. It falls back to NaslovFakturaMalo when that text is empty.
                    strTekstFakture = bTrenutniJezik.BrojRacuna & xBrojFakture
                Else
                    strTekstFakture = bPredlozakFaktura.NaslovFakturaMalo & xBrojFakture
                End If
            End If


            ' Excel rejects "/" and "\" in sheet names and caps them at 31 characters. The id
            ' suffix keeps names distinct when invoice numbers repeat. The cut to 30 characters
            ' is taken from the number, so the suffix is kept.
            Dim nazivWorksheeta As String = (xBrojFakture.Replace("/", "_").Replace("\", "_")) & " (id" & rw("ID").ToString & ")"

            ' For example, with suffix " (id42)" (7 characters), a longer name keeps its first 23
            ' characters and gets the suffix appended, giving exactly 30 characters.
            If nazivWorksheeta.Length > 30 Then
                Dim strSufiks As String = " (id" & rw("ID").ToString & ")"
                nazivWorksheeta = nazivWorksheeta.Substring(0, Math.Max(0, 30 - strSufiks.Length)) & strSufiks
            End If

            ' CreateSheet appends the sheet after those already created, so sheet order follows
            ' the Broj ordering of the loop.
            Dim newSheet As ISheet = workbook.CreateSheet(nazivWorksheeta)

            ' Row 0 is left empty, and the header block starts on row 1 with the Sustav line.
            xRowIndex = 1
            xCell = newSheet.CreateRow(xRowIndex).CreateCell(0)
            xCell.SetCellType(CellType.String)

            If kFakture.Sustav = 0 Then
                xCell.SetCellValue("Sustav : Veleprodaja")
            Else
                xCell.SetCellValue("Sustav : Maloprodaja")
            End If
            xCell.CellStyle = styleTekstDesno

            xRowIndex = xRowIndex + 1


            xColumnIndex = 0
            ' Header rows 2 to 6 share one layout. Column 0 holds a partner detail, columns 1 to 2
            ' are merged for a label, and columns 3 to the last are merged for the value.
            Dim curRow As IRow = newSheet.CreateRow(xRowIndex)
            xCell = curRow.CreateCell(xColumnIndex)

            ' Column 0 is created only when there is partner text. A blank partner leaves that
            ' cell absent instead of empty.
            If rw("Partner").ToString.Length > 0 Then
                xCell.SetCellType(CellType.String)
                xCell.SetCellValue(rw("Partner").ToString)
                xCell.CellStyle = styleTekstDesno
            End If

            xCell = curRow.CreateCell(xColumnIndex + 1)
            xCell.SetCellType(CellType.String)
            xCell.SetCellValue("Datum računa :")
            xCell.CellStyle = styleTekstDesno

            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 1, xColumnIndex + 2))

            xCell = curRow.CreateCell(xColumnIndex + 3)
            xCell.SetCellValue(CDate(rw("Datum")))
            xCell.CellStyle = styleDateTimeCellDateSatMinuta
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 3, xColumnCount - 1))

            ' Ispis adrese
            xRowIndex = xRowIndex + 1
            curRow = newSheet.CreateRow(xRowIndex)

            ' An empty address leaves column 0 of this row absent, but the payment-method label
            ' and value are still written.
            If rw("Adresa").ToString.Length > 0 Then
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.SetCellValue(rw("Adresa").ToString)
                xCell.CellStyle = styleTekstDesno

            End If

            xCell = curRow.CreateCell(xColumnIndex + 1)
            xCell.SetCellType(CellType.String)
            xCell.SetCellValue(bTrenutniJezik.NacinPlacanja)
            xCell.CellStyle = styleTekstDesno
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 1, xColumnIndex + 2))

            xCell = curRow.CreateCell(xColumnIndex + 3)
            ' The payment method is written as text taken straight from the invoice row.
            xCell.SetCellValue(rw("NacinPlacanja").ToString)
            xCell.CellStyle = styleTekstDesno
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 3, xColumnCount - 1))

            ' Ispis mjesta
            xRowIndex = xRowIndex + 1
            curRow = newSheet.CreateRow(xRowIndex)

            If rw("Mjesto").ToString.Length > 0 Then
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)

                ' When a country is present it comes first, followed by a comma and the place. A
                ' DBNull or empty country leaves only the place.
                If Not IsDBNull(rw("Drzava")) AndAlso rw("Drzava").ToString.Length > 0 Then
                    xCell.SetCellValue(rw("Drzava").ToString & ", " & rw("Mjesto").ToString)
                Else
                    xCell.SetCellValue(rw("Mjesto").ToString)
                End If


                xCell.CellStyle = styleTekstDesno
            End If

            xCell = curRow.CreateCell(xColumnIndex + 1)
            xCell.SetCellType(CellType.String)
            xCell.SetCellValue("Datum valute :")
            xCell.CellStyle = styleTekstDesno
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 1, xColumnIndex + 2))

            xCell = curRow.CreateCell(xColumnIndex + 3)
            ' The due date is Datum plus Odgoda days. For example, Odgoda 15 shows a date fifteen
            ' days after the invoice date.
            xCell.SetCellValue(CDate(rw("Datum")).AddDays(CInt(rw("Odgoda"))))
            xCell.CellStyle = styleDateCell
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 3, xColumnCount - 1))

            ' Ispis PORESKOG BROJA
            xRowIndex = xRowIndex + 1
            curRow = newSheet.CreateRow(xRowIndex)

            ' PartnerIspisMBOIB 0 prints the MB number with a fixed "MB : " prefix. Any other
            ' value prints the OIB after the language's OIB_TEXT. An empty value leaves the cell
            ' out.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                ' ispisujemo MATICNI BROJ      
                ' Ispis matičnog
                If rw("Maticni").ToString.Length > 0 Then
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.SetCellValue("MB : " & rw("Maticni").ToString)
                    xCell.CellStyle = styleTekstDesno
                End If
            Else
                'ispisujemo OIB
                If rw("OIB").ToString.Length > 0 Then
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.SetCellValue(bTrenutniJezik.OIB_TEXT & rw("OIB").ToString)
                    xCell.CellStyle = styleTekstDesno
                End If
            End If


            xCell = curRow.CreateCell(xColumnIndex + 1)
            xCell.SetCellType(CellType.String)
            xCell.SetCellValue("Datum isporuke :")
            xCell.CellStyle = styleTekstDesno
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 1, xColumnIndex + 2))


            xCell = curRow.CreateCell(xColumnIndex + 3)
            ' A DBNull or empty delivery date turns into an empty string here, so the invoice date
            ' is shown instead.
            If rw("DatumIsporuke").ToString.Length > 0 Then
                xCell.SetCellValue(CDate(rw("DatumIsporuke")))
            Else
                xCell.SetCellValue(CDate(rw("Datum")))
            End If

            xCell.CellStyle = styleDateCell
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 3, xColumnCount - 1))


            ' Ispis PORESKOG BROJA
            xRowIndex = xRowIndex + 1
            curRow = newSheet.CreateRow(xRowIndex)


            ' Set when the Dodatno text has already been written on this row, so that it is not
            ' repeated on the next row.
            Dim xMjesto As Boolean = False


            ' ispi PORESKOG BROJA
            If bPredlozakFaktura.PrimateljPDVID AndAlso rw("PorezniBroj").ToString.Length > 0 Then
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.SetCellValue(bTrenutniJezik.PDV_ID & rw("PorezniBroj").ToString)
                xCell.CellStyle = styleTekstDesno
            Else
                If bOpcijeTvrtka.PartnerIspisDodatno AndAlso rw("Dodatno").ToString.Length > 0 Then
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.SetCellValue(rw("Dodatno").ToString)
                    xCell.CellStyle = styleTekstDesno
                    xMjesto = True
                End If
            End If

            ' Ispis KO JE FAKTURIRAO
            xCell = curRow.CreateCell(xColumnIndex + 1)
            xCell.SetCellType(CellType.String)
            xCell.SetCellValue(bTrenutniJezik.FaktureIzradioTekst)
            xCell.CellStyle = styleTekstDesno
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 1, xColumnIndex + 2))

            ' Ispisuje ime onoga tko je kreirao fakturu
            xCell = curRow.CreateCell(xColumnIndex + 3)
            ' Izradio is written as plain text into the merged value columns of this row.
            xCell.SetCellValue(rw("Izradio").ToString)
            xCell.CellStyle = styleTekstDesno
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnIndex + 3, xColumnCount - 1))


            xRowIndex = xRowIndex + 1
            ' The row is always created, but xRowIndex moves past it only when the Dodatno text is
            ' actually written there.
            curRow = newSheet.CreateRow(xRowIndex)

            ' Dodatni podaci
            If xMjesto = False AndAlso bOpcijeTvrtka.PartnerIspisDodatno AndAlso rw("Dodatno").ToString.Length > 0 Then
                xCell = curRow.CreateCell(0)
                xCell.SetCellType(CellType.String)
                xCell.SetCellValue(rw("Dodatno").ToString)
                xCell.CellStyle = styleTekstDesno
                xRowIndex = xRowIndex + 1
            End If

            xCell.CellStyle = styleTekstDesno


            ' Ispis naslova fakture
            xRowIndex = xRowIndex + 2
            curRow = newSheet.CreateRow(xRowIndex)
            xCell = curRow.CreateCell(0)
            xCell.SetCellType(CellType.String)
            xCell.SetCellValue(strTekstFakture)
            xCell.CellStyle = styleDateTimeCell

            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, xColumnCount - 1))

            ' Another blank row separates the title from the optional intro text or the article
            ' table.
            xRowIndex = xRowIndex + 2
            curRow = newSheet.CreateRow(xRowIndex)

            'ispis TXT prije tablice
            If bPredlozakFaktura.FakturaTekstPrijeArtikala.Length > 0 Then
                curRow = newSheet.CreateRow(xRowIndex)
                xCell = curRow.CreateCell(0)
                ' The intro text comes from the template, passed through DokumentDajKomentar along
                ' with the invoice row and its printed number. The result fills one merged
                ' full-width row.
                Dim TekstFakture As String = kGlavna.DokumentDajKomentar(bPredlozakFaktura.FakturaTekstPrijeArtikala, rw, xBrojFakture, ArtikalDodatnoParent.Racun)
                xCell.SetCellType(CellType.String)
                xCell.SetCellValue(TekstFakture)
                xCell.CellStyle = styleArtikalContent
                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, xColumnCount - 1))
                xRowIndex = xRowIndex + 1

            End If

            ' The filter is built as a string from the invoice ID, and the rows come back sorted
            ' by rbr, the order in which articles are written.
            arrArtikli = _TablicaArtikli.Select("IDFakture = " & rw("ID").ToString, "rbr")

            'Ispis Predložaka 
            curRow = newSheet.CreateRow(xRowIndex)
            Dim xSirinaPredloska As Single = bPredlozakFaktura.KoloneFillUkupno
            ' The column writer receives the shared styles, Mergedlist and the current row index.
            ' The totals below are created from xRowIndex as it stands after this call. A False
            ' result throws, which abandons the whole export with no file written.
            If Not RedosljedKolonaPisiExcel(bPredlozakFaktura.RedosljedKolona, newSheet, curRow, xCell, xColumnIndex, styleNacinPlacanjaContent, styleTextContentVAT, styleArtikalContent, styleCijenaContent, styleNumberFormat, styleDodatniPodaci, Mergedlist, xSirinaPredloska, bPredlozakFaktura.FakturaArtikliDodatno, xColumnCount, arrArtikli, xRowIndex) Then
                Throw New Exception("Ispis kolona nije uspio !")
            End If

            ' Every totals branch below positions its cells from this reset, which is why column 0
            ' is where the JIR lands.
            xColumnIndex = 0

            curRow = newSheet.CreateRow(xRowIndex)

            ' These flags control placement below. The JIR code is written only once, in the first
            ' totals row, and the ZKI code only once, in the row after it.
            ' xPisiPoreziUvijekUzPojedinacni becomes True once the top-bordered first totals row
            ' exists, so every later totals row takes the plain styles.
            Dim xPisiJIROdvojeno As Boolean = False
            Dim xPisiZkiOdvojeno As Boolean = False
            Dim xPisiPoreziUvijekUzPojedinacni As Boolean = False

            ' This is the first totals column: 1, plus one for each visible RedniBroj and Sifra
            ' column. With both visible it is 3, so in an 8-column layout labels merge over
            ' columns 3 to 5 and amounts over columns 6 to 7.
            Dim xNumberColumnSirina As Integer = 1
            If bPredlozakFaktura.ArtikliKolonaVidljiva("RedniBroj") Then xNumberColumnSirina += 1
            If bPredlozakFaktura.ArtikliKolonaVidljiva("Sifra") Then xNumberColumnSirina += 1

            'Provjerava da li je ikoja kolona iz skupine koja se ispisuje pojedinačno vidljiva
            If bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") Or bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then


                ' This branch runs when any discount column is visible. It writes the pre-discount
                ' amount, the discount total, and the extra-discount total when those columns are
                ' visible too.
                If Not xPisiJIROdvojeno Then

                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                    ' The JIR text is written only when the JIR is non-empty and not the ten-dash
                    ' placeholder. The bordered cell is created even when it stays empty, so the
                    ' top line continues.
                    If rw("JIR").ToString.Length > 0 AndAlso rw("JIR").ToString <> "----------" Then
                        xCell.SetCellValue("JIR = " & rw("JIR").ToString)
                    End If

                    'ako postoji JIR i ZKI ispisiti pored JIRA u isti redak
                    If xNumberColumnSirina > 1 Then
                        ' When the label starts at column 2 or later, columns 0 to 1 are merged so
                        ' the JIR has room, and the second cell carries the same border.
                        xCell = curRow.CreateCell(xColumnIndex + 1)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                        Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                    End If
                    xPisiJIROdvojeno = True
                End If
                xPisiPoreziUvijekUzPojedinacni = True

                xColumnIndex = xNumberColumnSirina
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.CellStyle = styleUkupnoContentNoBorderTop
                xCell.SetCellValue(bTrenutniJezik.IznosIznos)

                ' The filler cells get the bordered style so the top line runs across the whole
                ' merged label span. With the 8-column example, cells 4 and 5 are created.
                For i As Integer = xNumberColumnSirina + 1 To xColumnCount - 3

                    xCell = curRow.CreateCell(i)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleUkupnoContentNoBorderTop

                Next

                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

                xColumnIndex = xColumnCount - 2
                xCell = curRow.CreateCell(xColumnIndex)

                xCell.SetCellType(CellType.Numeric)
                xCell.CellStyle = styleCijenaUkupnoContentBold
                ' The first totals row shows IznosPlusRabat in bold under a top line.
                xCell.SetCellValue(CType(rw("IznosPlusRabat"), Decimal))
                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))

                xRowIndex = xRowIndex + 1
                xColumnIndex = 0
                curRow = newSheet.CreateRow(xRowIndex)

                ' The ZKI text goes under the JIR only when it is present. A missing ZKI leaves
                ' column 0 of this row empty and keeps the flag False, so later blocks try again.
                If Not xPisiZkiOdvojeno AndAlso rw("ZK").ToString.Length > 0 Then
                    xColumnIndex = 0
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                    xCell.SetCellValue("ZKI = " & rw("ZK").ToString)
                    xPisiZkiOdvojeno = True

                    'ako postoji JIR i ZKI ispisiti pored JIRA u isti redak
                    If xNumberColumnSirina > 1 Then
                        xCell = curRow.CreateCell(xColumnIndex + 1)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                        Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                    End If

                End If

                xColumnIndex = xNumberColumnSirina
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.CellStyle = styleUkupnoContentNoBorder
                xCell.SetCellValue(bTrenutniJezik.RabatUkupno)

                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

                xColumnIndex = xColumnCount - 2
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.Numeric)
                xCell.CellStyle = styleCijenaUkupnoContent
                ' The discount total is written in the plain amount style, because the bordered
                ' first row already exists above it.
                xCell.SetCellValue(CType(rw("Rabat"), Decimal))
                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))

                xRowIndex = xRowIndex + 1

                ' The extra-discount total gets its own row only when one of its columns is
                ' visible.
                If bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") Then
                    xColumnIndex = xNumberColumnSirina
                    curRow = newSheet.CreateRow(xRowIndex)

                    If bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") Then
                        xCell = curRow.CreateCell(xColumnIndex)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleUkupnoContentNoBorder
                        xCell.SetCellValue(bTrenutniJezik.PopustUkupno)

                        Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

                        xColumnIndex = xColumnCount - 2
                        xCell = curRow.CreateCell(xColumnIndex)
                        xCell.SetCellType(CellType.Numeric)
                        xCell.CellStyle = styleCijenaUkupnoContent
                        xCell.SetCellValue(CType(rw("Popust"), Decimal))
                        Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))

                        xRowIndex = xRowIndex + 1
                    End If
                End If
            Else
                'ako na R1 ne pišemo popusta vec en ditekt pišemo popust
                If bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") Then

                    xColumnIndex = 0
                    curRow = newSheet.CreateRow(xRowIndex)

                    ' Ispis JIR a
                    If Not xPisiJIROdvojeno Then

                        xCell = curRow.CreateCell(xColumnIndex)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                        If rw("JIR").ToString.Length > 0 AndAlso rw("JIR").ToString <> "----------" Then
                            xCell.SetCellValue("JIR = " & rw("JIR").ToString)
                        End If

                        'ako postoji JIR i ZKI ispisiti pored JIRA u isti redak
                        If xNumberColumnSirina > 1 Then
                            xCell = curRow.CreateCell(xColumnIndex + 1)
                            xCell.SetCellType(CellType.String)
                            xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                        End If
                        xPisiJIROdvojeno = True
                    End If
                    xPisiPoreziUvijekUzPojedinacni = True

                    'prva kolona o kolonama koje se ispisuju odvojeno
                    If xNumberColumnSirina > 1 Then
                        xCell = curRow.CreateCell(xColumnIndex + 1)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                        Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                    End If

                    xColumnIndex = xNumberColumnSirina
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleUkupnoContentNoBorderTop
                    xCell.SetCellValue(bTrenutniJezik.IznosIznos)

                    For i As Integer = xNumberColumnSirina + 1 To xColumnCount - 3
                        xCell = curRow.CreateCell(i)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleUkupnoContentNoBorderTop
                    Next
                    Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

                    xColumnIndex = xColumnCount - 2
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.Numeric)
                    xCell.CellStyle = styleCijenaUkupnoContentBold
                    xCell.SetCellValue(CType(rw("IznosPlusRabat"), Decimal))

                    ' The cell in the last column is given the bordered style, so the top line
                    ' covers both merged amount columns.
                    xColumnIndex = xColumnCount - 1
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleUkupnoContentNoBorderTop

                    Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))
                    xRowIndex = xRowIndex + 1

                    'Ispis ZKI ako je uključen
                    xColumnIndex = 0
                    ' The next row is always created. It receives the ZKI text only when that code
                    ' has not been written yet.
                    curRow = newSheet.CreateRow(xRowIndex)

                    'prva kolona o kolonama koje se ispisuju odvojeno
                    If Not xPisiZkiOdvojeno AndAlso rw("ZK").ToString.Length > 0 Then
                        xColumnIndex = 0
                        xCell = curRow.CreateCell(xColumnIndex)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                        xCell.SetCellValue("ZKI = " & rw("ZK").ToString)
                        xPisiZkiOdvojeno = True

                        'prva kolona o kolonama koje se ispisuju odvojeno
                        If xNumberColumnSirina > 1 Then
                            xCell = curRow.CreateCell(xColumnIndex + 1)
                            xCell.SetCellType(CellType.String)
                            xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                        End If
                    End If

                    xColumnIndex = xNumberColumnSirina
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleUkupnoContentNoBorder
                    xCell.SetCellValue(bTrenutniJezik.PopustUkupno)
                    Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

                    xColumnIndex = xColumnCount - 2
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.Numeric)
                    xCell.CellStyle = styleCijenaUkupnoContent
                    xCell.SetCellValue(CType(rw("Popust"), Decimal))
                    Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))

                    xRowIndex = xRowIndex + 1

                End If
            End If


            ' When MaloprodajaIsipisRacun returns False for this template and Sustav, a subtotal
            ' row (Iznos) and a tax row (Pdv) come before the document total. When it returns
            ' True, the sheet goes straight to the total.
            If Not MaloprodajaIsipisRacun(bPredlozakFaktura, kFakture.Sustav) Then

                'ispis Ukupno kolona
                xColumnIndex = 0
                curRow = newSheet.CreateRow(xRowIndex)

                If Not xPisiJIROdvojeno Then

                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                    If rw("JIR").ToString.Length > 0 AndAlso rw("JIR").ToString <> "----------" Then
                        xCell.SetCellValue("JIR = " & rw("JIR").ToString)
                    End If

                    'ako postoji JIR i ZKI ispisiti pored JIRA u isti redak
                    If xNumberColumnSirina > 1 Then
                        xCell = curRow.CreateCell(xColumnIndex + 1)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                        Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                    End If
                    xPisiJIROdvojeno = True

                End If
                ' The flag is still False here only when no discount rows were written, and this
                ' row then draws the top line and bold amount.

                xColumnIndex = xNumberColumnSirina
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                ' Had a discount branch already drawn the top line, this row takes plain styles.
                ' Otherwise it becomes the first totals row, with a border and a bold amount.
                If xPisiPoreziUvijekUzPojedinacni Then

                    xCell.CellStyle = styleUkupnoContentNoBorder
                Else
                    xCell.CellStyle = styleUkupnoContentNoBorderTop
                End If

                xCell.SetCellValue(bTrenutniJezik.IznosUkupno)

                If xPisiPoreziUvijekUzPojedinacni = False Then
                    For i As Integer = xNumberColumnSirina + 1 To xColumnCount - 3
                        xCell = curRow.CreateCell(i)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleUkupnoContentNoBorderTop
                    Next
                End If


                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

                xColumnIndex = xColumnCount - 2
                xCell = curRow.CreateCell(xColumnIndex)

                xCell.SetCellType(CellType.Numeric)
                If xPisiPoreziUvijekUzPojedinacni Then
                    xCell.CellStyle = styleCijenaUkupnoContent
                Else
                    xCell.CellStyle = styleCijenaUkupnoContentBold
                End If
                xCell.SetCellValue(CType(rw("Iznos"), Decimal))

                xColumnIndex = xColumnCount - 1
                xCell = curRow.CreateCell(xColumnIndex)

                If xPisiPoreziUvijekUzPojedinacni Then
                    xCell.CellStyle = styleCijenaUkupnoContent
                Else
                    xCell.CellStyle = styleCijenaUkupnoContentBold
                End If

                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))
                ' From here on every totals row uses the plain styles, whichever branch ran
                ' before.
                xPisiPoreziUvijekUzPojedinacni = True
                xRowIndex = xRowIndex + 1

                curRow = newSheet.CreateRow(xRowIndex)

                ' The ZKI code can still be missing at this point. It is written on the tax row if
                ' so.
                If Not xPisiZkiOdvojeno AndAlso rw("ZK").ToString.Length > 0 Then
                    xColumnIndex = 0
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                    xCell.SetCellValue("ZKI = " & rw("ZK").ToString)
                    xPisiZkiOdvojeno = True

                    'prva kolona o kolonama koje se ispisuju odvojeno
                    If xNumberColumnSirina > 1 Then
                        xCell = curRow.CreateCell(xColumnIndex + 1)
                        xCell.SetCellType(CellType.String)
                        xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                        Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                    End If
                End If


                xColumnIndex = xNumberColumnSirina
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.CellStyle = styleUkupnoContentNoBorder
                xCell.SetCellValue(bTrenutniJezik.PorezUkupno)

                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

                xColumnIndex = xColumnCount - 2
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.Numeric)
                xCell.CellStyle = styleCijenaUkupnoContent
                ' The tax total uses the plain amount style, directly under the subtotal row.
                xCell.SetCellValue(CType(rw("Pdv"), Decimal))
                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))

                xRowIndex = xRowIndex + 1


            End If


            curRow = newSheet.CreateRow(xRowIndex)

            If Not xPisiJIROdvojeno Then

                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                If rw("JIR").ToString.Length > 0 AndAlso rw("JIR").ToString <> "----------" Then
                    xCell.SetCellValue("JIR = " & rw("JIR").ToString)
                End If

                'ako postoji JIR i ZKI ispisiti pored JIRA u isti redak
                If xNumberColumnSirina > 1 Then
                    xCell = curRow.CreateCell(xColumnIndex + 1)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                    Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                End If
                xPisiJIROdvojeno = True

                'prva kolona o kolonama koje se ispisuju odvojeno
                If xNumberColumnSirina > 1 Then
                    xCell = curRow.CreateCell(xColumnIndex + 1)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleNapomenaSKontinuitetomArtikalaWithBorder
                    Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                End If
            End If

            ' The document total row. It is bold with a top line only when it is the very first
            ' totals row written.
            xColumnIndex = xNumberColumnSirina
            xCell = curRow.CreateCell(xColumnIndex)
            xCell.SetCellType(CellType.String)

            If xPisiPoreziUvijekUzPojedinacni Then

                xCell.CellStyle = styleUkupnoContentNoBorder
            Else
                xCell.CellStyle = styleUkupnoContentNoBorderTop
            End If
            xCell.SetCellValue(bTrenutniJezik.DokumentUkupno)

            If xPisiPoreziUvijekUzPojedinacni = False Then
                For i As Integer = xNumberColumnSirina + 1 To xColumnCount - 3
                    xCell = curRow.CreateCell(i)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleUkupnoContentNoBorderTop
                Next
            End If
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xNumberColumnSirina, xColumnCount - 3))

            xColumnIndex = xColumnCount - 2
            xCell = curRow.CreateCell(xColumnIndex)
            xCell.SetCellType(CellType.Numeric)
            If xPisiPoreziUvijekUzPojedinacni Then
                xCell.CellStyle = styleCijenaUkupnoContent
            Else
                xCell.CellStyle = styleCijenaUkupnoContentBold
            End If
            ' The amount is the invoice's Ukupno column. It is also the value spelled out in words
            ' below.
            xCell.SetCellValue(CType(rw("Ukupno"), Decimal))


            ' The last-column cell is created only for the bordered variant, so the top line
            ' extends over the merged amount.
            If xPisiPoreziUvijekUzPojedinacni = False Then
                xColumnIndex = xColumnCount - 1
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.CellStyle = styleUkupnoContentNoBorderTop
            End If
            Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, xColumnCount - 2, xColumnCount - 1))

            xRowIndex = xRowIndex + 1

            ' The ZKI code has one last chance here, on a row of its own directly under the
            ' document total.
            If xPisiZkiOdvojeno = False AndAlso rw("ZK").ToString.Length > 0 Then
                curRow = newSheet.CreateRow(xRowIndex)

                xColumnIndex = 0
                xCell = curRow.CreateCell(xColumnIndex)
                xCell.SetCellType(CellType.String)
                xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                xCell.SetCellValue("ZKI = " & rw("ZK").ToString)
                xPisiZkiOdvojeno = True

                'prva kolona o kolonama koje se ispisuju odvojeno
                If xNumberColumnSirina > 1 Then
                    xCell = curRow.CreateCell(xColumnIndex + 1)
                    xCell.SetCellType(CellType.String)
                    xCell.CellStyle = styleNapomenaSKontinuitetomArtikala
                    Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, 1))
                End If
            End If

            ' When no ZKI row was written just above, this step leaves one blank row before the
            ' next section.
            xRowIndex = xRowIndex + 1

            ' Ispiti broj slovima (ako se to zadaje u postavkama predloška)
            If bPredlozakFaktura.FakturaIspisSlovima Then

                ' The amount in words comes from KuneString, which is given the Ukupno total and
                ' the currency id looked up for the invoice date. It fills one merged full-width
                ' row without a border.
                xColumnIndex = 0
                curRow = newSheet.CreateRow(xRowIndex)

                xCell = curRow.CreateCell(xColumnIndex)
                xCell.CellStyle = styleArtikalContentBezBorder
                ' KunekString prevodi iznos u slovima
                xCell.SetCellValue("slovima : " & KuneString(CDec(rw("Ukupno")), IDValute))
                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, xColumnCount - 1))

                ' Skipping two rows leaves a blank row after the amount in words.
                xRowIndex = xRowIndex + 2

            End If

            ' Ispis tablice rekapitulacije poreza (prema zadanim postavkama)
            If bPredlozakFaktura.IspisRekapitulacijaPoreza Then

                ' The tax lines of this invoice are selected by ID, unsorted. No matching lines
                ' means no recap, not even its header row.
                Dim arrStopa() As DataRow = _TablicaPorezi.Select("IDFakture = " & rw("ID").ToString)
                Dim i As Integer = 0

                If arrStopa.Length > 0 Then

                    ' Header tablica poreznih stopa
                    xColumnIndex = xNumberColumnSirina - 1
                    ' The recap is three columns wide and starts one column before the totals
                    ' labels. With xNumberColumnSirina 3 it fills columns 2 to 4, and with 1 it
                    ' fills columns 0 to 2.
                    curRow = newSheet.CreateRow(xRowIndex)
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.CellStyle = styleNacinPlacanjaContent
                    xCell.SetCellValue("Porez")

                    xColumnIndex = xColumnIndex + 1
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.CellStyle = styleNacinPlacanjaContent
                    xCell.SetCellValue("Osnovica")

                    xColumnIndex = xColumnIndex + 1
                    xCell = curRow.CreateCell(xColumnIndex)
                    xCell.CellStyle = styleNacinPlacanjaContent
                    xCell.SetCellValue("Iznos")

                    xRowIndex = xRowIndex + 1
                    ' Each tax line shows the rate's name, its base and its tax amount, one row
                    ' per line.
                    For i = 0 To arrStopa.Length - 1

                        Dim drStopa As DataRow = arrStopa(i)

                        xColumnIndex = xNumberColumnSirina - 1
                        curRow = newSheet.CreateRow(xRowIndex)

                        xCell = curRow.CreateCell(xColumnIndex)
                        xCell.CellStyle = styleArtikalContent
                        xCell.SetCellValue(drStopa("Naziv").ToString)

                        xColumnIndex = xColumnIndex + 1
                        xCell = curRow.CreateCell(xColumnIndex)
                        xCell.CellStyle = styleCijenaContent
                        xCell.SetCellValue(CType(drStopa("Osnovica"), Decimal))

                        xColumnIndex = xColumnIndex + 1
                        xCell = curRow.CreateCell(xColumnIndex)
                        xCell.CellStyle = styleCijenaContent
                        xCell.SetCellValue(CType(drStopa("Porez"), Decimal))

                        xRowIndex = xRowIndex + 1
                    Next

                End If
            End If

            ' The closing text is built from the template by DokumentDajKomentar, the same way as
            ' the intro text. It fills one merged full-width row.
            If bPredlozakFaktura.RacunTXTDodatni.Length > 0 Then
                curRow = newSheet.CreateRow(xRowIndex)
                xCell = curRow.CreateCell(0)
                Dim TekstFakture As String = kGlavna.DokumentDajKomentar(bPredlozakFaktura.RacunTXTDodatni, rw, xBrojFakture, ArtikalDodatnoParent.Racun)
                xCell.SetCellType(CellType.String)
                xCell.SetCellValue(TekstFakture)
                If bPredlozakFaktura.IspisRekapitulacijaPoreza Then
                    If (xNumberColumnSirina > 0) Then
                        xCell.CellStyle = styleArtikalContentBezBorder
                        ' The cells under the recap columns get the bordered content style, so the
                        ' line under the recap carries on above the closing text. With
                        ' xNumberColumnSirina 1 the range is 0 to 2, so the existing text cell 0
                        ' is fetched again and restyled with the border as well.
                        For i As Integer = (xNumberColumnSirina) - 1 To (xNumberColumnSirina + 1)
                            xCell = If(curRow.GetCell(i), curRow.CreateCell(i))
                            xCell.SetCellType(CellType.String)
                            xCell.CellStyle = styleArtikalContent
                        Next
                    Else
                        xCell.CellStyle = styleArtikalContent
                    End If
                Else
                    xCell.CellStyle = styleArtikalContentBezBorder
                End If

                Mergedlist.Add(New CellRangeAddress(xRowIndex, xRowIndex, 0, xColumnCount - 1))
                xRowIndex = xRowIndex + 1

            End If


            ' The ranges are merged only after all rows and cells of the sheet exist. A range that
            ' AddMergedRegion rejects is skipped, and the remaining ranges are still applied.
            For x As Integer = 0 To Mergedlist.Count - 1
                Try
                    newSheet.AddMergedRegion(Mergedlist(x))
                Catch ex As Exception
                End Try
            Next
            xColumnIndex = 0
        Next
        ' The workbook is written to a file only after every sheet has been built, so nothing
        ' reaches disk for a partial export.
        If Not JeHtml Then
            Try
                ' FileMode.Create replaces any existing file at the path. A failure to write shows
                ' the exception message in a message box and returns False.
                Using newFile As New FileStream(strFileName, FileMode.Create)
                    workbook.Write(newFile)
                    newFile.Close()
                End Using
            Catch ex As System.Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            ' Instead of the .xls file, the HTML output is written to strFileName. Hidden rows and
            ' columns are included, row numbers are shown and column headers are not.
            Dim excelToHtmlConverter As New ExcelToHtmlConverter() With {
                .OutputColumnHeaders = False,
                .OutputHiddenColumns = True,
                .OutputHiddenRows = True,
                .OutputLeadingSpacesAsNonBreaking = False,
                .OutputRowNumbers = True,
                .UseDivsToSpan = True
            }

            ' Every sheet of the workbook is converted, and the resulting document is saved to the
            ' given path. Exceptions here are not caught inside this method.
            excelToHtmlConverter.ProcessWorkbook(workbook)
            excelToHtmlConverter.Document.Save(strFileName)
        End If

        ' True is returned once the chosen output has been written.
        Return True

    End Function

End Class
