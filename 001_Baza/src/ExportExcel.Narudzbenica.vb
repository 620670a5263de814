' Builds an Excel workbook from kPrintanje and saves it to file_name, with one worksheet for each
' row of kPrintanje.Tablica. The function first registers named cell styles. For each header row
' it then writes a title, dates, partner lines, an optional text block before the list, a header
' line, the matching rows from kPrintanje.TablicaArtikli, and an optional text block after them.
' Which columns appear depends on flags in bPredlozakNarudzbenica. The texts use values from
' bOpcijeTvrtka. The workbook is written only after every sheet has been built, and any exception
' ends the export with a message box and a False result.
Imports ExcelExportLib
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Tipovi
Imports Tipovi.TipDokumenta

Partial Public Class ExportExcel

    ''' <summary>
    ''' Returns True only when every sheet was built and Save completed. An exception at any step,
    ''' such as a DBNull passed to CDate or CDec, skips Save, so no file is written, and the
    ''' function returns False.
    ''' </summary>
    Public Function NarudzbenicaExportExcel(ByVal file_name As String, ByVal kPrintanje As Printanje) As Boolean
        Try

            Dim excelFile As New ExcelExportLib.ExcelDocument
            Dim style As ExcelExportLib.ExcelCellStyle

            ' Styles are registered by name here. Cells later point to them by the same string
            ' through cellStyle, so a renamed style must also be renamed at every use.
            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Dodatni")
            style.numberFormat = String.Empty
            style.wrapText = True
            style.vertical = eVerticalAlignment.Center

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            style.numberFormat = String.Empty
            style.Font.Bold = True
            style.wrapText = False

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolona")
            style.numberFormat = String.Empty
            style.Font.Bold = True

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGore")
            style.numberFormat = String.Empty
            style.Font.Bold = True
            style.AddBorder(eBorderPosition.Top,
                            eBorderStyle.Continuous,
                            eBorderWeight.Medium,
                            Color.Black)

            style.AddBorder(eBorderPosition.Bottom,
                            eBorderStyle.Continuous,
                            eBorderWeight.Medium,
                            Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            style.numberFormat = String.Empty
            style.AddBorder(eBorderPosition.Bottom,
                            eBorderStyle.Continuous,
                            eBorderWeight.Medium,
                            Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            style.numberFormat = "#,##0.00"
            style.horizontal = 1

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj3")
            style.numberFormat = "#,##0.000"
            style.horizontal = 1

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            style.numberFormat = "dd.MM.yyyy"
            style.Font.Bold = True

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            style.numberFormat = "dd.MM.yyyy"
            style.Font.Bold = False

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            style.numberFormat = "#,##0.00"
            style.horizontal = 1
            style.Font.Bold = True


            ' Counts the table columns. Name and quantity are always present, which gives the
            ' starting 2, and each enabled optional column adds 1. For example, with Sifra and
            ' NabavnaCijena on and Dodatno off the count is 4. This number must match the columns
            ' added in the With block, because it sets the hyperlink offset, the merge widths of
            ' the text blocks and the blank cells after the list.
            Dim kolona_ukupno As Integer = 2

            Dim row1 As ExcelExportLib.ExcelRow
            If bPredlozakNarudzbenica.NarudzbenicaArtikliDodatno Then
                kolona_ukupno += 1
            End If
            If bPredlozakNarudzbenica.NarudzbenicaArtikliSifra Then
                kolona_ukupno += 1
            End If
            If bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena Then
                kolona_ukupno += 1
            End If

            Dim dr, dr2 As DataRow
            ' Each header row becomes its own worksheet. The row ID links it to its item rows.
            For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1

                dr = kPrintanje.Tablica.Rows(i)

                Dim narudzbenica As String = String.Empty


                '1) sastavi string narudzbenica
                narudzbenica = Format(dr.Item("Broj"), "00#") & "/" & Format(dr.Item("Datum"), "yyyy")
                ' narudzbenica is the number padded by "00#" to at least three digits, then a
                ' slash and the four-digit year of Datum. For example, Broj 7 gives "007/"
                ' followed by the year.
                Dim title_narudzbenica As String = String.Empty

                ' An empty template title falls back to the built-in prefix. Otherwise the
                ' template title is placed directly before the number, with no separator added.
                If bPredlozakNarudzbenica.NaslovNarudzbenica.Length = 0 Then
                    'default
                    title_narudzbenica = "Narudžbenica br." & narudzbenica
                Else
                    title_narudzbenica = bPredlozakNarudzbenica.NaslovNarudzbenica & narudzbenica
                End If
                ' Slashes are replaced because Excel does not allow "/" in sheet names. The "
                ' (idN)" suffix keeps names distinct when two rows produce the same title.
                Dim sheetName As String = title_narudzbenica.Replace("/", "_") & " (id" & dr.Item("ID").ToString & ")"
                ' Cut to 30 characters to stay under Excel's 31-character limit on sheet names. The
                ' cut is taken from the title, so the ID suffix is kept.
                If (sheetName.Length > 30) Then
                    Dim sufiks As String = " (id" & dr.Item("ID").ToString & ")"
                    ' Example: with ID 15 the suffix " (id15)" has 7 characters, so the first 23
                    ' characters of the title are kept, giving exactly 30. Math.Max keeps the
                    ' length at zero or more when the suffix alone is 30 characters or longer.
                    sheetName = sheetName.Substring(0, Math.Max(0, 30 - sufiks.Length)) & sufiks
                End If
                Dim table_data As ExcelExportLib.ExcelTable = excelFile.AddTable(sheetName)

                With table_data
                    ' Column order is name, optional code, optional extra text, quantity, optional
                    ' price. The header row and each item row add their cells in this same order
                    ' under the same flags, so all three places must change together.
                    .AddColumn(False, 200) '1

                    If (bPredlozakNarudzbenica.NarudzbenicaArtikliSifra) Then
                        .AddColumn(False, 85)
                    End If
                    If (bPredlozakNarudzbenica.NarudzbenicaArtikliDodatno) Then
                        .AddColumn(False, 200)
                    End If
                    .AddColumn(False, 85)

                    If (bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena) Then
                        .AddColumn(False, 85)
                    End If


                    'hyperlik
                    row1 = table_data.AddRow
                    ' Moves the link cell kolona_ukupno cells along the first row, past the data
                    ' columns.
                    row1.SkipCell(kolona_ukupno)

                    ' This style is registered again on every pass of the loop, once per sheet.
                    Dim style_link As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Style_HyperLink")
                    style_link.excelStyleName = "Hyperlink"
                    style_link.Font.Color = System.Drawing.Color.Gray
                    style_link.Font.VerticalAlign = 2 'eFontVerticalAlign.Baseline
                    style_link.wrapText = False
                    row1.AddCell("inFarkturiranje 1.0", "http://www.product-site.example").cellStyle = "Style_HyperLink"


                    'treci red naziv narudzbenica
                    row1 = .AddRow
                    row1.AddCell(title_narudzbenica).cellStyle = "Naslov"

                    row1 = table_data.AddRow
                    row1.AddCell("Datum :")
                    ' CDate raises an exception if Datum is DBNull, and the outer handler then
                    ' aborts the whole export.
                    row1.AddCell(eDateType.Date, CDate(dr.Item("Datum"))).cellStyle = "DatumBold"

                    row1 = table_data.AddRow
                    row1.AddCell("Vrijedi do :")
                    ' The validity date is Datum plus Odgoda days, so Odgoda 30 gives a date 30
                    ' days later. Unlike the text blocks below, this line does not check Odgoda
                    ' for DBNull.
                    row1.AddCell(eDateType.Date, CDate(dr.Item("Datum")).AddDays(CInt(dr.Item("Odgoda")))).cellStyle = "DatumBold"


                    '4) naziv partnera
                    row1 = table_data.AddRow()
                    ' Partner details use two columns: a label in the first and the value in the
                    ' second. The following lines put an empty first cell so their values line up
                    ' under the partner name.
                    row1.AddCell("Dobavljač :")
                    If (Not IsDBNull(dr.Item("Partner"))) Then
                        row1.AddCell(dr.Item("Partner").ToString).cellStyle = "Naslov"
                    End If

                    '5) row2=adresa
                    If (Not IsDBNull(dr.Item("Adresa"))) Then
                        row1 = table_data.AddRow()
                        row1.AddCell(String.Empty)
                        row1.AddCell(dr.Item("Adresa").ToString).cellStyle = "Naslov"
                    End If

                    '6) row3=grad,ptt
                    If (Not IsDBNull(dr.Item("Mjesto"))) Then
                        row1 = table_data.AddRow()
                        row1.AddCell(String.Empty)
                        row1.AddCell(dr.Item("Mjesto").ToString).cellStyle = "Naslov"
                    End If

                    '7) ispisati MB ili OIB ide zasebni red
                    If (bOpcijeTvrtka.PartnerIspisMBOIB) = 0 Then
                        If (Not IsDBNull(dr.Item("Maticni"))) Then
                            row1 = table_data.AddRow()
                            row1.AddCell(String.Empty)
                            row1.AddCell("MB : " & dr.Item("Maticni").ToString).cellStyle = "Naslov"
                        End If
                    Else
                        If (Not IsDBNull(dr.Item("OIB"))) Then
                            row1 = table_data.AddRow()
                            row1.AddCell(String.Empty)
                            row1.AddCell(bTrenutniJezik.OIB_TEXT & dr.Item("OIB").ToString).cellStyle = "Naslov"
                        End If
                    End If

                    '8) ispis dodatnog partnera

                    If (bOpcijeTvrtka.PartnerIspisDodatno) Then
                        If Not (dr.Item("Dodatno").Equals(DBNull.Value)) Then
                            row1 = table_data.AddRow()
                            row1.AddCell(String.Empty)
                            row1.AddCell(dr.Item("Dodatno").ToString).cellStyle = "Naslov"
                        End If
                    End If

                    ' This row holds either the text block before the list or, when there is none,
                    ' the "Popis artikala :" label.
                    row1 = table_data.AddRow

                    ' The text is used only when it is neither DBNull nor empty. Each placeholder
                    ' is replaced with String.Replace, which is case-sensitive, so a placeholder
                    ' that differs in case stays in the output unchanged.
                    If (Not dr.Item("TekstPrije").Equals(DBNull.Value)) AndAlso (dr.Item("TekstPrije").ToString.Length <> 0) Then
                        '1) zamjena teksta
                        Dim tekstPoslije As String = dr.Item("TekstPrije").ToString.Replace("<BROJ>", narudzbenica)

                        'ovisno o prODGODI...
                        If Not (IsDBNull(dr.Item("Odgoda"))) Then
                            ' For example, Odgoda 30 turns "<ODGODA_DAN>" into "30".
                            tekstPoslije = tekstPoslije.Replace("<ODGODA_DAN>", CInt(dr.Item("Odgoda")).ToString)
                            If tekstPoslije.Contains("<ODGODA_DATUM>") Then
                                ' The date is computed only when its placeholder appears, and it
                                ' is written as dd.MM.yyyy.
                                tekstPoslije = tekstPoslije.Replace("<ODGODA_DATUM>", Format(CDate(dr.Item("Datum")).AddDays(CInt(dr.Item("Odgoda"))), "dd.MM.yyyy"))
                            End If

                            tekstPoslije = tekstPoslije.Replace("<VRIJEDI_DAN>", CInt(dr.Item("Odgoda")).ToString)
                            If tekstPoslije.Contains("<VRIJEDI_DATUM>") Then
                                tekstPoslije = tekstPoslije.Replace("<VRIJEDI_DATUM>", Format(CDate(dr.Item("Datum")).AddDays(CInt(dr.Item("Odgoda"))), "dd.MM.yyyy"))
                            End If
                        End If

                        ' These placeholders take company settings from bOpcijeTvrtka and are the
                        ' same for every sheet.
                        tekstPoslije = tekstPoslije.Replace("<ZIRO>", bOpcijeTvrtka.Ziro)
                        tekstPoslije = tekstPoslije.Replace("<IBAN>", bOpcijeTvrtka.IBAN)
                        tekstPoslije = tekstPoslije.Replace("<SWIFT>", bOpcijeTvrtka.SWIFT)
                        tekstPoslije = tekstPoslije.Replace("<BANKA>", bOpcijeTvrtka.Banka)
                        tekstPoslije = tekstPoslije.Replace("<MATICNI>", bOpcijeTvrtka.MB)
                        tekstPoslije = tekstPoslije.Replace("<NAZIV_TVRTKE>", bOpcijeTvrtka.NazivTvrtke)
                        tekstPoslije = tekstPoslije.Replace("<ADRESA>", bOpcijeTvrtka.DajPunuAdresu)
                        tekstPoslije = tekstPoslije.Replace("<WEB>", bOpcijeTvrtka.WEB)
                        tekstPoslije = tekstPoslije.Replace("<EMAIL>", bOpcijeTvrtka.Mail)
                        tekstPoslije = tekstPoslije.Replace("<FAX>", bOpcijeTvrtka.Fax)
                        tekstPoslije = tekstPoslije.Replace("<TELEFON>", bOpcijeTvrtka.Telefon)
                        tekstPoslije = tekstPoslije.Replace("<MOBITEL>", bOpcijeTvrtka.Mobitel)
                        ' A DBNull comment removes the placeholder instead of leaving it in the
                        ' text.
                        If (Not dr.Item("Komentar").Equals(DBNull.Value)) Then
                            tekstPoslije = tekstPoslije.Replace("<KOMENTAR>", dr.Item("Komentar").ToString)
                        Else
                            tekstPoslije = tekstPoslije.Replace("<KOMENTAR>", String.Empty)
                        End If
                        Dim c As ExcelExportLib.ExcelCell = row1.AddCell(tekstPoslije)
                        ' The text cell spans all table columns: the cell itself plus
                        ' kolona_ukupno - 1 more. With 4 columns that is 3 extra.
                        c._cellMergeAcros = kolona_ukupno - 1

                        ' Splitting on the characters of NewLine treats CR and LF as separate
                        ' separators. "a" CR LF "b" therefore gives 3 pieces, so lines can be
                        ' larger than the number of visible lines.
                        Dim lines As Integer = tekstPoslije.Split(System.Environment.NewLine.ToCharArray).Length

                        c.cellStyle = "Dodatni"
                        ' The cell merges downward over lines rows. The loop below then adds that
                        ' many rows, so the next content starts below the merged area, and the
                        ' extra row after it holds the list label.
                        c._cellMergeDown = lines

                        For cnt As Integer = 1 To lines
                            row1 = table_data.AddRow
                        Next
                        row1 = table_data.AddRow
                    End If

                    ' The label goes into the row added just above, or into the row added before
                    ' the text block when that block was skipped.
                    row1.AddCell("Popis artikala :")

                    'naslovna linija

                    row1 = table_data.AddRow

                    ' The header cells follow the column order set by AddColumn, with the bold top
                    ' and bottom border style.
                    row1.AddCell(bPredlozakNarudzbenica.NarudzbenicaArtikliKolonaNaziv).cellStyle = "HeaderKolonaGore"
                    If (bPredlozakNarudzbenica.NarudzbenicaArtikliSifra) Then
                        row1.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                    End If
                    If (bPredlozakNarudzbenica.NarudzbenicaArtikliDodatno) Then
                        row1.AddCell("Dodatno").cellStyle = "HeaderKolonaGore"
                    End If

                    row1.AddCell("Količina").cellStyle = "HeaderKolonaGore"
                    If (bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena) Then
                        row1.AddCell(bPredlozakNarudzbenica.NarudzbenicaArtikliKolonaNabavnaCijena).cellStyle = "HeaderKolonaGore"
                    End If


                    ' Selects the item rows whose IDFakture equals this row's ID, sorted by rbr.
                    ' The ID is built into the filter text as it is.
                    Dim Artikli() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & dr.Item("ID").ToString, "rbr")

                    'linije artikala
                    If Artikli.Length > 0 Then
                        For artCounter As Integer = 0 To Artikli.Length - 1
                            dr2 = Artikli(artCounter)
                            row1 = table_data.AddRow

                            row1.AddCell(dr2("Naziv").ToString)

                            If (bPredlozakNarudzbenica.NarudzbenicaArtikliSifra) Then
                                row1.AddCell(dr2("Sifra").ToString)
                            End If
                            If (bPredlozakNarudzbenica.NarudzbenicaArtikliDodatno) Then
                                row1.AddCell(dr2("Dodatno").ToString)
                            End If

                            ' Quantity is converted with CDec, so a DBNull quantity raises an
                            ' exception. A DBNull price is shown as "---" instead.
                            row1.AddCell(CDec(dr2("Kolicina"))).cellStyle = "Broj3"
                            If (bPredlozakNarudzbenica.NarudzbenicaArtikliNabavnaCijena) Then
                                If Not (dr2("Cijena").Equals(DBNull.Value)) Then
                                    row1.AddCell(CDec(dr2("Cijena"))).cellStyle = "Broj2"
                                Else
                                    row1.AddCell("---")
                                End If
                            End If

                        Next
                        'final row
                        row1 = table_data.AddRow

                        ' The closing row draws a bottom border under every column in
                        ' table_data.columns, which holds the columns added at the start of the
                        ' With block.
                        For j As Integer = 0 To table_data.columns.Count - 1
                            row1.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                        Next j

                        row1 = table_data.AddRow

                        ' Adds kolona_ukupno - 1 empty cells to make a spacer row before the text
                        ' after the list.
                        For b As Integer = 0 To kolona_ukupno - 2
                            row1.AddCell(String.Empty)
                        Next
                        row1 = table_data.AddRow

                        ' The text after the list goes through the same placeholder steps as the
                        ' text before it. A placeholder added to one block must also be added to
                        ' the other.
                        If (Not dr.Item("TekstPoslije").Equals(DBNull.Value)) AndAlso (dr.Item("TekstPoslije").ToString.Length <> 0) Then
                            '1) zamjena teksta
                            Dim tekstPoslije As String = dr.Item("TekstPoslije").ToString.Replace("<BROJ>", narudzbenica)

                            'ovisno o prODGODI...
                            If Not (IsDBNull(dr.Item("Odgoda"))) Then
                                tekstPoslije = tekstPoslije.Replace("<ODGODA_DAN>", CInt(dr.Item("Odgoda")).ToString)
                                If tekstPoslije.Contains("<ODGODA_DATUM>") Then
                                    tekstPoslije = tekstPoslije.Replace("<ODGODA_DATUM>", Format(CDate(dr.Item("Datum")).AddDays(CInt(dr.Item("Odgoda"))), "dd.MM.yyyy"))
                                End If
                                tekstPoslije = tekstPoslije.Replace("<VRIJEDI_DAN>", CInt(dr.Item("Odgoda")).ToString)
                                If tekstPoslije.Contains("<VRIJEDI_DATUM>") Then
                                    tekstPoslije = tekstPoslije.Replace("<VRIJEDI_DATUM>", Format(CDate(dr.Item("Datum")).AddDays(CInt(dr.Item("Odgoda"))), "dd.MM.yyyy"))
                                End If
                            End If

                            tekstPoslije = tekstPoslije.Replace("<ZIRO>", bOpcijeTvrtka.Ziro)
                            tekstPoslije = tekstPoslije.Replace("<IBAN>", bOpcijeTvrtka.IBAN)
                            tekstPoslije = tekstPoslije.Replace("<SWIFT>", bOpcijeTvrtka.SWIFT)
                            tekstPoslije = tekstPoslije.Replace("<BANKA>", bOpcijeTvrtka.Banka)
                            tekstPoslije = tekstPoslije.Replace("<MATICNI>", bOpcijeTvrtka.MB)
                            tekstPoslije = tekstPoslije.Replace("<NAZIV_TVRTKE>", bOpcijeTvrtka.NazivTvrtke)
                            tekstPoslije = tekstPoslije.Replace("<ADRESA>", bOpcijeTvrtka.DajPunuAdresu)
                            tekstPoslije = tekstPoslije.Replace("<WEB>", bOpcijeTvrtka.WEB)
                            tekstPoslije = tekstPoslije.Replace("<EMAIL>", bOpcijeTvrtka.Mail)
                            tekstPoslije = tekstPoslije.Replace("<FAX>", bOpcijeTvrtka.Fax)
                            tekstPoslije = tekstPoslije.Replace("<TELEFON>", bOpcijeTvrtka.Telefon)
                            tekstPoslije = tekstPoslije.Replace("<MOBITEL>", bOpcijeTvrtka.Mobitel)

                            If (Not dr.Item("Komentar").Equals(DBNull.Value)) Then
                                tekstPoslije = tekstPoslije.Replace("<KOMENTAR>", dr.Item("Komentar").ToString)
                            Else
                                tekstPoslije = tekstPoslije.Replace("<KOMENTAR>", String.Empty)
                            End If

                            Dim c As ExcelExportLib.ExcelCell = row1.AddCell(tekstPoslije)
                            ' As in the block before the list, the cell spans all columns and
                            ' merges down over the counted lines.
                            c._cellMergeAcros = kolona_ukupno - 1

                            Dim lines As Integer = tekstPoslije.Split(System.Environment.NewLine.ToCharArray).Length

                            c.cellStyle = "Dodatni"
                            c._cellMergeDown = lines
                            ' Adds rows under the merged cell so the sheet's last content does not
                            ' overlap it.
                            For j As Integer = 1 To lines
                                row1 = table_data.AddRow
                            Next

                            row1 = table_data.AddRow
                        End If
                    End If
                End With

            Next

            ' The workbook is saved once, after all sheets are built.
            excelFile.Save(file_name)
            Return True
        Catch ex As Exception
            ' The error text is shown in a critical message box, and the False result tells the
            ' caller that the file was not saved.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            Return False
        End Try
    End Function

End Class
