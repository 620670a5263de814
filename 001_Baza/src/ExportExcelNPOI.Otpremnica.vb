' Turns document rows from a DataTable, with their item rows, into an NPOI HSSF workbook, one
' sheet per document, and saves it either as .xls or, converted, as an HTML page. Every cell style
' and number format is created once, before the per-document loop, and all sheets share them. For
' each document the code builds a display number, then writes a customer block, a title, optional
' text and the item table. The item table is drawn by RedosljedKolonaPisiExcel, followed by totals
' and closing text. Merge ranges are gathered in a list while cells are written and applied to the
' sheet only after its last row.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Builds one sheet per row of _Tablica, taking its items from _TablicaArtikli. It then writes
    ''' either an .xls file or, when JeHtml is set, an HTML page, both to strFileName. Returns True,
    ''' or False when the .xls write fails. Other failures reach the caller as an exception.
    ''' </summary>
    Public Function ExcelIzvozOtrpemnica(ByVal strFileName As String, ByVal _Tablica As DataTable, ByVal _TablicaArtikli As DataTable, Optional ByVal JeHtml As Boolean = False) As Boolean
        'https://github.com/nissl-lab/npoi/blob/master/testcases/main/SS/Util/TestCellRangeAddress.cs
        'https://poi.apache.org/apidocs/org/apache/poi/ss/util/CellRangeAddress.html


        Dim hssfworkbook As New HSSFWorkbook
        ' create a entry of DocumentSummaryInformation
        Dim dsi As NPOI.HPSF.DocumentSummaryInformation = NPOI.HPSF.PropertySetFactory.CreateDocumentSummaryInformation()
        ' Only the company name is set in the document summary, and the author and title go into
        ' the summary information. Both property sets are saved with the .xls file.
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        hssfworkbook.DocumentSummaryInformation = dsi
        ' create a entry of SummaryInformation
        Dim si As NPOI.HPSF.SummaryInformation = NPOI.HPSF.PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Otpremnica"
        hssfworkbook.SummaryInformation = si
        Dim strBrojDokumenta As String
        ' brKolona is the width of the printed table. Every full-width merge below ends at column
        ' brKolona - 1, and the total values occupy its last two columns.
        Dim brKolona As Integer = OtpremnicaBrojKolona()

        ' Called once, before any of its texts (OIB_TEXT, PDV_ID, the totals labels) are read
        ' further down.
        bTrenutniJezik.UcitajOsnovni()


        ' A single list reused by every sheet; it is cleared at the start of each document, so
        ' regions never leak from one sheet into the next.
        Dim ListaZaMerge As New List(Of CellRangeAddress)

        ' An empty filter selects every row, sorted by Broj ascending, so sheets appear in number
        ' order. An empty table produces no sheets.
        Dim aRowsFak() As DataRow = _Tablica.Select(String.Empty, "Broj")
            ' One data-format table belongs to the workbook; GetFormat returns the index of a
            ' format string and registers it the first time it is seen.
            Dim df As IDataFormat = hssfworkbook.CreateDataFormat
            ' The styles are built here, outside the document loop, so all sheets reuse the same
            ' style objects and the workbook's style count does not grow with the number of
            ' documents.
            Dim cellStyleContent As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleContent.SetFont(KreirajFont(hssfworkbook, bPredlozakOtpremnica.OtpremnicaFontM, bPredlozakOtpremnica.OtpremnicaBojaContent))
            If bPredlozakOtpremnica.OtpremnicaGraniceArtikli = True Then
                cellStyleContent.BorderTop = BorderStyle.Thin
                cellStyleContent.TopBorderColor = KreirajBoju(hssfworkbook, bPredlozakOtpremnica.IspisOtpremnicaBojaArtikli)
            End If
            cellStyleContent.WrapText = True
            Dim cellStyleContentNoBorder As ICellStyle = hssfworkbook.CreateCellStyle
            ' CloneStyleFrom copies font, borders, wrapping and format, so each derived style only
            ' overrides what differs, here removing the top border.
            cellStyleContentNoBorder.CloneStyleFrom(cellStyleContent)
            cellStyleContentNoBorder.BorderTop = BorderStyle.None

            Dim cellStyleContentNumber As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleContentNumber.CloneStyleFrom(cellStyleContent)
            cellStyleContentNumber.Alignment = HorizontalAlignment.Right
            Dim cellStyleContentNum As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleContentNum.CloneStyleFrom(cellStyleContent)
            cellStyleContentNum.WrapText = True

            ' The decimal count drives the number format. With 2 decimals the loop gives
            ' "###,###,##0.00"; with 0 it never runs and the format stays an integer with no
            ' point. The flag makes sure the point is added once, before the first zero.
            Dim iDecimala As Integer
            Dim strFormat As String = "###,###,##0"
            Dim bDodanaDecimalnaTocka As Boolean = False
            For iDecimala = 1 To bOpcijeTvrtka.OtpremnicaCijenaDecimala
                If Not bDodanaDecimalnaTocka Then
                    strFormat = strFormat & "."
                    bDodanaDecimalnaTocka = True
                End If

                strFormat = strFormat & "0"
            Next
            'Podesava se format sa periodom kao decimalnom tockom.
            cellStyleContentNumber.DataFormat = df.GetFormat(strFormat)
            'Loop ponavalamo i za ostale foramte (cellStileContent)...
            Dim cellStyleContentNumberCurr As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleContentNumberCurr.CloneStyleFrom(cellStyleContent)
            cellStyleContentNumberCurr.Alignment = HorizontalAlignment.Right

            bDodanaDecimalnaTocka = False
            Dim strFormatDecimal As String = "###,###,##0"
            ' Built by the same loop from the same setting as strFormat, so both number styles
            ' show the same number of decimals.
            For iDecimala = 1 To bOpcijeTvrtka.OtpremnicaCijenaDecimala
                If Not bDodanaDecimalnaTocka Then
                    strFormatDecimal = strFormatDecimal & "."
                    bDodanaDecimalnaTocka = True
                End If

                strFormatDecimal = strFormatDecimal & "0"
            Next
            cellStyleContentNumberCurr.DataFormat = df.GetFormat(strFormatDecimal)

            'UKUPNO
            Dim cellStyleUkupno As ICellStyle = hssfworkbook.CreateCellStyle
            Dim cellStyleUkupnoNaslov As ICellStyle = hssfworkbook.CreateCellStyle

            ' The total labels are bold only when the option is set. The same font family and size
            ' as the content font are kept either way.
            If bPredlozakOtpremnica.OtpremnicaUkupnoBold Then
                cellStyleUkupnoNaslov.SetFont(KreirajFont(hssfworkbook, New System.Drawing.Font(bPredlozakOtpremnica.OtpremnicaFontM.FontFamily, bPredlozakOtpremnica.OtpremnicaFontM.Size, FontStyle.Bold), bPredlozakOtpremnica.OtpremnicaBojaContent))
            Else
                cellStyleUkupnoNaslov.SetFont(KreirajFont(hssfworkbook, New System.Drawing.Font(bPredlozakOtpremnica.OtpremnicaFontM.FontFamily, bPredlozakOtpremnica.OtpremnicaFontM.Size, FontStyle.Regular), bPredlozakOtpremnica.OtpremnicaBojaContent))
            End If


            cellStyleUkupnoNaslov.Alignment = HorizontalAlignment.Right

            ' The Top variants add a thin line above the first totals row, separating it from the
            ' item table.
            Dim cellStyleUkupnoNaslovTop As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleUkupnoNaslovTop.CloneStyleFrom(cellStyleUkupnoNaslov)
            cellStyleUkupnoNaslovTop.BorderTop = BorderStyle.Thin

            Dim cellStyleUkupnoNaslovTopFormat As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleUkupnoNaslovTopFormat.CloneStyleFrom(cellStyleUkupnoNaslov)
            cellStyleUkupnoNaslovTopFormat.Alignment = HorizontalAlignment.Right
            cellStyleUkupnoNaslovTopFormat.DataFormat = df.GetFormat(strFormat)

            ' The bold font for totals values.
            cellStyleUkupno.SetFont(KreirajFont(hssfworkbook, New System.Drawing.Font(bPredlozakOtpremnica.OtpremnicaFontM.FontFamily, bPredlozakOtpremnica.OtpremnicaFontM.Size, FontStyle.Bold), bPredlozakOtpremnica.OtpremnicaBojaContent))

            ' Cloned from cellStyleUkupnoNaslovTopFormat, so it takes that style's font and number
            ' format, then adds the top border.
            Dim cellStyleUkupnoTop As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleUkupnoTop.CloneStyleFrom(cellStyleUkupnoNaslovTopFormat)
            cellStyleUkupnoTop.BorderTop = BorderStyle.Thin

            'font koji se prenese kroz objekt ..bPredlozak.Fo
            Dim cellStyleContentDodatno As ICellStyle = hssfworkbook.CreateCellStyle
            ' A fixed 8-point size, with family and style taken from the main content font.
            cellStyleContentDodatno.SetFont(KreirajFont(hssfworkbook, New System.Drawing.Font(bPredlozakOtpremnica.OtpremnicaFontM.FontFamily, 8, bPredlozakOtpremnica.OtpremnicaFontM.Style), bPredlozakOtpremnica.OtpremnicaBojaContent))
            cellStyleContentDodatno.WrapText = True
            Dim cellStyleContentDodatnoTop As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleContentDodatnoTop.CloneStyleFrom(cellStyleContentDodatno)
            cellStyleContentDodatnoTop.BorderTop = BorderStyle.Thin

            'Formatiranje s donje strane -> NAKNADNO -> GLOBALNI CONTENT FORMAT ZA ARTIKLE DIO
            Dim cellStyleContentBottom As ICellStyle = hssfworkbook.CreateCellStyle
            ' Bordered above and below, cloned from the bold totals style. It is one of the styles
            ' handed to RedosljedKolonaPisiExcel.
            cellStyleContentBottom.CloneStyleFrom(cellStyleUkupno)
            cellStyleContentBottom.BorderBottom = BorderStyle.Thin
            cellStyleContentBottom.BorderTop = BorderStyle.Thin

            Dim cellStyleContentBottomCentar As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleContentBottomCentar.CloneStyleFrom(cellStyleContentBottom)
            cellStyleContentBottomCentar.Alignment = HorizontalAlignment.Right

            Dim cellStyleDodatno As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleDodatno.SetFont(KreirajFont(hssfworkbook, bPredlozakOtpremnica.OtpremnicaFontDodatno, bPredlozakOtpremnica.OtpremnicaFontDodatnoBoja))
            cellStyleDodatno.WrapText = True
            ' The line above extra item text is optional and has its own colour.
            If bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrta = True Then
                cellStyleDodatno.BorderTop = BorderStyle.Thin
                cellStyleDodatno.TopBorderColor = KreirajBoju(hssfworkbook, bPredlozakOtpremnica.OtpremnicaArtikliDodatnoCrtaBoja)
            End If

            Dim cellStyleTitleDostavnica As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleTitleDostavnica.SetFont(KreirajFont(hssfworkbook, bPredlozakOtpremnica.OtpremnicaFontNaslov, bPredlozakOtpremnica.OtpremnicaFontDodatnoBoja))
            cellStyleTitleDostavnica.Alignment = HorizontalAlignment.Center

            Dim cellStyleTitleDostavnicaDatum As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleTitleDostavnicaDatum.CloneStyleFrom(cellStyleTitleDostavnica)
            cellStyleTitleDostavnicaDatum.Alignment = HorizontalAlignment.Left
            ' In an Excel format string, "mm" between day and year means month, while "mm" after
            ' "hh" means minutes. So "dd.mm.yyyy hh:mm" shows both the date and the time of day.
            If bPredlozakOtpremnica.OtpremnicaDatumSatMinuta Then
                cellStyleTitleDostavnicaDatum.DataFormat = df.GetFormat("dd.mm.yyyy hh:mm")
            Else
                cellStyleTitleDostavnicaDatum.DataFormat = df.GetFormat("dd.mm.yyyy")
            End If

            Dim cellStyleMicrosoftFormatDatum As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleMicrosoftFormatDatum.CloneStyleFrom(cellStyleTitleDostavnica)
            cellStyleMicrosoftFormatDatum.DataFormat = df.GetFormat("dd.mm.yyyy")
            cellStyleMicrosoftFormatDatum.Alignment = HorizontalAlignment.Left

            Dim cellStyleTitleDostavnicaBlok As ICellStyle = hssfworkbook.CreateCellStyle
            cellStyleTitleDostavnicaBlok.CloneStyleFrom(cellStyleTitleDostavnica)
            cellStyleTitleDostavnicaBlok.Alignment = HorizontalAlignment.Left
        ' Each iteration builds one complete sheet: number, header block, items, totals, texts,
        ' then merges.
        For iFak As Int32 = 0 To aRowsFak.Length - 1
            Dim dRow As DataRow = aRowsFak(iFak)
            ' CDate on the row's Datum throws if the column is DBNull. The id returned here is
            ' later passed to KuneString for the amount in words.
            Dim idJezik As Integer = CInt(kGlavna.DajParametarOsnovneValute("Id", CDate(dRow("Datum"))))

            ListaZaMerge.Clear()

            ' Picks the numbering scheme. For Broj 22 dated 2008: case 0 gives "022/2008" and case
            ' 1 gives "2008-01022", with month 01. Case 2 uses the custom pattern. Any other value
            ' assigns nothing here.
            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                Case 0
                    '000022/2008 
                    strBrojDokumenta = Format(dRow("Broj"), "00#") + "/" + Format(dRow("Datum"), "yyyy")
                Case 1
                    '200801000022
                    strBrojDokumenta = Format(dRow("Datum"), "yyyy") + "-" + Format(dRow("Datum"), "MM") + Format(dRow("Broj"), "00#")
                Case 2
                    ' The placeholders keep their angle brackets, so "<G>" cannot match inside
                    ' "<GG>" and the replacement order does not matter. For 5 March 2008,
                    ' "<GGGG>/<MM>-<B>" becomes "2008/03-22".
                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                        Dim sCustomString As String = bOpcijeTvrtka.NumeriranjeCustomString
                        sCustomString = sCustomString.Replace("<G>", Format(dRow("Datum"), "%y"))
                        sCustomString = sCustomString.Replace("<GG>", Format(dRow("Datum"), "yy"))
                        sCustomString = sCustomString.Replace("<GGG>", Format(dRow("Datum"), "yyy"))
                        sCustomString = sCustomString.Replace("<GGGG>", Format(dRow("Datum"), "yyyy"))
                        sCustomString = sCustomString.Replace("<M>", Format(dRow("Datum"), "%M"))
                        sCustomString = sCustomString.Replace("<MM>", Format(dRow("Datum"), "MM"))
                        sCustomString = sCustomString.Replace("<MMM>", Format(dRow("Datum"), "MMM"))
                        sCustomString = sCustomString.Replace("<MMMM>", Format(dRow("Datum"), "MMMM"))
                        sCustomString = sCustomString.Replace("<D>", Format(dRow("Datum"), "%d"))
                        sCustomString = sCustomString.Replace("<DD>", Format(dRow("Datum"), "dd"))
                        sCustomString = sCustomString.Replace("<DDD>", Format(dRow("Datum"), "ddd"))
                        sCustomString = sCustomString.Replace("<DDDD>", Format(dRow("Datum"), "dddd"))
                        ' "<B>" inserts the number without padding; only placeholders with two or
                        ' more B's are zero-padded by the loop below.
                        sCustomString = sCustomString.Replace("<B>", dRow("Broj").ToString)

                        ' Pads the number to a fixed width for placeholders of two or more B's.
                        ' With i = 2, "<BBB>" becomes Format(Broj, "00#"), so Broj 22 gives "022".
                        ' With i = 3, "<BBBB>" uses "000#" and gives "0022". The upper bound is
                        ' evaluated once, from the string length after the earlier replacements.
                        For i As Integer = 1 To sCustomString.Length - 1
                            Dim strUsporedi As String = "<"
                            For j As Integer = 0 To i
                                strUsporedi = strUsporedi & "B"
                            Next
                            strUsporedi = strUsporedi & ">"

                            Dim strZamjeni As String = String.Empty
                            For j As Integer = 0 To i - 1
                                strZamjeni = strZamjeni & "0"
                            Next
                            strZamjeni = strZamjeni & "#"

                            sCustomString = sCustomString.Replace(strUsporedi, Format(dRow("Broj"), strZamjeni))
                        Next

                        ' "<DODATNO>" takes the extra number when there is one and is removed
                        ' otherwise, so the placeholder never shows in the output.
                        If Not dRow("BrojDodatno").Equals(DBNull.Value) Then
                            sCustomString = sCustomString.Replace("<DODATNO>", dRow("BrojDodatno").ToString)
                        Else
                            sCustomString = sCustomString.Replace("<DODATNO>", String.Empty)
                        End If

                        strBrojDokumenta = sCustomString
                    Else
                        ' An empty custom pattern falls back to the case 0 layout.
                        strBrojDokumenta = Format(dRow("Broj"), "00#") + "/" + Format(dRow("Datum"), "yyyy")
                    End If
            End Select
            Dim sNaslov As String = String.Empty
            ' Sustav 0 uses NaslovDostavnica as the title prefix, other values use
            ' NaslovOtpremnicaMalo. A custom prefix is joined directly to the number, so any space
            ' before it must be in the prefix itself.
            If kDostavnice.Sustav = 0 Then
                If Not bPredlozakOtpremnica.NaslovDostavnica.Length = 0 Then
                    sNaslov = bPredlozakOtpremnica.NaslovDostavnica & strBrojDokumenta
                Else
                    sNaslov = "OTPREMNICA" & " br. " & strBrojDokumenta
                End If
            Else
                If Not bPredlozakOtpremnica.NaslovOtpremnicaMalo.Length = 0 Then
                    sNaslov = bPredlozakOtpremnica.NaslovOtpremnicaMalo & strBrojDokumenta
                Else
                    sNaslov = "OTPREMNICA" & " br. " & strBrojDokumenta
                End If
            End If

            ' Slashes are not allowed in Excel sheet names, so both kinds become underscores. The
            ' "(id…)" suffix tells sheets apart when two documents produce the same number.
            Dim strNazivSheeta As String = strBrojDokumenta.Replace("/", "_").Replace("\", "_") & " (id" & dRow("ID").ToString & ")"
            'iscita samo 30 znakova pa ako je dulje od toga ne reagira ispravno
            If strNazivSheeta.Length > 30 Then
                ' The cut is taken from the number, so the id suffix is kept.
                Dim strSufiks As String = " (id" & dRow("ID").ToString & ")"
                ' With the suffix " (id12345)", 10 characters long, only the first 20 characters
                ' of the number are kept, so the name is exactly 30 characters.
                strNazivSheeta = strNazivSheeta.Substring(0, Math.Max(0, 30 - strSufiks.Length)) & strSufiks
            End If
            ' Row 0 is left empty, and the system line goes into row 1.
            Dim sheet1 As ISheet = hssfworkbook.CreateSheet(strNazivSheeta)

            'System -> Maloprodaja/Veleprodaja
            Dim rowSustav As IRow = sheet1.CreateRow(1)
            Dim cellSustav As ICell = rowSustav.CreateCell(0)
            cellSustav.SetCellType(CellType.String)
            If kDostavnice.Sustav = 0 Then
                cellSustav.SetCellValue("Sustav : Veleprodaja")
            Else
                cellSustav.SetCellValue("Sustav : Maloprodaja")
            End If
            cellSustav.CellStyle = cellStyleTitleDostavnicaBlok

            'PODACI O KUPCU GORE
            'Datum 

            Dim iRow As Int32 = 2
            Dim iColumn As Int32 = 0

            ' The customer block starts one column further right for each visible ordinal or code
            ' column. With both visible, iColumn is 2, the "Datum :" label covers columns 3–4 and
            ' the date covers columns 5 to brKolona - 1.
            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("RedniBroj") Then
                iColumn = iColumn + 1
            End If
            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Sifra") Then
                iColumn = iColumn + 1
            End If
            Dim rowGradMjestoKupac As IRow = sheet1.CreateRow(iRow)
            Dim cellGradMjestoKupac As ICell = rowGradMjestoKupac.CreateCell(iColumn)
            'Prvi stupac ->'naziv partnera !-
            If dRow("Partner").ToString.Length > 0 Then
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue(dRow("Partner").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
            End If
            '----Datum
            cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn + 1)
            cellGradMjestoKupac.SetCellType(CellType.String)
            cellGradMjestoKupac.SetCellValue("Datum :")
            cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
            ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iColumn + 1, iColumn + 2))
            cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn + 3)
            ' The date is stored as an Excel serial number; cellStyleTitleDostavnicaDatum decides
            ' whether the time is shown.
            cellGradMjestoKupac.SetCellValue(CDate(dRow("Datum")))
            cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaDatum
            ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iColumn + 3, brKolona - 1))

            iRow = iRow + 1
            rowGradMjestoKupac = sheet1.CreateRow(iRow)
            If dRow("Adresa").ToString.Length > 0 Then
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue(dRow("Adresa").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
            End If
            ' The author row uses the same label/value layout and merges as the date row above it,
            ' and only appears when the option is on and its label text is not empty.
            If bPredlozakOtpremnica.OtpremniceIzradio AndAlso bPredlozakOtpremnica.OtpremniceIzradioTekst.Length > 0 Then
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn + 1)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue(bPredlozakOtpremnica.OtpremniceIzradioTekst)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iColumn + 1, iColumn + 2))
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn + 3)
                cellGradMjestoKupac.SetCellValue(dRow("Izradio").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleMicrosoftFormatDatum
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iColumn + 3, brKolona - 1))
            End If
            iRow = iRow + 1
            rowGradMjestoKupac = sheet1.CreateRow(iRow)
            If dRow("Mjesto").ToString.Length > 0 Then
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                cellGradMjestoKupac.SetCellType(CellType.String)
                ' The country is put before the place only when it is present and not empty;
                ' otherwise only the place is shown.
                If Not IsDBNull(dRow("Drzava")) AndAlso dRow("Drzava").ToString.Length > 0 Then
                    cellGradMjestoKupac.SetCellValue(dRow("Drzava").ToString + ", " + dRow("Mjesto").ToString)
                Else
                    cellGradMjestoKupac.SetCellValue(dRow("Mjesto").ToString)
                End If
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
            End If
            'MB/OIB/...
            iRow = iRow + 1
            rowGradMjestoKupac = sheet1.CreateRow(iRow)
            ' The value 0 prints the MB number; any other value prints the OIB with the current
            ' language's prefix.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If dRow("Maticni").ToString.Length > 0 Then
                    cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                    cellGradMjestoKupac.SetCellType(CellType.String)
                    cellGradMjestoKupac.SetCellValue("MB : " & dRow("Maticni").ToString)
                    cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                End If
            Else
                If dRow("OIB").ToString.Length > 0 Then
                    cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                    cellGradMjestoKupac.SetCellType(CellType.String)
                    cellGradMjestoKupac.SetCellValue(bTrenutniJezik.OIB_TEXT & dRow("OIB").ToString)
                    cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                End If
            End If
            'Porezni broj
            iRow = iRow + 1
            ' Records whether Dodatno was already written on the tax-number row, so it is printed
            ' at most once.
            Dim PartnerDodatnoIspisan As Boolean = False

            rowGradMjestoKupac = sheet1.CreateRow(iRow)
            ' The PDV ID takes precedence; Dodatno takes its row only when the PDV ID is not
            ' printed.
            If bPredlozakOtpremnica.PrimateljPDVID AndAlso dRow("PorezniBroj").ToString.Length > 0 Then
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue(bTrenutniJezik.PDV_ID & dRow("PorezniBroj").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
            ElseIf bOpcijeTvrtka.PartnerIspisDodatno AndAlso dRow("Dodatno").ToString.Length > 0 Then
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue(dRow("Dodatno").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                PartnerDodatnoIspisan = True
            End If
            iRow = iRow + 1

            ' When Dodatno did not fit on the tax row, it gets its own row. It starts at column 0,
            ' not at the indented iColumn.
            If Not PartnerDodatnoIspisan AndAlso bOpcijeTvrtka.PartnerIspisDodatno AndAlso dRow("Dodatno").ToString.Length > 0 Then
                rowGradMjestoKupac = sheet1.CreateRow(iRow)
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(0)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue(dRow("Dodatno").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                iRow = iRow + 1
            End If

            ' Contact, phone and e-mail each add a row only when enabled and not empty, so iRow
            ' advances only for rows that were written.
            If bPredlozakOtpremnica.OtpremnicaPartnerIspisKontakt And dRow("Kontakt").ToString.Length > 0 Then
                rowGradMjestoKupac = sheet1.CreateRow(iRow)
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue("Kontakt : " + dRow("Kontakt").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                iRow = iRow + 1
            End If

            If bPredlozakOtpremnica.OtpremnicaPartnerIspisTelefon And dRow("Telefon").ToString.Length > 0 Then
                rowGradMjestoKupac = sheet1.CreateRow(iRow)
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue("Telefon : " + dRow("Telefon").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                iRow = iRow + 1
            End If

            If bPredlozakOtpremnica.OtpremnicaPartnerIspisMail And dRow("Mail").ToString.Length > 0 Then
                rowGradMjestoKupac = sheet1.CreateRow(iRow)
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(iColumn)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue("e-mail : " + dRow("Mail").ToString)
                cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
                iRow = iRow + 1
            End If
            '----------------------------------------------

            'naslov -> iz predloska.pic
            cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnicaBlok
            ' Skips a row, then writes the title centred across the full table width.
            iRow = iRow + 2
            rowGradMjestoKupac = sheet1.CreateRow(iRow)
            cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(0)
            cellGradMjestoKupac.SetCellType(CellType.String)
            cellGradMjestoKupac.SetCellValue(sNaslov)
            cellGradMjestoKupac.CellStyle = cellStyleTitleDostavnica
            'spajamo celiju
            ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, 0, brKolona - 1))
            ' One empty row is kept between the title and what follows.
            iRow = iRow + 2
            rowGradMjestoKupac = sheet1.CreateRow(iRow)

            ' tekst prije artikala
            If Not bPredlozakOtpremnica.OtpremnicaTekstPrijeArtikala.Length = 0 Then
                rowGradMjestoKupac = sheet1.CreateRow(iRow)
                cellGradMjestoKupac = rowGradMjestoKupac.CreateCell(0)
                Dim strTekstPrijeArtikala As String = kGlavna.DokumentDajKomentar(bPredlozakOtpremnica.OtpremnicaTekstPrijeArtikala, dRow, strBrojDokumenta, Tipovi.Class1.ArtikalDodatnoParent.otpremnica)
                cellGradMjestoKupac.SetCellType(CellType.String)
                cellGradMjestoKupac.SetCellValue(strTekstPrijeArtikala)
                cellGradMjestoKupac.CellStyle = cellStyleContent
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, 0, brKolona - 1))
                iRow = iRow + 1
            End If

            'Artikli formalno kreirani
            Dim aRowsArt() As DataRow = _TablicaArtikli.Select("IDFakture = " & dRow("ID").ToString, "rbr")

            'OTPREMNICA * dio sa artiklima PRVI
            Dim rowArtikli As IRow = sheet1.CreateRow(iRow)
            ' Starts as the last cell written in the header block; RedosljedKolonaPisiExcel
            ' receives it along with the row, column and style variables.
            Dim cellHeader As ICell = cellGradMjestoKupac
            iColumn = 0
            '...red artikala 
            Dim fFontVrijednost As Single

            fFontVrijednost = bPredlozakOtpremnica.KoloneFillUkupno

            ' The column writer fills the item table and adds its own merge ranges to
            ' ListaZaMerge. The totals below start at iRow as it stands after this call, and a
            ' False result stops the whole export with an exception.
            If Not RedosljedKolonaPisiExcel(bPredlozakOtpremnica.RedosljedKolona, sheet1, rowArtikli, cellHeader, iColumn, cellStyleContentBottom, cellStyleContentBottomCentar, cellStyleContent, cellStyleContentNumber, cellStyleContentNumberCurr, cellStyleDodatno, ListaZaMerge, fFontVrijednost, bPredlozakOtpremnica.OtpremnicaArtikliDodatno, brKolona, aRowsArt, iRow) Then
                Throw New Exception("Ispis kolona nije uspio !")
            End If

            'UKUPNI IZNOSI ISPOD TABLICE.. OTPOREMNICA
            iColumn = 0

            ' Totals are written only when the amount column is visible. Each total row puts its
            ' label across columns iSpojeneKolone..brKolona-3 and its value across
            ' brKolona-2..brKolona-1.
            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Iznos") = True Then
                rowArtikli = sheet1.CreateRow(iRow)

                ' iSpojeneKolone counts the leading columns the labels skip: 1, plus 1 for a
                ' visible ordinal column, plus 1 for the code when it precedes the name
                ' (OtpremnicaRedosljedNazivSifra = 1). With both added and brKolona 8, labels
                ' cover columns 3–5 and values 6–7.
                Dim iSpojeneKolone As Integer = 1
                If bPredlozakOtpremnica.ArtikliKolonaVidljiva("RedniBroj") Then
                    iSpojeneKolone = iSpojeneKolone + 1
                End If
                If bPredlozakOtpremnica.OtpremnicaRedosljedNazivSifra = 1 And bPredlozakOtpremnica.ArtikliKolonaVidljiva("Sifra") Then
                    iSpojeneKolone = iSpojeneKolone + 1
                End If

                ' When any rabat column is visible, the totals begin with the amount including
                ' rabat and the rabat total, then popust if visible. The ElseIf branch handles
                ' popust without rabat.
                If bPredlozakOtpremnica.ArtikliKolonaVidljiva("RabatPosto") Or bPredlozakOtpremnica.ArtikliKolonaVidljiva("Rabat") Or bPredlozakOtpremnica.ArtikliKolonaVidljiva("CijenaRabat") Then

                    ' The empty cells before the label still get the top-border style, so the
                    ' separating line runs across the whole first totals row.
                    For i As Integer = 0 To iSpojeneKolone - 1
                        cellHeader = rowArtikli.CreateCell(i)
                        cellHeader.SetCellType(CellType.String)
                        cellHeader.CellStyle = cellStyleUkupnoNaslovTop
                    Next

                    iColumn = iSpojeneKolone
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.String)
                    cellHeader.CellStyle = cellStyleUkupnoNaslovTop
                    cellHeader.SetCellValue(bTrenutniJezik.IznosIznos)


                    For i As Integer = iSpojeneKolone + 1 To brKolona - 3
                        cellHeader = rowArtikli.CreateCell(i)
                        cellHeader.SetCellType(CellType.String)
                        cellHeader.CellStyle = cellStyleUkupnoNaslovTop
                    Next
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                    iColumn = brKolona - 2
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.Numeric)
                    cellHeader.CellStyle = cellStyleUkupnoTop
                    ' The Decimal is converted to Double because cells store numbers as Double. A
                    ' DBNull in any of these amount columns makes CDec throw, and the export
                    ' stops.
                    cellHeader.SetCellValue(CDbl(CDec(dRow("IznosPlusRabat"))))
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))

                    'redak RABAT .. UKUPNO
                    iRow = iRow + 1
                    iColumn = 0
                    rowArtikli = sheet1.CreateRow(iRow)
                    iColumn = iSpojeneKolone
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.String)
                    cellHeader.CellStyle = cellStyleUkupnoNaslov
                    cellHeader.SetCellValue(bTrenutniJezik.RabatUkupno)
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                    iColumn = brKolona - 2
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.Numeric)
                    cellHeader.CellStyle = cellStyleUkupnoNaslovTopFormat
                    cellHeader.SetCellValue(CDbl(CDec(dRow("Rabat"))))
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))

                    iRow = iRow + 1

                    If bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") Then

                        iColumn = iSpojeneKolone
                        rowArtikli = sheet1.CreateRow(iRow)
                        If bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") Then
                            cellHeader = rowArtikli.CreateCell(iColumn)
                            cellHeader.SetCellType(CellType.String)
                            cellHeader.CellStyle = cellStyleUkupnoNaslov
                            cellHeader.SetCellValue(bTrenutniJezik.PopustUkupno)
                            ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                            iColumn = brKolona - 2
                            cellHeader = rowArtikli.CreateCell(iColumn)
                            cellHeader.SetCellType(CellType.Numeric)
                            cellHeader.CellStyle = cellStyleUkupnoNaslovTopFormat
                            cellHeader.SetCellValue(CDbl(CDec(dRow("Popust"))))
                            ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))
                            iRow = iRow + 1
                        End If
                    End If
                ElseIf bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") Then

                    iColumn = 0
                    rowArtikli = sheet1.CreateRow(iRow)
                    For i As Integer = 0 To iSpojeneKolone - 1
                        cellHeader = rowArtikli.CreateCell(i)
                        cellHeader.SetCellType(CellType.String)
                        cellHeader.CellStyle = cellStyleUkupnoNaslovTop
                    Next

                    iColumn = iSpojeneKolone
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.String)
                    cellHeader.CellStyle = cellStyleUkupnoNaslovTop
                    cellHeader.SetCellValue(bTrenutniJezik.IznosIznos)

                    For i As Integer = iSpojeneKolone + 1 To brKolona - 3
                        cellHeader = rowArtikli.CreateCell(i)
                        cellHeader.SetCellType(CellType.String)
                        cellHeader.CellStyle = cellStyleUkupnoNaslovTop
                    Next
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                    iColumn = brKolona - 2
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.Numeric)
                    cellHeader.CellStyle = cellStyleUkupnoTop
                    cellHeader.SetCellValue(CDbl(CDec(dRow("IznosPlusRabat"))))

                    ' The last column gets a styled empty cell so the top border also covers the
                    ' second half of the merged value.
                    iColumn = brKolona - 1
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.String)
                    cellHeader.CellStyle = cellStyleUkupnoNaslovTop
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))

                    iRow = iRow + 1
                    iColumn = 0
                    rowArtikli = sheet1.CreateRow(iRow)


                    iColumn = iSpojeneKolone
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.String)
                    cellHeader.CellStyle = cellStyleUkupnoNaslov
                    cellHeader.SetCellValue(bTrenutniJezik.PopustUkupno)
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                    iColumn = brKolona - 2
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.SetCellType(CellType.Numeric)
                    cellHeader.CellStyle = cellStyleUkupnoNaslovTopFormat
                    cellHeader.SetCellValue(CDbl(CDec(dRow("Popust"))))
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))
                    iRow = iRow + 1
                End If

                ' Amount, tax and grand total rows always close the totals, whichever optional
                ' rows came before them.
                iColumn = 0
                rowArtikli = sheet1.CreateRow(iRow)


                iColumn = iSpojeneKolone
                cellHeader = rowArtikli.CreateCell(iColumn)
                cellHeader.SetCellType(CellType.String)
                cellHeader.CellStyle = cellStyleUkupnoNaslov
                cellHeader.SetCellValue(bTrenutniJezik.IznosUkupno)
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                iColumn = brKolona - 2
                cellHeader = rowArtikli.CreateCell(iColumn)
                cellHeader.SetCellType(CellType.Numeric)
                cellHeader.CellStyle = cellStyleUkupnoNaslovTopFormat
                cellHeader.SetCellValue(CDbl(CDec(dRow("Iznos"))))
                iColumn = brKolona - 1
                cellHeader = rowArtikli.CreateCell(iColumn)
                cellHeader.CellStyle = cellStyleUkupnoNaslovTopFormat
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))
                iRow = iRow + 1
                rowArtikli = sheet1.CreateRow(iRow)


                iColumn = iSpojeneKolone
                cellHeader = rowArtikli.CreateCell(iColumn)
                cellHeader.SetCellType(CellType.String)
                cellHeader.CellStyle = cellStyleUkupnoNaslov
                cellHeader.SetCellValue(bTrenutniJezik.PorezUkupno)
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                iColumn = brKolona - 2
                cellHeader = rowArtikli.CreateCell(iColumn)
                cellHeader.SetCellType(CellType.Numeric)
                cellHeader.CellStyle = cellStyleUkupnoNaslovTopFormat
                cellHeader.SetCellValue(CDbl(CDec(dRow("Pdv"))))
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))
                iRow = iRow + 1

                rowArtikli = sheet1.CreateRow(iRow)


                iColumn = iSpojeneKolone
                cellHeader = rowArtikli.CreateCell(iColumn)
                cellHeader.SetCellType(CellType.String)
                cellHeader.CellStyle = cellStyleUkupnoNaslov
                cellHeader.SetCellValue(bTrenutniJezik.DokumentUkupno)
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, iSpojeneKolone, brKolona - 3))

                iColumn = brKolona - 2
                cellHeader = rowArtikli.CreateCell(iColumn)
                cellHeader.SetCellType(CellType.Numeric)
                cellHeader.CellStyle = cellStyleUkupnoNaslovTopFormat
                cellHeader.SetCellValue(CDbl(CDec(dRow("Ukupno"))))
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, brKolona - 2, brKolona - 1))
            End If
            ' Moves one row past the totals; the row is still skipped when no totals were written.
            iRow = iRow + 1
            'SLOVIMA
            If bPredlozakOtpremnica.ArtikliKolonaVidljiva("Iznos") = True Then
                If bPredlozakOtpremnica.OtpremnicaIspisSlovima Then
                    iColumn = 0
                    rowArtikli = sheet1.CreateRow(iRow)
                    cellHeader = rowArtikli.CreateCell(iColumn)
                    cellHeader.CellStyle = cellStyleContentNoBorder
                    ' The grand total in words, made by KuneString with the id looked up from the
                    ' document date. The row after it is left empty.
                    cellHeader.SetCellValue("slovima : " & KuneString(CDec(dRow("Ukupno")), idJezik))
                    ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, 0, brKolona - 1))
                    iRow = iRow + 2
                End If
            End If
            'TXTDodatni
            If bPredlozakOtpremnica.OtpremnicaTXTDodatni.Length > 0 Then
                rowArtikli = sheet1.CreateRow(iRow)
                cellHeader = rowArtikli.CreateCell(0)
                Dim strTekstDodatni As String = kGlavna.DokumentDajKomentar(bPredlozakOtpremnica.OtpremnicaTXTDodatni, dRow, strBrojDokumenta, Tipovi.Class1.ArtikalDodatnoParent.otpremnica)
                cellHeader.SetCellType(CellType.String)
                cellHeader.SetCellValue(strTekstDodatni)
                cellHeader.CellStyle = cellStyleContentNoBorder
                ListaZaMerge.Add(New CellRangeAddress(iRow, iRow, 0, brKolona - 1))
                iRow = iRow + 1
            End If

            ' Merges are applied only after all cells of the sheet exist. A range the library
            ' refuses is skipped, and the rest are still merged.
            For i As Integer = 0 To ListaZaMerge.Count - 1
                Try
                    sheet1.AddMergedRegion(ListaZaMerge(i))
                Catch ex As Exception
                End Try
            Next

            iColumn = 0
        Next iFak

        ' FileMode.Create overwrites an existing file. A write error is shown in a message box,
        ' and the method returns False.
        If Not JeHtml Then
            Try
                Using file As New FileStream(strFileName, FileMode.Create)
                    hssfworkbook.Write(file)
                    file.Close()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            ' The HTML branch converts the whole workbook in memory and saves the resulting
            ' document to strFileName. Unlike the .xls branch, its errors reach the caller.
            Dim excelToHtmlConverter As New NPOI.SS.Converter.ExcelToHtmlConverter
            excelToHtmlConverter.OutputColumnHeaders = False
            excelToHtmlConverter.OutputHiddenColumns = True
            excelToHtmlConverter.OutputHiddenRows = True
            excelToHtmlConverter.OutputLeadingSpacesAsNonBreaking = False
            excelToHtmlConverter.OutputRowNumbers = True
            excelToHtmlConverter.UseDivsToSpan = True
            excelToHtmlConverter.ProcessWorkbook(hssfworkbook)
            excelToHtmlConverter.Document.Save(strFileName)
        End If
        ' Both branches end here, so True comes back after a successful .xls write or a completed
        ' HTML save.
        Return True
    End Function


End Class
