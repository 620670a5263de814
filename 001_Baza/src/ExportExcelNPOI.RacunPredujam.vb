' Builds a legacy binary Excel workbook for advance-payment invoices, with one sheet per row of
' _Tablica, and either saves it or converts it to an HTML file. All cell styles and number formats
' are created once, before the invoice loop, and every sheet shares them. For each invoice the
' loop works out the printed number and writes the partner and date block, the title, optional
' text, the items filtered from _TablicaArtikli, the totals, the amount in words, the tax recap
' from _TablicaPorezi and closing text. Merge ranges are collected in MergeCell while a sheet is
' filled and are applied only after its content is written. Layout and labels come from the
' bPredlozakAvans template, bOpcijeTvrtka and bTrenutniJezik.
Option Compare Text

Imports NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.HSSF.Util
Imports NPOI.SS.Util
Imports NPOI.SS.Formula.Eval

Imports NPOI.XSSF
Imports NPOI.XSSF.UserModel
Imports NPOI.XSSF.UserModel.Extensions
Imports NPOI.XSSF.UserModel.Helpers
Imports NPOI.SS
Imports NPOI.POIFS.FileSystem

Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.IO


Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.RtfRendering
Imports MigraDoc.Rendering

Imports Tipovi

Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Returns False only when writing the .xls file throws. In that case the message is shown
    ''' first. The HTML branch has no handler of its own, so its errors reach the caller.
    ''' </summary>
    Public Function ExcelIzvozRacunPredujam(strFileName As String, _Tablica As DataTable, _TablicaArtikli As DataTable, _TablicaPorezi As DataTable, _PrintajOsnovniJezik As Boolean, _PrintajOsnovnuValutu As Boolean, JeFiskalizacija As Boolean, bPredlozakAvans As PredlozakFaktura, Optional JeHtml As Boolean = False) As Boolean

        ' HSSFWorkbook writes the binary .xls format. The workbook is built completely in memory
        ' and is serialised only after the invoice loop.
        Dim hwb As HSSFWorkbook = New HSSFWorkbook()
        '--- Postavke dokumenta ---
        'Setting the same properties
        Dim dsi As NPOI.HPSF.DocumentSummaryInformation = NPOI.HPSF.PropertySetFactory.CreateDocumentSummaryInformation()
        ' These document summary properties are attached once to the workbook, not to each sheet.
        dsi.Company = bOpcijeTvrtka.NazivTvrtke
        hwb.DocumentSummaryInformation = dsi
        Dim si As NPOI.HPSF.SummaryInformation = NPOI.HPSF.PropertySetFactory.CreateSummaryInformation()
        si.Author = "InFarkturiranje"
        si.Title = "Račun za primljeni predujam"
        hwb.SummaryInformation = si

        ' BrojKolona is the width of the layout in columns. Totals use its last two columns
        ' (BrojKolona - 2 and BrojKolona - 1), and full-width merges end at BrojKolona - 1.
        Dim BrojKolona As Integer = FakturaPredujamBrojKolona()

        Dim sBroj As String

        ' The base language is loaded before any bTrenutniJezik label is read for headers and
        ' totals below.
        bTrenutniJezik.UcitajOsnovni()

        ' One list is reused for every sheet. It is cleared at the start of each invoice and
        ' flushed into that sheet at the end.
        Dim MergeCell As New List(Of CellRangeAddress)

        Dim _Rows() As DataRow
        ' An empty filter selects every row, sorted ascending by Broj, so sheets follow invoice
        ' number order.
        Dim _Racuni() As DataRow = _Tablica.Select(String.Empty, "Broj")

            ' The styles and fonts are created once and shared by every sheet of the workbook.
            Dim df As IDataFormat = hwb.CreateDataFormat()

            Dim cs As ICellStyle = hwb.CreateCellStyle
            ' cs is the base style for item cells and before/after text. It takes the template
            ' content font and colour, and a thin top border when item borders are on.
            cs.SetFont(KreirajFont(hwb, bPredlozakAvans.FakturaFontM, bPredlozakAvans.FakturaBojaContent))

            If bPredlozakAvans.FakturaGraniceArtikli = True Then
                cs.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
                cs.TopBorderColor = KreirajBoju(hwb, bPredlozakAvans.IspisFakturaBojaArtikli)
            End If
            cs.WrapText = True

            Dim cs_lijevo As ICellStyle = hwb.CreateCellStyle
            ' CloneStyleFrom copies font, wrap and border from cs. Only the top border is then
            ' removed, for text that should not show the item separator line.
            cs_lijevo.CloneStyleFrom(cs)
            cs_lijevo.BorderTop = NPOI.SS.UserModel.BorderStyle.None

            Dim cs_Desno As ICellStyle = hwb.CreateCellStyle
            cs_Desno.CloneStyleFrom(cs)
            ' cs_Desno is right-aligned and receives the price number format below. It is used for
            ' the recap base and tax amounts.
            cs_Desno.Alignment = HorizontalAlignment.Right

            Dim cs_Desno1 As ICellStyle = hwb.CreateCellStyle
            cs_Desno1.CloneStyleFrom(cs)
            cs_Desno1.WrapText = True

            ' The format gets one decimal point and then one "0" per configured decimal. For 2
            ' decimals it becomes "###,###,##0.00". For 0 the loop does not run and no point is
            ' added.
            Dim FormatCijena As String = "###,###,##0"
            Dim DecimaleCijena As Boolean = False
            For i As Integer = 1 To bOpcijeTvrtka.FakturaCijenaDecimala
                ' The flag makes sure the "." is appended only on the first pass.
                If DecimaleCijena = False Then
                    FormatCijena = FormatCijena & "."
                    DecimaleCijena = True
                End If

                FormatCijena = FormatCijena & "0"
            Next

            cs_Desno.DataFormat = df.GetFormat(FormatCijena)

            Dim cs_Desno_Kolicina As ICellStyle = hwb.CreateCellStyle
            cs_Desno_Kolicina.CloneStyleFrom(cs)
            cs_Desno_Kolicina.Alignment = HorizontalAlignment.Right

            ' The flag is reset so the quantity format also gets its own decimal point.
            DecimaleCijena = False

            ' The quantity format is built from the same FakturaCijenaDecimala setting as prices,
            ' so quantities show the same number of decimals.
            Dim FormatKolicina As String = "###,###,##0"
            For i As Integer = 1 To bOpcijeTvrtka.FakturaCijenaDecimala
                If DecimaleCijena = False Then
                    FormatKolicina = FormatKolicina & "."
                    DecimaleCijena = True
                End If

                FormatKolicina = FormatKolicina & "0"
            Next

            cs_Desno_Kolicina.DataFormat = df.GetFormat(FormatKolicina)

            Dim csUkupno As ICellStyle = hwb.CreateCellStyle
            Dim csUkupnoDesno As ICellStyle = hwb.CreateCellStyle
            ' Whether the total labels are bold depends on FakturaUkupnoBold. The family, size and
            ' colour always come from the template content font.
            If bPredlozakAvans.FakturaUkupnoBold Then
                csUkupnoDesno.SetFont(KreirajFont(hwb, New System.Drawing.Font(bPredlozakAvans.FakturaFontM.FontFamily, bPredlozakAvans.FakturaFontM.Size, FontStyle.Bold), bPredlozakAvans.FakturaBojaContent))
            Else
                csUkupnoDesno.SetFont(KreirajFont(hwb, New System.Drawing.Font(bPredlozakAvans.FakturaFontM.FontFamily, bPredlozakAvans.FakturaFontM.Size, FontStyle.Regular), bPredlozakAvans.FakturaBojaContent))
            End If

            csUkupnoDesno.Alignment = HorizontalAlignment.Right
            Dim csUkupnoGraniceDesno As ICellStyle = hwb.CreateCellStyle
            ' It is cloned after the font has been set so the copy inherits it. The added top
            ' border separates the first total row from the items above.
            csUkupnoGraniceDesno.CloneStyleFrom(csUkupnoDesno)
            csUkupnoGraniceDesno.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

            Dim csUkupnoDecimala As ICellStyle = hwb.CreateCellStyle
            ' The clone also carries the bold or regular font chosen above. The price format makes
            ' the Pdv and Ukupno values show the configured decimals.
            csUkupnoDecimala.CloneStyleFrom(csUkupnoDesno)
            csUkupnoDecimala.Alignment = HorizontalAlignment.Right
            csUkupnoDecimala.DataFormat = df.GetFormat(FormatCijena)

            ' csUkupno is always bold, whatever FakturaUkupnoBold says. It is the base for the
            ' bordered header style.
            csUkupno.SetFont(KreirajFont(hwb, New System.Drawing.Font(bPredlozakAvans.FakturaFontM.FontFamily, bPredlozakAvans.FakturaFontM.Size, FontStyle.Bold), bPredlozakAvans.FakturaBojaContent))



            Dim csUkupnoGornjaGranica As ICellStyle = hwb.CreateCellStyle
            ' This is used only for the Iznos value, so the first total line has a border across
            ' both the label and the value.
            csUkupnoGornjaGranica.CloneStyleFrom(csUkupnoDecimala)
            csUkupnoGornjaGranica.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

            'Ovo je za ispis u novom redu ZKI-a
            Dim csZKI As ICellStyle = hwb.CreateCellStyle
            ' The font is fixed at 8 points. Wrap is off so the long code can run past its cell
            ' instead of making the row taller.
            csZKI.SetFont(KreirajFont(hwb, New System.Drawing.Font(bPredlozakAvans.FakturaFontM.FontFamily, 8, bPredlozakAvans.FakturaFontM.Style), bPredlozakAvans.FakturaBojaContent))
            csZKI.WrapText = False

            Dim csDonjaGranica As ICellStyle = hwb.CreateCellStyle
            ' Left cells of the JIR row use this bordered copy, so the line above the totals
            ' reaches the left side of the sheet.
            csDonjaGranica.CloneStyleFrom(csZKI)
            csDonjaGranica.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

            Dim csTotalBorder As ICellStyle = hwb.CreateCellStyle
            ' csTotalBorder has borders above and below. It is used for the item column headers
            ' and the tax recap header.
            csTotalBorder.CloneStyleFrom(csUkupno)
            csTotalBorder.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
            csTotalBorder.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin

            Dim csTotalBorderDesno As ICellStyle = hwb.CreateCellStyle
            csTotalBorderDesno.CloneStyleFrom(csTotalBorder)
            csTotalBorderDesno.Alignment = HorizontalAlignment.Right

            Dim cs_Dodatno As ICellStyle = hwb.CreateCellStyle
            ' cs_Dodatno is for per-item extra text rows. It has its own font, colour and optional
            ' coloured top line.
            cs_Dodatno.SetFont(KreirajFont(hwb, bPredlozakAvans.FakturaFontDodatno, bPredlozakAvans.FakturaFontDodatnoBoja))
            cs_Dodatno.WrapText = True
            If bPredlozakAvans.FakturaArtikliDodatnoCrta Then
                cs_Dodatno.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
                cs_Dodatno.TopBorderColor = KreirajBoju(hwb, bPredlozakAvans.FakturaArtikliDodatnoCrtaBoja)
            End If

            Dim csCentrirano As ICellStyle = hwb.CreateCellStyle
            ' The title style uses the template heading font. Its centring works because the title
            ' is merged across all columns.
            csCentrirano.SetFont(KreirajFont(hwb, bPredlozakAvans.FakturaFontNaslov, bPredlozakAvans.FakturaFontDodatnoBoja))
            csCentrirano.Alignment = HorizontalAlignment.Center

            Dim csCentriranoSatMinuta As ICellStyle = hwb.CreateCellStyle
            csCentriranoSatMinuta.CloneStyleFrom(csCentrirano)
            csCentriranoSatMinuta.Alignment = HorizontalAlignment.Left
            ' Invoice dates show hours and minutes only when FakturaIspisSatMinuta is on.
            ' Otherwise they show the date alone.
            If bOpcijeTvrtka.FakturaIspisSatMinuta Then
                csCentriranoSatMinuta.DataFormat = df.GetFormat("dd.mm.yyyy hh:mm")
            Else
                csCentriranoSatMinuta.DataFormat = df.GetFormat("dd.mm.yyyy")
            End If

            'Ovo je za datum valute koji treba dodati + broj dana
            Dim csCentriranoDatumValute As ICellStyle = hwb.CreateCellStyle
            csCentriranoDatumValute.CloneStyleFrom(csCentrirano)
            ' The due date and delivery date always use the date-only format, whatever the time
            ' setting says.
            csCentriranoDatumValute.DataFormat = df.GetFormat("dd.mm.yyyy")
            csCentriranoDatumValute.Alignment = HorizontalAlignment.Left

            Dim csCentriranoLijevo As ICellStyle = hwb.CreateCellStyle
            csCentriranoLijevo.CloneStyleFrom(csCentrirano)
            csCentriranoLijevo.Alignment = HorizontalAlignment.Left
        ' Each pass produces one complete sheet. Nothing but styles and the workbook is carried
        ' from one invoice to the next.
        For x As Integer = 0 To _Racuni.Length - 1

            Dim row As DataRow = _Racuni(x)

            ' The base-currency parameter is looked up for the invoice date. It is needed later
            ' only to spell the total in words.
            Dim IDOsnovneValutePorezi As Integer = CInt(kGlavna.DajParametarOsnovneValute("Id", CDate(row.Item("Datum"))))

            MergeCell.Clear()

            ' Number priority: the fiscal number when fiscalisation is on and the field is filled,
            ' then the number/premises/device form, then the NumeriranjeRacuna scheme.
            If JeFiskalizacija AndAlso row("FiskalniBroj").ToString.Length > 0 Then
                sBroj = row("FiskalniBroj").ToString
            Else
                If bOpcijeTvrtka.FakturaIspisFiskal Then
                    ' For example, Broj 15 is printed as "15", the premises name and the device
                    ' label, joined by "/".
                    sBroj = row("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovnePredujmovi & "/" & bOpcijeTvrtka.FakturaBrojUredjajaPredujmovi
                Else
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0
                            ' "00#" pads to at least three digits, so Broj 7 gives "007" and 1234
                            ' stays "1234". It is followed by "/" and the four-digit year.
                            sBroj = Strings.Format(row.Item("Broj"), "00#") & "/" & Strings.Format(row.Item("Datum"), "yyyy")

                        Case 1
                            ' The year, "-", the two-digit month and the padded number are
                            ' concatenated, with no separator before the number.
                            sBroj = Strings.Format(row.Item("Datum"), "yyyy") & "-" & Strings.Format(row.Item("Datum"), "MM") & Strings.Format(row.Item("Broj"), "00#")

                        Case 2
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim Pom As String = bOpcijeTvrtka.NumeriranjeCustomString

                                ' The "%" lets a single-letter custom specifier such as "y" or "M"
                                ' be read as a custom format rather than a standard one. Each
                                ' token includes its angle brackets, so "<G>" cannot match inside
                                ' "<GG>".
                                Pom = Pom.Replace("<G>", Strings.Format(row.Item("Datum"), "%y"))
                                Pom = Pom.Replace("<GG>", Strings.Format(row.Item("Datum"), "yy"))
                                Pom = Pom.Replace("<GGG>", Strings.Format(row.Item("Datum"), "yyy"))
                                Pom = Pom.Replace("<GGGG>", Strings.Format(row.Item("Datum"), "yyyy"))
                                Pom = Pom.Replace("<M>", Strings.Format(row.Item("Datum"), "%M"))
                                Pom = Pom.Replace("<MM>", Strings.Format(row.Item("Datum"), "MM"))
                                Pom = Pom.Replace("<MMM>", Strings.Format(row.Item("Datum"), "MMM"))
                                Pom = Pom.Replace("<MMMM>", Strings.Format(row.Item("Datum"), "MMMM"))
                                Pom = Pom.Replace("<D>", Strings.Format(row.Item("Datum"), "%d"))
                                Pom = Pom.Replace("<DD>", Strings.Format(row.Item("Datum"), "dd"))
                                Pom = Pom.Replace("<DDD>", Strings.Format(row.Item("Datum"), "ddd"))
                                Pom = Pom.Replace("<DDDD>", Strings.Format(row.Item("Datum"), "dddd"))
                                ' "<B>" is the bare number without padding. Longer runs of B are
                                ' handled by the loop below.
                                Pom = Pom.Replace("<B>", row("Broj").ToString)

                                ' Replaces zero-padded number tokens of two or more B's. The
                                ' token with n B's is padded to n digits. For example "<BBB>"
                                ' becomes format "00#", so Broj 7 prints as "007", and "<BBBB>"
                                ' becomes "000#", printing "0007". The loop bound is read once,
                                ' from the template length after the replacements above.
                                For i As Integer = 1 To Pom.Length - 1
                                    Dim search As String = "<"

                                    For i1 As Integer = 0 To i
                                        search = search & "B"
                                    Next

                                    search = search & ">"

                                    Dim replacement = String.Empty

                                    For i1 As Integer = 0 To i - 1
                                        replacement = replacement & "0"
                                    Next

                                    replacement = replacement & "#"

                                    Pom = Pom.Replace(search, Strings.Format(row.Item("Broj"), replacement))
                                Next

                                ' A null BrojDodatno removes the "<DODATNO>" token rather than
                                ' leaving it in the number.
                                If row("BrojDodatno").Equals(DBNull.Value) = False Then
                                    Pom = Pom.Replace("<DODATNO>", row("BrojDodatno").ToString)
                                Else
                                    Pom = Pom.Replace("<DODATNO>", String.Empty)
                                End If


                                sBroj = Pom
                            Else
                                ' An empty custom template falls back to the same "00#/yyyy" form
                                ' as scheme 0.
                                sBroj = Strings.Format(row.Item("Broj"), "00#") & "/" & Strings.Format(row.Item("Datum"), "yyyy")
                            End If
                    End Select
                End If
            End If

            Dim Naslov As String = String.Empty

            If _PrintajOsnovniJezik = True Then
                ' The template title is joined directly to the number, so any space or separator
                ' before the number has to be part of the template text. When _PrintajOsnovniJezik
                ' is False, Naslov stays empty and the title row is blank.
                If bPredlozakAvans.NaslovFakturaPredujam.Length = 0 Then
                    Naslov = "RAČUN ZA PRIMLJENI PREDUJAM br. " & sBroj
                Else
                    Naslov = (bPredlozakAvans.NaslovFakturaPredujam & sBroj)
                End If

            End If

            ' Excel rejects "/" and "\" in sheet names and allows at most 31 characters. The ID
            ' suffix tells apart invoices whose numbers render the same. The cut at 30 characters
            ' is taken from the number, so that suffix is kept.
            Dim NazivSheeta As String = sBroj.Replace("/", "_").Replace("\", "_") & " (id" & row("ID").ToString & ")"
            Dim strSufiks As String = " (id" & row("ID").ToString & ")"
            ' For a suffix " (id12345)" of 10 characters, the first 20 characters of the name are
            ' kept and the suffix is appended again, giving 30. Math.Max keeps the cut at 0 for a
            ' suffix longer than 30.
            If NazivSheeta.Length > 30 Then NazivSheeta = NazivSheeta.Substring(0, Math.Max(0, 30 - strSufiks.Length)) & strSufiks

            Dim sheet As ISheet = hwb.CreateSheet(NazivSheeta)


            'Zaglavlje

            Dim RedniBroj As Integer = 2
            ' Row indexes start at 2, so the first two rows of each sheet stay empty above the
            ' partner block.
            Dim irow As IRow = sheet.CreateRow(RedniBroj)

            Dim Kolona As Integer = 0
            Dim Cell As ICell

            ' The partner block is shifted right past the visible number and code columns. With
            ' both visible, the partner is in column 2, the labels span columns 3–4 and the values
            ' start in column 5.
            If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                Kolona += 1
            End If

            If bPredlozakAvans.ArtikliKolonaVidljiva("Sifra") Then
                Kolona += 1
            End If

            irow = sheet.CreateRow(RedniBroj)
            Cell = irow.CreateCell(Kolona)

            If row("Partner").ToString.Length > 0 Then
                Cell.SetCellType(CellType.String)
                ' The partner cell is written only when there is text. The label and value cells
                ' of the row are written regardless.
                Cell.SetCellValue(row("Partner").ToString)
                Cell.CellStyle = csCentriranoLijevo
            End If

            Cell = irow.CreateCell(Kolona + 1)
            Cell.SetCellType(CellType.String)
            Cell.SetCellValue("Datum računa :")
            Cell.CellStyle = csCentriranoLijevo
            ' Each label merges two columns so that short columns can hold text such as "Datum
            ' računa :".
            MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 1, Kolona + 2))

            Cell = irow.CreateCell(Kolona + 3)
            Cell.SetCellValue(CDate(row("Datum")))
            Cell.CellStyle = csCentriranoSatMinuta
            ' The value is merged to the last column only when more than one column remains. For
            ' example, with Kolona 2 and BrojKolona 7, columns 5 and 6 are merged.
            If BrojKolona > Kolona + 4 Then
                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 3, BrojKolona - 1))
            End If

            RedniBroj += 1
            irow = sheet.CreateRow(RedniBroj)

            If row("Adresa").ToString.Length > 0 Then
                Cell = irow.CreateCell(Kolona)
                Cell.SetCellType(CellType.String)
                Cell.SetCellValue(row("Adresa").ToString)
                Cell.CellStyle = csCentriranoLijevo
            End If

            Cell = irow.CreateCell(Kolona + 1)
            Cell.SetCellType(CellType.String)
            Cell.SetCellValue(bTrenutniJezik.NacinPlacanja)
            Cell.CellStyle = csCentriranoLijevo
            MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 1, Kolona + 2))

            Cell = irow.CreateCell(Kolona + 3)
            Cell.SetCellValue(row("NacinPlacanja").ToString)
            Cell.CellStyle = csCentriranoLijevo
            If BrojKolona > Kolona + 4 Then
                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 3, BrojKolona - 1))
            End If

            RedniBroj += 1
            irow = sheet.CreateRow(RedniBroj)

            If row("Mjesto").ToString.Length > 0 Then
                Cell = irow.CreateCell(Kolona)
                Cell.SetCellType(CellType.String)

                ' A filled Drzava is placed before the city with a comma, for example "Drzava,
                ' Mjesto". A null or empty value prints the city alone.
                If IsDBNull(row("Drzava")) = False AndAlso row("Drzava").ToString.Length > 0 Then
                    Cell.SetCellValue(row("Drzava").ToString & ", " & row("Mjesto").ToString)
                Else
                    Cell.SetCellValue(row("Mjesto").ToString)
                End If

                Cell.CellStyle = csCentriranoLijevo
            End If

            Cell = irow.CreateCell(Kolona + 1)
            Cell.SetCellType(CellType.String)
            Cell.SetCellValue("Datum valute :")
            Cell.CellStyle = csCentriranoLijevo

            MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 1, Kolona + 2))

            Cell = irow.CreateCell(Kolona + 3)
            ' The due date is the invoice date plus Odgoda days, so an Odgoda of 30 moves it 30
            ' days later. It is shown with the date-only style.
            Cell.SetCellValue(CDate(row("Datum")).AddDays(CInt(row("Odgoda"))))
            Cell.CellStyle = csCentriranoDatumValute
            If BrojKolona > Kolona + 4 Then
                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 3, BrojKolona - 1))
            End If

            RedniBroj += 1

            irow = sheet.CreateRow(RedniBroj)

            ' A setting of 0 prints the MB number. Any other value prints the OIB with its
            ' language label.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If row("Maticni").ToString.Length > 0 Then
                    Cell = irow.CreateCell(Kolona)
                    Cell.SetCellType(CellType.String)
                    Cell.SetCellValue("MB : " & row("Maticni").ToString)
                    Cell.CellStyle = csCentriranoLijevo
                End If
            Else
                If row("OIB").ToString.Length > 0 Then
                    Cell = irow.CreateCell(Kolona)
                    Cell.SetCellType(CellType.String)
                    Cell.SetCellValue(bTrenutniJezik.OIB_TEXT & row("OIB").ToString)
                    Cell.CellStyle = csCentriranoLijevo
                End If
            End If

            Cell = irow.CreateCell(Kolona + 1)
            Cell.SetCellType(CellType.String)
            Cell.SetCellValue("Datum isporuke :")
            Cell.CellStyle = csCentriranoLijevo
            MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 1, Kolona + 2))

            Cell = irow.CreateCell(Kolona + 3)
            ' ToString of a null DatumIsporuke gives an empty string, and the invoice date is then
            ' used as the delivery date.
            If row("DatumIsporuke").ToString.Length > 0 Then
                Cell.SetCellValue(CDate(row("DatumIsporuke")))
            Else
                Cell.SetCellValue(CDate(row("Datum")))
            End If
            Cell.CellStyle = csCentriranoDatumValute
            If BrojKolona > Kolona + 4 Then
                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 3, BrojKolona - 1))
            End If

            ' JeDodatno records whether the partner's extra text was already placed on this row,
            ' so the next row does not print it a second time.
            Dim JeDodatno As Boolean = False


            RedniBroj += 1

            irow = sheet.CreateRow(RedniBroj)

            ' The VAT ID has priority. When it is shown, the extra text moves to its own row in
            ' column 0 below.
            If bPredlozakAvans.PrimateljPDVID AndAlso row("PorezniBroj").ToString.Length > 0 Then
                Cell = irow.CreateCell(Kolona)
                Cell.SetCellType(CellType.String)
                Cell.SetCellValue(bTrenutniJezik.PDV_ID & row("PorezniBroj").ToString)
                Cell.CellStyle = csCentriranoLijevo
            ElseIf bOpcijeTvrtka.PartnerIspisDodatno AndAlso row("Dodatno").ToString.Length > 0 Then
                Cell = irow.CreateCell(Kolona)
                Cell.SetCellType(CellType.String)
                Cell.SetCellValue(row("Dodatno").ToString)
                Cell.CellStyle = csCentriranoLijevo

                JeDodatno = True

            End If

            Cell = irow.CreateCell(Kolona + 1)
            Cell.SetCellType(CellType.String)
            Cell.SetCellValue(bTrenutniJezik.FaktureIzradioTekst)
            Cell.CellStyle = csCentriranoLijevo
            MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 1, Kolona + 2))

            Cell = irow.CreateCell(Kolona + 3)
            Cell.SetCellValue(row("Izradio").ToString)
            Cell.CellStyle = csCentriranoLijevo
            If BrojKolona > Kolona + 4 Then
                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, Kolona + 3, BrojKolona - 1))
            End If

            RedniBroj += 1

            irow = sheet.CreateRow(RedniBroj)

            ' This covers only the case where the extra text was not printed beside the VAT ID
            ' slot. It is printed at column 0, not in the shifted partner column.
            If JeDodatno = False AndAlso bOpcijeTvrtka.PartnerIspisDodatno AndAlso row("Dodatno").ToString.Length > 0 Then
                Cell = irow.CreateCell(0)
                Cell.SetCellType(CellType.String)
                Cell.SetCellValue(row("Dodatno").ToString)
                Cell.CellStyle = csCentriranoLijevo

                RedniBroj += 1
            End If

            Cell.CellStyle = csCentriranoLijevo

            ' This leaves a blank row between the partner block and the title.
            RedniBroj += 2

            irow = sheet.CreateRow(RedniBroj)
            Cell = irow.CreateCell(0)
            Cell.SetCellType(CellType.String)
            Cell.SetCellValue(Naslov)
            Cell.CellStyle = csCentrirano
            ' The title spans every layout column so the centred style centres it over the whole
            ' table.
            MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, 0, BrojKolona - 1))

            RedniBroj += 2

            irow = sheet.CreateRow(RedniBroj)

            If bPredlozakAvans.FakturaPredujamTekstPrijeArtikala.Length > 0 Then
                irow = sheet.CreateRow(RedniBroj)
                Cell = irow.CreateCell(0)

                ' The before-items text is produced from the template text together with this
                ' invoice row and its printed number. It is then merged across the full width.
                Dim TekstPrije As String = kGlavna.DokumentDajKomentar(bPredlozakAvans.FakturaPredujamTekstPrijeArtikala, row, sBroj, Class1.ArtikalDodatnoParent.Faktura_Predujam)

                Cell.SetCellType(CellType.String)
                Cell.SetCellValue(TekstPrije)
                Cell.CellStyle = cs
                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, 0, BrojKolona - 1))
                RedniBroj += 1
            End If

            irow = sheet.CreateRow(RedniBroj)
            Kolona = 0

            If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                ' Widths are in 1/256 of a character. 1024 is about 4 characters, and 256 * 70
                ' gives a 70-character name column.
                sheet.SetColumnWidth(Kolona, 1024)
                Cell = irow.CreateCell(Kolona)
                Cell.CellStyle = csTotalBorder
                Cell.SetCellValue(bTrenutniJezik.Rbr)
                Kolona += 1
            End If

            If bPredlozakAvans.ArtikliKolonaVidljiva("Sifra") Then
                sheet.SetColumnWidth(Kolona, 256 * 20)
                Cell = irow.CreateCell(Kolona)
                Cell.CellStyle = csTotalBorder
                Cell.SetCellValue(bTrenutniJezik.Sifra)
                Kolona += 1
            End If

            Cell = irow.CreateCell(Kolona)
            Cell.CellStyle = csTotalBorder
            Cell.SetCellValue(bTrenutniJezik.NazivArtikla)

            ' Naziv always exists, so its fixed 70-character width is set whatever the optional
            ' columns are.
            sheet.SetColumnWidth(Kolona, 256 * 70)
            Kolona += 1
            sheet.SetColumnWidth(Kolona, 256 * 10)
            Cell = irow.CreateCell(Kolona)
            Cell.CellStyle = csTotalBorder
            Cell.SetCellValue(bTrenutniJezik.MjernaJedinica)
            Kolona += 1

            Cell = irow.CreateCell(Kolona)
            Cell.CellStyle = csTotalBorderDesno
            Cell.SetCellValue(bTrenutniJezik.Kolicina)

            sheet.SetColumnWidth(Kolona, 256 * 10)
            Kolona += 1

            RedniBroj += 1
            ' The items for this invoice are selected by IDFakture and sorted by rbr. The filter
            ' is built from the numeric ID text of the invoice row.
            _Rows = _TablicaArtikli.Select("IDFakture = " & row("ID").ToString, "rbr")

            For i As Integer = 0 To _Rows.Length - 1

                Kolona = 0
                irow = sheet.CreateRow(RedniBroj)

                If bPredlozakAvans.ArtikliKolonaVidljiva("RedniBroj") Then
                    Cell = irow.CreateCell(Kolona)
                    Cell.CellStyle = cs
                    ' The displayed position is the loop counter plus one with a dot, not the
                    ' stored rbr value.
                    Cell.SetCellValue((i + 1).ToString & ".")
                    Kolona += 1
                End If

                If bPredlozakAvans.ArtikliKolonaVidljiva("Sifra") Then
                    Cell = irow.CreateCell(Kolona)
                    Cell.CellStyle = cs
                    Cell.SetCellValue(_Rows(i)("Sifra").ToString)
                    Kolona += 1
                End If

                Cell = irow.CreateCell(Kolona)
                Cell.CellStyle = cs
                Cell.SetCellValue(_Rows(i)("Naziv").ToString)
                Kolona += 1

                'Mjerna jedinica
                Cell = irow.CreateCell(Kolona)
                Cell.CellStyle = cs
                Cell.SetCellValue(_Rows(i)("Mjera").ToString)
                Kolona += 1

                Cell = irow.CreateCell(Kolona)
                Cell.SetCellType(CellType.Numeric)
                Cell.CellStyle = cs_Desno_Kolicina
                ' Quantities are written as numbers so the quantity format and right alignment
                ' apply.
                Cell.SetCellValue(CDec(_Rows(i)("Kolicina")))
                Kolona += 1

                RedniBroj += 1

                ' The extra text of an item gets its own row under the item and merges from column
                ' 0 to BrojKolona - 2. When the option is off or the text is empty, no row is
                ' added.
                If bPredlozakAvans.FakturaArtikliDodatno AndAlso _Rows(i)("Dodatno").ToString.Length > 0 Then
                    Kolona = 0
                    irow = sheet.CreateRow(RedniBroj)
                    Cell = irow.CreateCell(0)
                    Cell.SetCellType(CellType.String)
                    Cell.CellStyle = cs_Dodatno
                    Cell.SetCellValue(_Rows(i)("Dodatno").ToString)
                    MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, 0, BrojKolona - 2))

                    RedniBroj += 1
                End If
            Next

            Kolona = 0
            ' MergeOvdje is the column of the total labels. The tax recap starts one column to its
            ' left so that its three columns end in the last column. For example, with BrojKolona
            ' 5 the recap uses columns 2, 3 and 4.
            Dim MergeOvdje As Integer = BrojKolona - 2

            irow = sheet.CreateRow(RedniBroj)
            Cell = irow.CreateCell(Kolona)
            Cell.SetCellType(CellType.String)
            Cell.CellStyle = csDonjaGranica

            ' The JIR is printed only when it is not empty and not a run of ten dashes.
            If row("JIR").ToString.Length > 0 AndAlso row("JIR").ToString <> "----------" Then

                Cell.SetCellValue("JIR = " & row("JIR").ToString)
            End If

            ' An empty bordered cell in column 1 carries the top line across, next to the JIR
            ' cell.
            Cell = irow.CreateCell(Kolona + 1)
            Cell.SetCellType(CellType.String)
            Cell.CellStyle = csDonjaGranica

            Kolona = BrojKolona - 2
            Cell = irow.CreateCell(Kolona)
            Cell.SetCellType(CellType.String)
            Cell.CellStyle = csUkupnoGraniceDesno
            Cell.SetCellValue(bTrenutniJezik.IznosUkupno)

            Kolona = BrojKolona - 1
            Cell = irow.CreateCell(Kolona)
            Cell.SetCellType(CellType.Numeric)
            Cell.CellStyle = csUkupnoGornjaGranica

            ' Iznos, Pdv and Ukupno are read straight from the invoice row. Nothing here sums the
            ' item rows.
            Cell.SetCellValue(CDec(row("Iznos")))

            RedniBroj += 1


            irow = sheet.CreateRow(RedniBroj)

            ' The ZKI shares a row with the tax total. The cell is left out when the code is
            ' empty.
            If row("ZK").ToString.Length > 0 Then
                Kolona = 0
                Cell = irow.CreateCell(Kolona)
                Cell.SetCellType(CellType.String)
                Cell.CellStyle = csZKI
                Cell.SetCellValue("ZKI = " & row("ZK").ToString)
            End If

            Kolona = BrojKolona - 2
            Cell = irow.CreateCell(Kolona)
            Cell.SetCellType(CellType.String)
            Cell.CellStyle = csUkupnoDesno
            Cell.SetCellValue(bTrenutniJezik.PorezUkupno)

            Kolona = BrojKolona - 1
            Cell = irow.CreateCell(Kolona)
            Cell.SetCellType(CellType.Numeric)
            Cell.CellStyle = csUkupnoDecimala
            Cell.SetCellValue(CDec(row("Pdv")))

            RedniBroj += 1
            Kolona = BrojKolona - 2

            irow = sheet.CreateRow(RedniBroj)
            Cell = irow.CreateCell(Kolona)
            Cell.SetCellType(CellType.String)
            Cell.CellStyle = csUkupnoDesno
            Cell.SetCellValue(bTrenutniJezik.DokumentUkupno)

            Kolona = BrojKolona - 1
            Cell = irow.CreateCell(Kolona)
            Cell.SetCellType(CellType.Numeric)
            Cell.CellStyle = csUkupnoDecimala
            Cell.SetCellValue(CDec(row("Ukupno")))

            RedniBroj += 2

            If bPredlozakAvans.FakturaIspisSlovima = True Then
                Kolona = 0
                irow = sheet.CreateRow(RedniBroj)
                Cell = irow.CreateCell(Kolona)
                Cell.CellStyle = cs_lijevo
                ' The word form is built from Ukupno with the currency ID looked up for the
                ' invoice date. It is merged across the full width.
                Cell.SetCellValue("slovima : " & KuneString(CDec(row("Ukupno")), IDOsnovneValutePorezi))

                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, 0, BrojKolona - 1))
                RedniBroj += 2
            End If


            If bPredlozakAvans.IspisRekapitulacijaPoreza = True Then
                ' The tax rows are selected by invoice ID without a sort order. The header is
                ' written only when at least one row matches.
                Dim _Rekap() As DataRow = _TablicaPorezi.Select("IDFakture = " & row("ID").ToString)

                If _Rekap.Length > 0 Then
                    ' The recap header and rows start at MergeOvdje - 1, one column left of the
                    ' total labels.
                    Kolona = MergeOvdje - 1
                    irow = sheet.CreateRow(RedniBroj)
                    Cell = irow.CreateCell(Kolona)
                    Cell.CellStyle = csTotalBorder
                    Cell.SetCellValue("Porez")

                    Kolona = Kolona + 1
                    Cell = irow.CreateCell(Kolona)
                    Cell.CellStyle = csTotalBorder
                    Cell.SetCellValue("Osnovica")

                    Kolona = Kolona + 1
                    Cell = irow.CreateCell(Kolona)
                    Cell.CellStyle = csTotalBorder
                    Cell.SetCellValue("Iznos")

                    RedniBroj += 1

                    For y As Integer = 0 To _Rekap.Length - 1

                        Dim row1 As DataRow = _Rekap(y)

                        Kolona = MergeOvdje - 1

                        irow = sheet.CreateRow(RedniBroj)
                        Cell = irow.CreateCell(Kolona)
                        Cell.CellStyle = cs
                        Cell.SetCellValue(row1("Naziv").ToString)
                        Kolona += 1

                        Cell = irow.CreateCell(Kolona)
                        Cell.CellStyle = cs_Desno
                        ' The base and tax values use the price decimals through the cs_Desno
                        ' format.
                        Cell.SetCellValue(CDec(row1("Osnovica")))

                        Kolona += 1

                        Cell = irow.CreateCell(Kolona)
                        Cell.CellStyle = cs_Desno
                        Cell.SetCellValue(CDec(row1("Porez")))

                        RedniBroj += 1
                    Next

                End If
            End If

            If bPredlozakAvans.FakturaPredujamTekstPoslijeArtikala.Length > 0 Then
                irow = sheet.CreateRow(RedniBroj)
                Cell = irow.CreateCell(0)
                ' The closing text is built in the same way as the before-items text and is placed
                ' in column 0.
                Dim TekstPoslije As String = kGlavna.DokumentDajKomentar(bPredlozakAvans.FakturaPredujamTekstPoslijeArtikala, row, sBroj, Class1.ArtikalDodatnoParent.Faktura_Predujam)
                Cell.SetCellType(CellType.String)
                Cell.SetCellValue(TekstPoslije)

                If bPredlozakAvans.IspisRekapitulacijaPoreza = True Then
                    ' With the recap printed, column 0 gets the style without a top border.
                    ' Columns MergeOvdje - 1 to MergeOvdje + 1 get cs, and an existing cell is
                    ' reused through GetCell. When MergeOvdje is 1, column 0 is among them and
                    ' ends with cs.
                    If MergeOvdje > 0 Then
                        Cell.CellStyle = cs_lijevo
                        For k As Integer = MergeOvdje - 1 To MergeOvdje + 1
                            Cell = If(irow.GetCell(k), irow.CreateCell(k))
                            Cell.SetCellType(CellType.String)
                            Cell.CellStyle = cs
                        Next
                    Else
                        Cell.CellStyle = cs
                    End If
                Else
                    Cell.CellStyle = cs_lijevo
                End If

                ' The whole row is merged from column 0 to the last column, so the merged region
                ' shows the text from column 0.
                MergeCell.Add(New CellRangeAddress(RedniBroj, RedniBroj, 0, BrojKolona - 1))

                RedniBroj += 1
            End If

            ' Merges are added only after the sheet content is written. A region that
            ' AddMergedRegion rejects is skipped silently, and the remaining regions are still
            ' applied.
            For i As Integer = 0 To MergeCell.Count - 1
                Try
                    sheet.AddMergedRegion(MergeCell(i))
                Catch ex As Exception

                End Try
            Next

            Kolona = 0


        Next

        ' FileMode.Create overwrites any existing file with the same name. A write error is shown
        ' in a message box and the function returns False.
        If JeHtml = False Then
            Try
                ' write the workbook to the output stream
                ' close our file
                Using datoteka As New FileStream(strFileName, FileMode.Create)
                    ' The whole workbook, with every invoice sheet, is serialised in one call. The
                    ' Using block closes the stream again even if Write throws.
                    hwb.Write(datoteka)
                    datoteka.Close()
                End Using
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        Else

            ' In the HTML branch nothing is written as .xls. The converted workbook is saved to
            ' strFileName instead.
            Dim excelToHtmlConverter As New NPOI.SS.Converter.ExcelToHtmlConverter()

            ' The output keeps row numbers, hidden rows and hidden columns, and leaves out column
            ' letters. Leading spaces are not turned into non-breaking spaces, and spans are
            ' rendered with divs.
            excelToHtmlConverter.OutputColumnHeaders = False
            excelToHtmlConverter.OutputHiddenColumns = True
            excelToHtmlConverter.OutputHiddenRows = True
            excelToHtmlConverter.OutputLeadingSpacesAsNonBreaking = False
            excelToHtmlConverter.OutputRowNumbers = True
            excelToHtmlConverter.UseDivsToSpan = True

            'Load the excel book into the converter
            excelToHtmlConverter.ProcessWorkbook(hwb)

            'Save the html file; 
            excelToHtmlConverter.Document.Save(strFileName)

        End If

        ' Every path that reaches this line has written the file and returns True.
        Return True
    End Function

End Class
