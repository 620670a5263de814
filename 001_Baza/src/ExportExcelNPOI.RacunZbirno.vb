' Exports a set of invoices as one summary sheet, either as a legacy binary .xls workbook or as
' HTML converted from that workbook. ExcelIzvozRacunZbirno builds the cell styles from the invoice
' template settings and writes a header row. It then writes one row per invoice, sorted by Broj.
' For each row it works out the displayed invoice number and computes goods and service margins
' from the invoice's article rows. FakturaBrojKolona counts the article-table columns the template
' makes visible. Option Compare Text makes the "=" string comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.Drawing
Imports System.IO
Imports NPOI.HPSF
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.Converter
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports Raverus.FiskalizacijaDEV

Partial Public Class ExportExcelNPOI
#Region "Fakture"

    ''' <summary>
    ''' Each optional column the template marks visible adds one, and four columns are always
    ''' counted. There are ten optional names, so the result ranges from 4 (none visible) to 14 (all
    ''' visible). For example, with only Sifra and Rabat visible it returns 6.
    ''' </summary>
    Private Function FakturaBrojKolona() As Integer
        Dim cnt = 0

        If bPredlozakFaktura.ArtikliKolonaVidljiva("RedniBroj") Then cnt += 1
        If bPredlozakFaktura.ArtikliKolonaVidljiva("Sifra") Then cnt += 1

        'dodano bezpovratno... mora bit zbog PDV-a
        cnt += 1

        If bPredlozakFaktura.ArtikliKolonaVidljiva("KataloskiBroj") Then cnt += 1
        If bPredlozakFaktura.ArtikliKolonaVidljiva("Mjera") Then cnt += 1
        'VPC i MPC 
        cnt += 1
        cnt += 1

        If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") Then cnt += 1
        If bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") Then cnt += 1
        If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then cnt += 1
        If bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Then cnt += 1
        If bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") Then cnt += 1
        If bPredlozakFaktura.ArtikliKolonaVidljiva("PoreznaStopa") Then cnt += 1

        'PDV i ukupno
        cnt += 1

        Return cnt
    End Function
#End Region

    'ova fja se koristi za zbirni izvoz iz moda Racuni... tako da samo jedan zaglavlje artikla(recnike s porezima i artiklima)
    Public Function ExcelIzvozRacunZbirno(ByVal strFileName As String, ByVal _Tablica As DataTable,
                                          ByVal _TablicaArtikli As DataTable, ByVal _TablicaPorezi As DataTable,
                                          ByVal _PrintajOsnovniJezik As Boolean, ByVal _PrintajOsnovnuValutu As Boolean,
                                          ByVal JeFiskalizacija As Boolean, Optional JeHtml As Boolean = False) As Boolean

        ' The workbook is the binary .xls (HSSF) format, and strFileName is used exactly as given.
        ' The method returns False only when writing the .xls file fails. Every other path returns
        ' True.
        Dim workbook As HSSFWorkbook = New HSSFWorkbook()

        'DocumentSummaryInformation
        Dim dsi As DocumentSummaryInformation = PropertySetFactory.CreateDocumentSummaryInformation()
        ' These lines only set document properties in the file's metadata. They do not change any
        ' cell content.
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        workbook.DocumentSummaryInformation = dsi

        'SummaryInformation
        Dim si As SummaryInformation = PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Račun"
        workbook.SummaryInformation = si

        'osnovni jezik
        bTrenutniJezik.UcitajOsnovni()

        ' Holds the number of the invoice currently being written. It is assigned inside the loop
        ' and then copied into the row's FiskalniBroj column.
        Dim FiskalniBroj As String
        Dim lstCelije As List(Of CellRangeAddress) = New List(Of CellRangeAddress)
        ' The only sheet. Row 0 stays empty, the header goes in row 1 and invoices start at row 2.
        Dim StranicaKorijen As ISheet = workbook.CreateSheet("RAČUNI")

        ' GetFormat on this object returns the index of an existing format string or registers a
        ' new one in the workbook.
        Dim numberFormat As IDataFormat = workbook.CreateDataFormat

        '-----------------------------------STILOVI---------------------------------------
        'Normalni stil
        Dim stilArtikliNormalni As ICellStyle = workbook.CreateCellStyle
        stilArtikliNormalni.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontM, bPredlozakFaktura.FakturaBojaContent))
        If bPredlozakFaktura.FakturaGraniceArtikli Then
            stilArtikliNormalni.BorderTop = BorderStyle.Thin
            stilArtikliNormalni.TopBorderColor = KreirajBoju(workbook, bPredlozakFaktura.IspisFakturaBojaArtikli)
        End If
        stilArtikliNormalni.WrapText = True

        'Normalni stil bez top bordera
        Dim stilArtikliNormalniNoBottom As ICellStyle = workbook.CreateCellStyle
        stilArtikliNormalniNoBottom.CloneStyleFrom(stilArtikliNormalni)
        stilArtikliNormalniNoBottom.BorderTop = BorderStyle.None

        'Normalni stil decimalni
        Dim stilArtikliNormalniDecimalni As ICellStyle = workbook.CreateCellStyle
        stilArtikliNormalniDecimalni.CloneStyleFrom(stilArtikliNormalni)
        stilArtikliNormalniDecimalni.Alignment = HorizontalAlignment.Right

        'normalni stil sa wrap text
        Dim stilArtikliNormalniWrap As ICellStyle = workbook.CreateCellStyle
        stilArtikliNormalniWrap.CloneStyleFrom(stilArtikliNormalni)
        stilArtikliNormalniWrap.WrapText = True

        ' Builds the price format: a grouped integer part, then a point and one zero per
        ' configured decimal. For example, FakturaCijenaDecimala = 2 gives "###,###,##0.00". With
        ' 0 the loop does not run and no point is added.
        Dim strFormatCijena As String = "###,###,##0"
        ' This flag makes sure the decimal point is appended only once, before the first zero.
        Dim Tocka As Boolean = False
        For i = 1 To bOpcijeTvrtka.FakturaCijenaDecimala
            If Not Tocka Then
                strFormatCijena &= "."
                Tocka = True
            End If
            strFormatCijena &= "0"
        Next
        stilArtikliNormalniDecimalni.DataFormat = numberFormat.GetFormat(strFormatCijena)

        'stil za desni clean
        Dim stilArtikliClean As ICellStyle = workbook.CreateCellStyle
        ' Built by the same rule as the price format above, so it gets the same format string and
        ' right alignment.
        stilArtikliClean.CloneStyleFrom(stilArtikliNormalni)
        stilArtikliClean.Alignment = HorizontalAlignment.Right
        Tocka = False
        Dim strFormatCijenaCLean As String = "###,###,##0"
        For i = 1 To bOpcijeTvrtka.FakturaCijenaDecimala
            If Not Tocka Then
                strFormatCijenaCLean &= "."
                Tocka = True
            End If
            strFormatCijenaCLean &= "0"
        Next
        stilArtikliClean.DataFormat = numberFormat.GetFormat(strFormatCijenaCLean)

        'ukupno
        Dim stilArtikliUkupnoNoBorderBoldCurr As ICellStyle = workbook.CreateCellStyle
        Dim stilArtikliUkupnoNoBorderBoldCurrFont As ICellStyle = workbook.CreateCellStyle
        If bPredlozakFaktura.FakturaUkupnoBold Then
            stilArtikliUkupnoNoBorderBoldCurrFont.SetFont(KreirajFont(workbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))
        Else
            stilArtikliUkupnoNoBorderBoldCurrFont.SetFont(KreirajFont(workbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Regular), bPredlozakFaktura.FakturaBojaContent))
        End If

        stilArtikliUkupnoNoBorderBoldCurrFont.Alignment = HorizontalAlignment.Right
        Dim stilArtikliUkupnoTop As ICellStyle = workbook.CreateCellStyle
        stilArtikliUkupnoTop.CloneStyleFrom(stilArtikliUkupnoNoBorderBoldCurrFont)
        stilArtikliUkupnoTop.BorderTop = BorderStyle.Thin

        'ukupno za fkiranje
        Dim stilArtikliUkupnoNoBorderBoldCurrFontFiskal As ICellStyle = workbook.CreateCellStyle
        ' A copy of the totals style that also applies the price number format.
        stilArtikliUkupnoNoBorderBoldCurrFontFiskal.CloneStyleFrom(stilArtikliUkupnoNoBorderBoldCurrFont)
        stilArtikliUkupnoNoBorderBoldCurrFontFiskal.Alignment = HorizontalAlignment.Right
        stilArtikliUkupnoNoBorderBoldCurrFontFiskal.DataFormat = numberFormat.GetFormat(strFormatCijena)

        'ukupno no border
        stilArtikliUkupnoNoBorderBoldCurr.SetFont(KreirajFont(workbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, bPredlozakFaktura.FakturaFontM.Size, FontStyle.Bold), bPredlozakFaktura.FakturaBojaContent))

        ' The same totals style with the price format, plus a thin top border.
        Dim stilArtikliUkupnoTopFooter As ICellStyle = workbook.CreateCellStyle
        stilArtikliUkupnoTopFooter.CloneStyleFrom(stilArtikliUkupnoNoBorderBoldCurrFontFiskal)
        stilArtikliUkupnoTopFooter.BorderTop = BorderStyle.Thin


        'Footer
        Dim stilArtikliFooter As ICellStyle = workbook.CreateCellStyle
        ' The footer keeps the template font's family and style but fixes the size at 8 points.
        stilArtikliFooter.SetFont(KreirajFont(workbook, New Font(bPredlozakFaktura.FakturaFontM.FontFamily, 8, bPredlozakFaktura.FakturaFontM.Style), bPredlozakFaktura.FakturaBojaContent))
        stilArtikliFooter.WrapText = True
        Dim stilArtikliFooterTop As ICellStyle = workbook.CreateCellStyle
        stilArtikliFooterTop.CloneStyleFrom(stilArtikliFooter)
        stilArtikliFooterTop.BorderTop = BorderStyle.Thin

        'Header
        Dim stilArtikliHeader As ICellStyle = workbook.CreateCellStyle
        ' The header style takes the bold font of stilArtikliUkupnoNoBorderBoldCurr and adds thin
        ' top and bottom borders. The header row cells below use it.
        stilArtikliHeader.CloneStyleFrom(stilArtikliUkupnoNoBorderBoldCurr)
        stilArtikliHeader.BorderBottom = BorderStyle.Thin
        stilArtikliHeader.BorderTop = BorderStyle.Thin
        Dim stilArtikliHeaderGrupa As ICellStyle = workbook.CreateCellStyle
        stilArtikliHeaderGrupa.CloneStyleFrom(stilArtikliHeader)
        stilArtikliHeaderGrupa.Alignment = HorizontalAlignment.Right

        Dim stilArtikliDodatno As ICellStyle = workbook.CreateCellStyle
        stilArtikliDodatno.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontDodatno, bPredlozakFaktura.FakturaFontDodatnoBoja))
        stilArtikliDodatno.WrapText = True

        ' The optional separator line on the additional-text style is drawn only when the template
        ' enables it, in the template's colour.
        If bPredlozakFaktura.FakturaArtikliDodatnoCrta Then
            stilArtikliDodatno.BorderTop = BorderStyle.Thin
            stilArtikliDodatno.TopBorderColor = KreirajBoju(workbook, bPredlozakFaktura.FakturaArtikliDodatnoCrtaBoja)
        End If

        'Podaci o kupcu
        Dim stilKupac As ICellStyle = workbook.CreateCellStyle
        stilKupac.SetFont(KreirajFont(workbook, bPredlozakFaktura.FakturaFontNaslov, bPredlozakFaktura.FakturaFontDodatnoBoja))
        stilKupac.Alignment = HorizontalAlignment.Center

        Dim stilKupacDatum As ICellStyle = workbook.CreateCellStyle
        stilKupacDatum.CloneStyleFrom(stilKupac)
        stilKupacDatum.Alignment = HorizontalAlignment.Left
        ' Whether the customer date shows hours and minutes depends on FakturaIspisSatMinuta. In
        ' "dd.mm.yyyy" the mm is read as month, because it does not follow an hour.
        If bOpcijeTvrtka.FakturaIspisSatMinuta Then
            stilKupacDatum.DataFormat = numberFormat.GetFormat("dd.mm.yyyy hh:mm")
        Else
            stilKupacDatum.DataFormat = numberFormat.GetFormat("dd.mm.yyyy")

        End If

        Dim stilKupacDatumSamoDatum As ICellStyle = workbook.CreateCellStyle
        stilKupacDatumSamoDatum.CloneStyleFrom(stilKupac)
        stilKupacDatumSamoDatum.DataFormat = numberFormat.GetFormat("dd.mm.yyyy")
        stilKupacDatumSamoDatum.Alignment = HorizontalAlignment.Left

        Dim stilKupacVrijeme As ICellStyle = workbook.CreateCellStyle
        stilKupacVrijeme.CloneStyleFrom(stilKupac)
        stilKupacVrijeme.Alignment = HorizontalAlignment.Left

        ' This style is used for the Datum cell of every data row. Data dates therefore get the
        ' header's bold font and borders, with a date-only format.
        Dim stilArtikliHeaderGrupaDate As ICellStyle = workbook.CreateCellStyle
        stilArtikliHeaderGrupaDate.CloneStyleFrom(stilArtikliHeader)
        stilArtikliHeaderGrupaDate.DataFormat = numberFormat.GetFormat("dd.mm.yyyy")
        stilArtikliHeaderGrupaDate.Alignment = HorizontalAlignment.Left

        'racuni
        Dim rowsRacuni As DataRow() = _Tablica.Select(String.Empty, "Broj")
        Dim iCol As Integer = 0
        ' Each header block below creates column iCol in row 1, sets its width and writes a
        ' caption. Width is in 1/256ths of a character, so 256 * 10 means ten characters.
        Dim iRow As IRow = StranicaKorijen.CreateRow(1)

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Dim Celija As ICell = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Broj")
        iCol += 1

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Datum")
        iCol += 1

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Kupac")
        iCol += 1

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Iznos")
        iCol += 1

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Rabat")
        iCol += 1

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Popust")
        iCol += 1

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Ukupno")
        iCol += 1


        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Porez")
        iCol += 1

        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Sveukupno")
        iCol += 1


        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        Celija.SetCellValue("Marža artikli")
        iCol += 1


        iRow.CreateCell(iCol) 'default
        StranicaKorijen.SetColumnWidth(iCol, 256 * 10)
        Celija = iRow.CreateCell(iCol)
        Celija.CellStyle = stilArtikliHeader
        ' Marža usluge is the last column, index 10. iCol is not advanced here, and the data rows
        ' use the same eleven positions, 0 to 10.
        Celija.SetCellValue("Marža usluge")

        ' One sheet row per invoice, in the sorted order produced above.
        For j = 0 To rowsRacuni.Length - 1
            Dim rowRacuni As DataRow = rowsRacuni(j)

            Dim IDValute As Integer = CInt(kGlavna.DajParametarOsnovneValute("Id", CDate(rowRacuni("Datum"))))
            lstCelije.Clear()

            iCol = 0
            ' The margins are reset for every invoice, so each row shows only that invoice's own
            ' articles.
            Dim margaArtikli As Decimal = 0
            Dim margaUsluge As Decimal = 0

            'Fiskalni Broj
            If JeFiskalizacija AndAlso rowRacuni("FiskalniBroj").ToString.Length > 0 Then
                FiskalniBroj = rowRacuni("FiskalniBroj").ToString
            Else
                If bOpcijeTvrtka.FakturaIspisFiskal Then
                    ' Sustav 0 uses the Veleprodaja premises and device settings, and any other
                    ' value uses the Maloprodaja ones. For example, Broj 15 becomes "15/" +
                    ' premises name + "/" + device number.
                    If kFakture.Sustav = 0 Then
                        FiskalniBroj = rowRacuni("Broj").ToString &
                                                            "/" &
                                                            bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja &
                                                            "/" &
                                                            bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja
                    Else
                        FiskalniBroj = rowRacuni("Broj").ToString &
                                                            "/" &
                                                            bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja &
                                                            "/" &
                                                            bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja
                    End If
                    rowRacuni("FiskalniBroj") = FiskalniBroj
                Else
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        'vodeci nula/godina
                        Case NumColNum.Broj_Godina
                            ' "00#" pads to at least three digits, so Broj 7 gives "007/" followed
                            ' by the four-digit year. Broj 1234 stays "1234".
                            FiskalniBroj = Format(rowRacuni("Broj"), "00#") & "/" & Format(rowRacuni("Datum"), "yyyy")
                        'godina-mjesec-broj
                        Case NumColNum.Godina_Mjesec_Broj
                            ' There is no separator between the month and the number. Broj 7 in
                            ' March gives the four-digit year, then "-03007".
                            FiskalniBroj = Format(rowRacuni("Datum"), "yyyy") & "-" & Format(rowRacuni("Datum"), "MM") & Format(rowRacuni("Broj"), "00#")
                        'Custom
                        Case NumColNum.CustomString
                            ' An empty custom template falls back to the number/year format used
                            ' in the else branch below.
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim strBroj As String = bOpcijeTvrtka.NumeriranjeCustomString
                                ' Tokens include their angle brackets, so "<G>" never matches
                                ' inside "<GG>" and the order of these replacements does not
                                ' matter. The "%" makes a single letter a custom specifier, so <G>
                                ' gives the year without padding (a year ending in 05 gives "5").
                                strBroj = strBroj.Replace("<G>", Format(rowRacuni("Datum"), "%y"))
                                strBroj = strBroj.Replace("<GG>", Format(rowRacuni("Datum"), "yy"))
                                strBroj = strBroj.Replace("<GGG>", Format(rowRacuni("Datum"), "yyy"))
                                strBroj = strBroj.Replace("<GGGG>", Format(rowRacuni("Datum"), "yyyy"))
                                ' <M> gives the month without padding. MMM and MMMM give the
                                ' abbreviated and full month names in the current culture.
                                strBroj = strBroj.Replace("<M>", Format(rowRacuni("Datum"), "%M"))
                                strBroj = strBroj.Replace("<MM>", Format(rowRacuni("Datum"), "MM"))
                                strBroj = strBroj.Replace("<MMM>", Format(rowRacuni("Datum"), "MMM"))
                                strBroj = strBroj.Replace("<MMMM>", Format(rowRacuni("Datum"), "MMMM"))
                                ' <D> and <DD> give the day of the month. DDD and DDDD give the
                                ' abbreviated and full day names.
                                strBroj = strBroj.Replace("<D>", Format(rowRacuni("Datum"), "%d"))
                                strBroj = strBroj.Replace("<DD>", Format(rowRacuni("Datum"), "dd"))
                                strBroj = strBroj.Replace("<DDD>", Format(rowRacuni("Datum"), "ddd"))
                                strBroj = strBroj.Replace("<DDDD>", Format(rowRacuni("Datum"), "dddd"))
                                ' <B> inserts the number with no padding at all.
                                strBroj = strBroj.Replace("<B>", rowRacuni("Broj").ToString)
                                ' Replaces every <BB…> token, from two B's up, with the
                                ' number zero-padded to the count of B's. Pass xx looks for
                                ' xx+1 B's and uses a format of xx zeros plus "#". For
                                ' example, number 7 with <BBBB> gives "0007", and 12345 with
                                ' <BBB> gives "12345". The bound
                                ' is read once at loop entry and is always above any token
                                ' length, since a token with n B's is n+2 characters long.
                                For xx = 1 To strBroj.Length - 1
                                    Dim strTmp1 As String = "<"
                                    Dim strTmp2 As String
                                    'originalstring
                                    For qq = 0 To xx
                                        strTmp1 &= "B"
                                    Next
                                    strTmp1 &= ">"
                                    'zamjenastring
                                    strTmp2 = String.Empty
                                    For qq = 0 To xx - 1
                                        strTmp2 &= "0"
                                    Next
                                    strTmp2 &= "#"
                                    strBroj = strBroj.Replace(strTmp1, Format(rowRacuni("Broj"), strTmp2))
                                Next
                                'kontrolni kbroj
                                If Not rowRacuni("BrojDodatno").Equals(DBNull.Value) Then
                                    strBroj = strBroj.Replace("<DODATNO>", rowRacuni("BrojDodatno").ToString)
                                Else
                                    strBroj = strBroj.Replace("<DODATNO>", String.Empty)
                                End If
                                FiskalniBroj = strBroj
                            Else
                                FiskalniBroj = Format(rowRacuni("Broj"), "00#") & "/" & Format(rowRacuni("Datum"), "yyyy")
                            End If
                    End Select
                    ' The composed number is stored in the row so that the Broj cell below, which
                    ' reads the column, shows it.
                    rowRacuni("FiskalniBroj") = FiskalniBroj
                End If
            End If

            Dim strNaslov As String = String.Empty
            If _PrintajOsnovniJezik Then
                If kFakture.Sustav = 0 Then
                    If bPredlozakFaktura.NaslovFaktura.Length = 0 Then
                        strNaslov = "RAČUN br. " & FiskalniBroj
                    Else
                        strNaslov = bPredlozakFaktura.NaslovFaktura & FiskalniBroj
                    End If
                Else
                    If bPredlozakFaktura.NaslovFakturaMalo.Length = 0 Then
                        strNaslov = "RAČUN br. " & FiskalniBroj
                    Else
                        strNaslov = bPredlozakFaktura.NaslovFakturaMalo & FiskalniBroj
                    End If
                End If
            Else
                If bTrenutniJezik.BrojRacuna.Length > 0 Then
                    strNaslov = bTrenutniJezik.BrojRacuna & FiskalniBroj
                Else
                    strNaslov = bPredlozakFaktura.NaslovFakturaMalo & FiskalniBroj
                End If
            End If

            ' Invoice j goes to sheet row j + 2. For example, the first invoice (j = 0) lands on
            ' row 2, directly under the header in row 1.
            iRow = StranicaKorijen.CreateRow(j + 2)
            'Broj
            Dim Celija1 As ICell = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.String)
            ' The text is read back from the row's FiskalniBroj column, which the branches above
            ' fill in.
            Celija1.SetCellValue(rowRacuni("FiskalniBroj").ToString)
            Celija1.CellStyle = stilArtikliNormalni
            iCol += 1

            'Datum
            Celija1 = iRow.CreateCell(iCol)
            ' The date is stored as a numeric date value and shown through the date-only format of
            ' stilArtikliHeaderGrupaDate.
            Celija1.SetCellValue(CDate(rowRacuni("Datum")))
            Celija1.CellStyle = stilArtikliHeaderGrupaDate
            iCol += 1

            'Kupac
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.String)
            Celija1.SetCellValue(rowRacuni("Partner").ToString)
            Celija1.CellStyle = stilArtikliNormalni
            iCol += 1

            'Iznos
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            ' Header captions do not match source column names one to one. Iznos shows
            ' IznosPlusRabat, Ukupno shows Iznos, Porez shows Pdv and Sveukupno shows Ukupno. CDec
            ' throws on DBNull, and the Decimal value is stored in the cell as a Double.
            Celija1.SetCellValue(CDec(rowRacuni("IznosPlusRabat")))
            iCol += 1

            'Rabat
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            Celija1.SetCellValue(CDec(rowRacuni("Rabat")))
            iCol += 1

            'popust
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            Celija1.SetCellValue(CDec(rowRacuni("Popust")))
            iCol += 1

            'Iznos osnovica
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            Celija1.SetCellValue(CDec(rowRacuni("Iznos")))
            iCol += 1

            'porez
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            Celija1.SetCellValue(CDec(rowRacuni("Pdv")))
            iCol += 1

            'fak. iznos
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            Celija1.SetCellValue(CDec(rowRacuni("Ukupno")))
            iCol += 1

            'izracuj marze
            'artikli
            Dim rowsArtikli As DataRow() = _TablicaArtikli.Select("IDFakture = " & rowRacuni("ID").ToString, "rbr")

            For q = 0 To rowsArtikli.Length - 1

                ' For goods (artikal "1"), the margin is Iznos minus purchase price times
                ' quantity. For example, Iznos 120, NabCijena 40 and Kolicina 2 add 40. Rows with
                ' an empty NabCijena are skipped. For services (artikal "0"), the whole Iznos
                ' counts. Any other artikal value adds nothing.
                If rowsArtikli(q)("artikal").ToString = "1" AndAlso rowsArtikli(q)("NabCijena").ToString.Length > 0 Then
                    Dim NabCijena As Decimal = CDec(rowsArtikli(q)("NabCijena")) * CDec(rowsArtikli(q)("Kolicina"))
                    margaArtikli += (CDec(rowsArtikli(q)("Iznos")) - NabCijena)
                End If
                If rowsArtikli(q)("artikal").ToString = "0" Then
                    margaUsluge += CDec(rowsArtikli(q)("Iznos"))
                End If
            Next

            'artikli provizija
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            Celija1.SetCellValue(margaArtikli)
            iCol += 1
            'usluge
            Celija1 = iRow.CreateCell(iCol)
            Celija1.SetCellType(CellType.Numeric)
            Celija1.CellStyle = stilArtikliNormalniDecimalni
            Celija1.SetCellValue(margaUsluge)
        Next


        ' The binary file path catches write errors itself. The HTML path below has no handler, so
        ' its exceptions reach the caller.
        If Not JeHtml Then
            Try
                ' FileMode.Create overwrites an existing file. A write error is shown in
                ' a message box and the function returns False.
                Using fstream As New FileStream(strFileName, FileMode.Create)
                    workbook.Write(fstream)
                    fstream.Close()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else
            ' Renders the built workbook to HTML with row numbers but without column letters.
            ' Hidden rows and columns are included.
            Dim excelConverter = New ExcelToHtmlConverter With {
                .OutputColumnHeaders = False,
                .OutputHiddenColumns = True,
                .OutputHiddenRows = True,
                .OutputLeadingSpacesAsNonBreaking = False,
                .OutputRowNumbers = True,
                .UseDivsToSpan = True
                }

            excelConverter.ProcessWorkbook(workbook)
            ' The converter's Document is an XML document, and Save writes it to strFileName as
            ' given.
            excelConverter.Document.Save(strFileName)
        End If

        Return True
    End Function

End Class
