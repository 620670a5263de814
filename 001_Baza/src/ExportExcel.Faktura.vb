' Builds one Excel workbook from a set of invoices, with one worksheet per invoice row in
' kPrintanje.Tablica. The cell styles are registered by name at the start, and the cells refer to
' them later by those same strings. For each invoice the code works out a display number from
' company numbering options, builds a title and sheet name, and sets the column layout. It then
' writes header data, customer details, the line items or delivery notes, the totals and an
' optional tax summary. Item and tax rows are matched to the invoice through its ID in
' TablicaArtikli and TablicaArtikli1. The document is saved once, after every sheet is built.
Imports ExcelExportLib

Partial Public Class ExportExcel

    ''' <summary>
    ''' Returns True when the workbook was saved to file_name, and False after showing the error
    ''' message when anything fails.
    ''' </summary>
    Public Function FakturaExportExcel(ByVal file_name As String, ByVal kPrintanje As Printanje) As Boolean
        Try
            Dim doc As New ExcelExportLib.ExcelDocument
            ' Each style is registered under a name through the shared AddCellStyle, and later
            ' cells select it by assigning that exact string to cellStyle, so a renamed style must
            ' be renamed at every use.
            Dim style1 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            style1.numberFormat = String.Empty
            style1.Font.Bold = True
            style1.wrapText = False
            Dim style2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolona")
            style2.numberFormat = String.Empty
            style2.Font.Bold = True
            Dim style2_1 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGore")
            style2_1.numberFormat = String.Empty
            style2_1.Font.Bold = True
            style2_1.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Drawing.Color.Black)
            style2_1.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Drawing.Color.Black)
            Dim style2_2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            style2_2.numberFormat = String.Empty
            style2_2.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Drawing.Color.Black)
            Dim style3 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            style3.numberFormat = "#,##0.00"
            style3.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            Dim style3_1 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj3")
            style3_1.numberFormat = "#,##0.000"
            style3_1.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            Dim style4 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            style4.numberFormat = "dd.MM.yyyy"
            style4.Font.Bold = True
            Dim style4_1 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            style4_1.numberFormat = "dd.MM.yyyy"
            style4_1.Font.Bold = False

            Dim style5 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            style5.numberFormat = "#,##0.00"
            style5.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            style5.Font.Bold = True

            Dim ex_red As ExcelExportLib.ExcelRow

            Dim dRow, fRow As DataRow
            Dim broj As String
            Dim naziv_rada As String
            ' The base of 8 is the index of the last item column: Naziv, Šifra, Mjera, Količina,
            ' Cijena, Rabat, Rabat (%), Cij.-Rab. and Iznos take indexes 0..8. Each optional
            ' column (purchase price, extra item text) shifts the last index by one, up to 10.
            Dim broj_kolona As Integer = 8
            If bOpcijeTvrtka.FakturaNabCijenaExcel Then
                broj_kolona += 1
            End If
            If bPredlozakFaktura.FakturaArtikliDodatno Then
                broj_kolona += 1
            End If
            Dim osnovni_broj_kolona As Integer = broj_kolona

            For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
                dRow = kPrintanje.Tablica.Rows(i)
                ' The delivery-note branch below overwrites broj_kolona with 6, so it is reset
                ' here for every invoice.
                broj_kolona = osnovni_broj_kolona

                broj = String.Empty
                ' A NumeriranjeRacuna value other than 0, 1 or 2 matches no case, and broj stays
                ' empty, so the title carries no number.
                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                    Case 0  '00#/yyyy
                        ' "00#" pads to at least three digits: Broj 5 gives "005" and Broj 1234
                        ' gives "1234", followed by "/" and the four-digit year of Datum.
                        broj = Format(dRow.Item("Broj"), "00#") & "/" & Format(dRow.Item("Datum"), "yyyy")
                    Case 1 'yyyy-MM##
                        ' Year, "-", two-digit month, then the padded number with no separator:
                        ' Broj 12 in March gives "<year>-03012".
                        broj = Format(dRow.Item("Datum"), "yyyy") & "-" & Format(dRow.Item("Datum"), "MM") & Format(dRow.Item("Broj"), "00#")
                    Case 2 'custom string
                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                            Dim tmp_str As String = bOpcijeTvrtka.NumeriranjeCustomString
                            ' Each tag includes its closing ">", so replacing "<G>" cannot touch
                            ' "<GG>" and the other length variants. The "%" prefix makes a
                            ' single-letter pattern act as a custom format rather than a standard
                            ' one.
                            tmp_str = tmp_str.Replace("<G>", Format(dRow.Item("Datum"), "%y"))
                            tmp_str = tmp_str.Replace("<GG>", Format(dRow.Item("Datum"), "yy"))
                            tmp_str = tmp_str.Replace("<GGG>", Format(dRow.Item("Datum"), "yyy"))
                            tmp_str = tmp_str.Replace("<GGGG>", Format(dRow.Item("Datum"), "yyyy"))

                            tmp_str = tmp_str.Replace("<M>", Format(dRow.Item("Datum"), "%M"))
                            tmp_str = tmp_str.Replace("<MM>", Format(dRow.Item("Datum"), "MM"))
                            tmp_str = tmp_str.Replace("<MMM>", Format(dRow.Item("Datum"), "MMM"))
                            tmp_str = tmp_str.Replace("<MMMM>", Format(dRow.Item("Datum"), "MMMM"))

                            tmp_str = tmp_str.Replace("<D>", Format(dRow.Item("Datum"), "%d"))
                            tmp_str = tmp_str.Replace("<DD>", Format(dRow.Item("Datum"), "dd"))
                            tmp_str = tmp_str.Replace("<DDD>", Format(dRow.Item("Datum"), "ddd"))
                            tmp_str = tmp_str.Replace("<DDDD>", Format(dRow.Item("Datum"), "dddd"))

                            tmp_str = tmp_str.Replace("<B>", dRow.Item("Broj").ToString)
                            ' Expands padded-number tags. Pass bBrojac builds a tag with bBrojac+1
                            ' letters B and a format of bBrojac zeros plus "#". For example, pass
                            ' 2 gives "<BBB>" with "00#", so Broj 7 becomes "007". The tag length
                            ' therefore sets the minimum digit count. The plain "<B>" tag was
                            ' already replaced above with the unpadded number.
                            For bBrojac As Integer = 1 To tmp_str.Length - 1
                                Dim bTxt As String = "<"
                                For bTmp As Integer = 0 To bBrojac
                                    bTxt &= "B"
                                Next
                                bTxt &= ">"

                                Dim bNumerocija As String = String.Empty
                                For bTmp As Integer = 0 To bBrojac - 1
                                    bNumerocija &= "0"
                                Next
                                bNumerocija &= "#"

                                tmp_str = tmp_str.Replace(bTxt, Format(dRow.Item("Broj"), bNumerocija))
                            Next
                            ' "<DODATNO>" is replaced only when BrojDodatno holds a value.
                            If Not dRow.Item("BrojDodatno").Equals(DBNull.Value) Then tmp_str = tmp_str.Replace("<DODATNO>", dRow.Item("BrojDodatno").ToString)
                            broj = tmp_str
                        Else
                            ' An empty custom pattern falls back to the same format as numbering
                            ' mode 0.
                            broj = Format(dRow.Item("Broj"), "00#") & "/" & Format(dRow.Item("Datum"), "yyyy")
                        End If
                End Select

                naziv_rada = String.Empty
                ' Sustav 0 uses the wholesale title template and any other value uses the retail
                ' one. Either way an empty template falls back to a fixed prefix followed by the
                ' number.
                If kFakture.Sustav = 0 Then
                    If bPredlozakFaktura.NaslovFaktura.Length = 0 Then
                        naziv_rada = "RAČUN br. " & broj
                    Else
                        naziv_rada = bPredlozakFaktura.NaslovFaktura & broj
                    End If
                Else
                    If bPredlozakFaktura.NaslovFakturaMalo.Length = 0 Then
                        naziv_rada = "RAČUN br. " & broj
                    Else
                        naziv_rada = bPredlozakFaktura.NaslovFakturaMalo & broj
                    End If
                End If

                ' The "/" in numbers such as "005/…" is swapped for "_", because "/" is not
                ' allowed in Excel sheet names. The ID suffix keeps sheet names distinct when two
                ' invoices share a title.
                Dim naziv_tablice As String = naziv_rada.Replace("/", "_") & " (id" & dRow.Item("ID").ToString & ")"
                ' Excel limits sheet names to 31 characters. The cut is taken from the title, so the
                ' id suffix is kept.
                Dim sufiks As String = " (id" & dRow.Item("ID").ToString & ")"
                ' Example: with ID 123 the suffix " (id123)" has 8 characters. A longer name keeps
                ' its first 22 characters and then the suffix, giving exactly 30. Math.Max keeps
                ' the Substring length from going negative for very long IDs.
                If naziv_tablice.Length > 30 Then naziv_tablice = naziv_tablice.Substring(0, Math.Max(0, 30 - sufiks.Length)) & sufiks
                Dim ex_tabela As ExcelExportLib.ExcelTable = doc.AddTable(naziv_tablice)
                With ex_tabela
                    ' The delivery-note layout uses 7 equal columns (indexes 0..6), one for each
                    ' of its 7 heading cells.
                    If CInt(dRow.Item("Dostavnice")) = 1 Then
                        broj_kolona = 6
                        For j As Integer = 0 To broj_kolona
                            .AddColumn(False, 100)
                        Next
                    Else
                        ' The loop adds broj_kolona+1 columns. Select Case takes the first match,
                        ' so columns 0 and 1 are wide, the last column is 100, the one before it
                        ' is 75, and the rest are 65.
                        For j As Integer = 0 To broj_kolona
                            Select Case j
                                Case 0 To 1
                                    .AddColumn(False, 100)
                                Case broj_kolona
                                    .AddColumn(False, 100)
                                Case broj_kolona - 1
                                    .AddColumn(False, 75)
                                Case Else
                                    .AddColumn(False, 65)
                            End Select
                        Next
                    End If
                    ex_red = .AddRow
                    ' Skipping broj_kolona cells places the link cell in the last column of the
                    ' sheet.
                    ex_red.SkipCell(broj_kolona)
                    ' The link style is registered here, on every pass, before its first use on
                    ' the next line.
                    Dim st = ExcelExportLib.ExcelCellStyle.AddCellStyle("Style_HyperLink")
                    st.excelStyleName = "Hyperlink"
                    st.Font.Color = Drawing.Color.Gray
                    st.Font.VerticalAlign = eFontVerticalAlign.superscript
                    st.wrapText = False
                    ex_red.AddCell("inFarkturiranje 1.0", "http://www.invoicing-app.example").cellStyle = "Style_HyperLink"

                    ex_red = ex_tabela.AddRow
                    ex_red.AddCell(naziv_rada).cellStyle = "Naslov"

                    ex_red = .AddRow
                    ex_red.AddCell("Datum računa :")
                    ex_red.AddCell(ExcelExportLib.eDateType.Date, CDate(dRow.Item("Datum"))).cellStyle = "DatumBold"

                    ex_red = .AddRow
                    ex_red.AddCell("Datum valute :")
                    ' The due date is the invoice date plus Odgoda days: an invoice with Odgoda 30
                    ' is due 30 days after Datum.
                    ex_red.AddCell(ExcelExportLib.eDateType.Date, CDate(dRow.Item("Datum")).AddDays(CInt(dRow.Item("Odgoda")))).cellStyle = "DatumBold"

                    ex_red = .AddRow
                    ex_red.AddCell("Sustav :")
                    If kFakture.Sustav = 0 Then
                        ex_red.AddCell("Veleprodaja")
                    Else
                        ex_red.AddCell("Maloprodaja")
                    End If


                    ex_red = .AddRow
                    ex_red.AddCell("Kupac :")
                    If Not IsDBNull(dRow.Item("Partner")) Then
                        ex_red.AddCell(dRow.Item("Partner").ToString).cellStyle = "Naslov"
                    End If

                    ' Address, place, registration number and extra text each get their own row
                    ' only when the field is not DBNull. The value goes in the second column,
                    ' under the customer name.
                    If Not IsDBNull(dRow.Item("Adresa")) Then
                        ex_red = .AddRow
                        ex_red.AddCell(String.Empty)
                        ex_red.AddCell(dRow.Item("Adresa").ToString).cellStyle = "Naslov"
                    End If
                    If Not IsDBNull(dRow.Item("Mjesto")) Then
                        ex_red = .AddRow
                        ex_red.AddCell(String.Empty)
                        ex_red.AddCell(dRow.Item("Mjesto").ToString).cellStyle = "Naslov"
                    End If
                    ' PartnerIspisMBOIB 0 prints the Maticni number with an "MB : " label. Any
                    ' other value prints the OIB with the label text from the current language.
                    If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                        If Not IsDBNull(dRow.Item("Maticni")) Then
                            ex_red = .AddRow
                            ex_red.AddCell(String.Empty)
                            ex_red.AddCell("MB : " & dRow.Item("Maticni").ToString).cellStyle = "Naslov"
                        End If
                    Else
                        If Not IsDBNull(dRow.Item("OIB")) Then
                            ex_red = .AddRow
                            ex_red.AddCell(String.Empty)
                            ex_red.AddCell(bTrenutniJezik.OIB_TEXT & dRow.Item("OIB").ToString).cellStyle = "Naslov"
                        End If
                    End If
                    If bOpcijeTvrtka.PartnerIspisDodatno Then
                        If Not dRow.Item("Dodatno").Equals(DBNull.Value) Then
                            ex_red = .AddRow
                            ex_red.AddCell(String.Empty)
                            ex_red.AddCell(dRow.Item("Dodatno").ToString).cellStyle = "Naslov"
                        End If
                    End If
                    ex_red = .AddRow
                    ' The heading cells here must follow the same order and optional columns as
                    ' the item cells written below, or values will sit under the wrong headings.
                    If CInt(dRow.Item("Dostavnice")) = 0 Then
                        ex_red.AddCell("Naziv artikla").cellStyle = "HeaderKolonaGore"
                        If bPredlozakFaktura.FakturaArtikliDodatno Then
                            ex_red.AddCell("Dodatno").cellStyle = "HeaderKolonaGore"
                        End If
                        ex_red.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Mjera").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Količina").cellStyle = "HeaderKolonaGore"
                        If bOpcijeTvrtka.FakturaNabCijenaExcel Then
                            ex_red.AddCell("Nab. cijena").cellStyle = "HeaderKolonaGore"
                        End If
                        ex_red.AddCell("Cijena").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Rabat").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Rabat (%)").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Cij.-Rab.").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Iznos").cellStyle = "HeaderKolonaGore"
                    Else
                        ex_red.AddCell("Broj otpremnice").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Datum").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Iznos").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Rabat").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Ukupno").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Porez").cellStyle = "HeaderKolonaGore"
                        ex_red.AddCell("Sveukupno").cellStyle = "HeaderKolonaGore"
                    End If

                    ' DataTable.Select filters the items to this invoice's ID and sorts them by
                    ' rbr, so rows appear in line-number order.
                    Dim stavke As DataRow() = kPrintanje.TablicaArtikli.Select("IDFakture = " & dRow.Item("ID").ToString, "rbr")
                    ' The closing border and the three total rows are written only when the
                    ' invoice has at least one item or delivery note.
                    If stavke.Length > 0 Then
                        For j As Integer = 0 To stavke.Length - 1
                            fRow = stavke(j)
                            ex_red = .AddRow
                            If CInt(dRow.Item("Dostavnice")) = 0 Then
                                ex_red.AddCell(fRow.Item("Naziv").ToString)
                                ' When the extra-text column is enabled but this item has no text,
                                ' SkipCell still uses up that column, so later cells stay under
                                ' their headings.
                                If bPredlozakFaktura.FakturaArtikliDodatno AndAlso Not fRow.Item("Dodatno").Equals(DBNull.Value) AndAlso fRow.Item("Dodatno").ToString.Length > 0 Then
                                    ex_red.AddCell(fRow.Item("Dodatno").ToString)
                                ElseIf bPredlozakFaktura.FakturaArtikliDodatno Then
                                    ex_red.SkipCell()
                                End If
                                ex_red.AddCell(fRow.Item("Sifra").ToString)
                                ex_red.AddCell(fRow.Item("Mjera").ToString)
                                ex_red.AddCell(CDec(fRow.Item("Kolicina"))).cellStyle = "Broj3"
                                If bOpcijeTvrtka.FakturaNabCijenaExcel Then
                                    ex_red.AddCell(CDec(fRow.Item("NabCijena"))).cellStyle = "Broj2"
                                End If
                                ex_red.AddCell(CDec(fRow.Item("Cijena"))).cellStyle = "Broj2"
                                ' The discount column shows the total for the line, not for one
                                ' unit. For example, RabatIznos 2.50 with Kolicina 4 shows 10.00.
                                ex_red.AddCell(CDec(fRow.Item("RabatIznos")) * CDec(fRow.Item("Kolicina"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("RabatPosto"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("RabCijena"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("Iznos"))).cellStyle = "Broj2"
                            Else
                                ' In the delivery-note layout the item table's fields fill the
                                ' delivery-note columns in order: Kolicina under "Iznos", Cijena
                                ' under "Rabat", and so on up to RabCijena under "Sveukupno".
                                ex_red.AddCell("Otpremnica br." & fRow.Item("Sifra").ToString)
                                ex_red.AddCell(eDateType.Date, CDate(fRow.Item("Datum"))).cellStyle = "Datum"
                                ex_red.AddCell(CDec(fRow.Item("Kolicina"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("Cijena"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("RabatPosto"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("RabatIznos"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("RabCijena"))).cellStyle = "Broj2"
                            End If
                        Next
                        ex_red = .AddRow
                        ' An empty cell in every defined column carries the bottom border that
                        ' closes the item table, whatever the layout width.
                        For j As Integer = 0 To ex_tabela.columns.Count - 1
                            ex_red.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                        Next
                        ex_red = .AddRow
                        ' Skipping broj_kolona-1 cells puts each label in the next-to-last column
                        ' and its amount in the last column.
                        ex_red.SkipCell(broj_kolona - 1)
                        ex_red.AddCell("UKUPNO :").cellStyle = "HeaderKolona"
                        ex_red.AddCell(CDec(dRow.Item("Iznos"))).cellStyle = "Broj2Bold"

                        ex_red = .AddRow
                        ex_red.SkipCell(broj_kolona - 1)
                        ex_red.AddCell("POREZ :").cellStyle = "HeaderKolona"
                        ex_red.AddCell(CDec(dRow.Item("Pdv"))).cellStyle = "Broj2Bold"

                        ex_red = .AddRow
                        ex_red.SkipCell(broj_kolona - 1)
                        ex_red.AddCell("SVEUKUPNO :").cellStyle = "HeaderKolona"
                        ex_red.AddCell(CDec(dRow.Item("Ukupno"))).cellStyle = "Broj2Bold"

                    End If
                    ' The tax summary comes after one empty spacer row. It has three columns with
                    ' one row per tax entry for this invoice from TablicaArtikli1. The closing
                    ' border row is written even when no tax rows match.
                    If bPredlozakFaktura.IspisRekapitulacijaPoreza Then
                        ex_tabela.AddRow()
                        Dim poreziStavke As DataRow() = kPrintanje.TablicaArtikli1.Select("IDFakture = " & dRow.Item("ID").ToString)
                        If poreziStavke.Length > 0 Then
                            ex_red = .AddRow
                            ex_red.AddCell("Porez").cellStyle = "HeaderKolonaGore"
                            ex_red.AddCell("Osnovica").cellStyle = "HeaderKolonaGore"
                            ex_red.AddCell("Iznos").cellStyle = "HeaderKolonaGore"

                            For iTmp As Integer = 0 To poreziStavke.Length - 1
                                ex_red = .AddRow
                                fRow = poreziStavke(iTmp)
                                ex_red.AddCell(fRow.Item("Naziv").ToString)
                                ex_red.AddCell(CDec(fRow.Item("Osnovica"))).cellStyle = "Broj2"
                                ex_red.AddCell(CDec(fRow.Item("Porez"))).cellStyle = "Broj2"
                            Next
                        End If
                        ex_red = .AddRow
                        ex_red.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                        ex_red.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                        ex_red.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                    End If
                End With

            Next
            ' Save runs only after every invoice sheet has been built. An exception from any
            ' earlier step jumps to Catch, so Save is never reached.
            doc.Save(file_name)
            Return True
        Catch ex As Exception
            ' Every failure, from a missing column to an invalid cast or a save error, ends here.
            ' The user sees only the exception message, and the caller gets False.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            Return False
        End Try

    End Function
End Class
