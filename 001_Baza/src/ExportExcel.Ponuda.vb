' Writes quotes into an Excel workbook, one worksheet per row of the print table, and saves it to
' the given path. Named cell styles are registered first and later applied to cells by those same
' name strings, so a renamed style must be renamed at every use. For each quote the code derives a
' display label from the company numbering setting and builds a sheet name from it. It then writes
' the header and customer block, and lists the quote's items and totals, taking the items from the
' items table by matching quote ID. Any exception is shown in a message box and makes the result
' False.
Imports ExcelExportLib

Partial Public Class ExportExcel

#Region "PONUDA"

    ''' <summary>
    ''' Returns True once the workbook is saved. The item columns, the header cells and the totals
    ''' rows all depend on iBrojKolona, so changing the column set means changing all three
    ''' together.
    ''' </summary>
    Public Function PonudaExportExcel(ByVal file_name As String, ByVal kPrintanje As Printanje) As Boolean
        Try
            Dim doc As New ExcelExportLib.ExcelDocument
            Dim style As ExcelExportLib.ExcelCellStyle

            ' Styles are created through the shared AddCellStyle call, not through doc, and cells
            ' refer to them only by name, such as "Naslov" below.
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
            style.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Drawing.Color.Black)
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Drawing.Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            style.numberFormat = String.Empty
            style.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Medium, Drawing.Color.Black)

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            style.numberFormat = "#,##0.00"
            style.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj3")
            style.numberFormat = "#,##0.000"
            style.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            style.numberFormat = "dd.MM.yyyy"
            style.Font.Bold = True

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            style.numberFormat = "dd.MM.yyyy"
            style.Font.Bold = False

            style = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            style.numberFormat = "#,##0.00"
            style.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            style.Font.Bold = True

            Dim rw As ExcelExportLib.ExcelRow
            ' iBrojKolona is the index of the last column, not the count. The loop at 133 creates
            ' iBrojKolona + 1 columns, which is 9, or 10 when the extra item text column is
            ' enabled, matching the header cells at 198 to 207.
            Dim iBrojKolona As Integer = 8
            If (bPredlozakPonuda.PonudaArtikliDodatno = True) Then iBrojKolona += 1

            Dim DRow As DataRow
            Dim sOznaka As String
            Dim sNaziv_tbl As String
            Dim t_xls As ExcelExportLib.ExcelTable
            Dim DRowAtk As DataRow
            For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
                DRow = kPrintanje.Tablica.Rows(i)
                sOznaka = String.Empty
                ' Only the values 0, 1 and 2 set a label. Any other numbering value leaves sOznaka
                ' empty, so the title is the prefix alone.
                Select Case bOpcijeTvrtka.NumeriranjeRacuna

                    Case 0 'GODINA/BROJ
                        ' "00#" pads the number to at least three digits, so Broj 7 gives "007"
                        ' followed by a slash and the four-digit year.
                        sOznaka = Format(DRow("Broj"), "00#") & "/" & Format(DRow("Datum"), "yyyy")

                    Case 1 'GODINA-MJESEC-BROJ
                        ' The month is followed directly by the padded number with no separator,
                        ' so Broj 7 in month 03 ends in "03007".
                        sOznaka = Format(DRow("Datum"), "yyyy") & "-" & Format(DRow("Datum"), "MM") & Format(DRow("Broj"), "00#")

                    Case 2 'CUSTOM
                        If (bOpcijeTvrtka.NumeriranjeCustomString.Length > 0) Then
                            sOznaka = bOpcijeTvrtka.NumeriranjeCustomString

                            ' The "%" prefix makes a single-letter pattern a custom format rather
                            ' than a standard one, so "<G>" gets the year without padding. Each
                            ' tag includes its angle brackets, so "<G>" never matches inside
                            ' "<GG>".
                            sOznaka = sOznaka.Replace("<G>", Format(DRow("Datum"), "%y"))
                            sOznaka = sOznaka.Replace("<GG>", Format(DRow("Datum"), "yy"))
                            sOznaka = sOznaka.Replace("<GGG>", Format(DRow("Datum"), "yyy"))
                            sOznaka = sOznaka.Replace("<GGGG>", Format(DRow("Datum"), "yyyy"))

                            sOznaka = sOznaka.Replace("<M>", Format(DRow("Datum"), "%M"))
                            sOznaka = sOznaka.Replace("<MM>", Format(DRow("Datum"), "MM"))
                            sOznaka = sOznaka.Replace("<MMM>", Format(DRow("Datum"), "MMM"))
                            sOznaka = sOznaka.Replace("<MMMM>", Format(DRow("Datum"), "MMMM"))

                            sOznaka = sOznaka.Replace("<D>", Format(DRow("Datum"), "%d"))
                            sOznaka = sOznaka.Replace("<DD>", Format(DRow("Datum"), "dd"))
                            sOznaka = sOznaka.Replace("<DDD>", Format(DRow("Datum"), "ddd"))
                            sOznaka = sOznaka.Replace("<DDDD>", Format(DRow("Datum"), "dddd"))

                            sOznaka = sOznaka.Replace("<B>", DRow("Broj").ToString())
                            ' Builds the tags with two or more B letters. At step j the tag has j
                            ' + 1 letters and the format has j zeros then "#", so "<BBB>" with
                            ' Broj 7 gives "007". The upper bound is read once, from the label
                            ' length after the "<B>" replacement. That length covers any B tag
                            ' still present, since a tag with n letters is n + 2 characters long.
                            For j As Integer = 1 To sOznaka.Length - 1
                                Dim sTag As String = "<"
                                For k As Integer = 0 To j
                                    sTag &= "B"
                                Next
                                sTag &= ">"
                                Dim sFmt As String = String.Empty
                                For k As Integer = 0 To j - 1
                                    sFmt &= "0"
                                Next
                                sFmt &= "#"
                                sOznaka = sOznaka.Replace(sTag, Format(DRow("Broj"), sFmt))
                            Next

                            ' When BrojDodatno is null, the "<DODATNO>" tag is left in the label
                            ' as written.
                            If (DRow("BrojDodatno").Equals(DBNull.Value) = False) Then sOznaka = sOznaka.Replace("<DODATNO>", DRow("BrojDodatno").ToString())

                        Else
                            ' An empty custom pattern falls back to the same number/year form as
                            ' case 0.
                            sOznaka = Format(DRow("Broj"), "00#") & "/" & Format(DRow("Datum"), "yyyy")
                        End If
                End Select

                sNaziv_tbl = String.Empty

                If (bPredlozakPonuda.NaslovPonuda.Length = 0) Then
                    sNaziv_tbl = "PONUDA br." & sOznaka
                Else
                    ' A custom heading is joined straight to the label with no space added, so any
                    ' separator must be part of NaslovPonuda.
                    sNaziv_tbl = bPredlozakPonuda.NaslovPonuda & sOznaka
                End If

                ' Excel does not accept "/" in sheet names. The id suffix tells apart quotes that
                ' share a label. The label part is cut so the whole name keeps to 30 characters,
                ' within Excel's sheet-name limit, and the suffix stays whole.
                Dim sSufiks As String = " (id" & DRow("ID").ToString() & ")"
                Dim sTblName As String = sNaziv_tbl.Replace("/", "_")
                ' Example: ID 12 gives the suffix " (id12)" of 7 characters, so a longer label is
                ' cut to 23 characters before the suffix is appended.
                If (sTblName.Length + sSufiks.Length > 30) Then sTblName = sTblName.Substring(0, Math.Max(0, 30 - sSufiks.Length))
                sTblName &= sSufiks
                ' Covers a suffix that alone exceeds 30 characters. In that case the cut above
                ' leaves an empty label, and the suffix itself is shortened here.
                If (sTblName.Length > 30) Then sTblName = sTblName.Substring(0, 30)
                t_xls = doc.AddTable(sTblName)
                With t_xls

                    ' Select Case takes the first matching branch. With iBrojKolona 8, columns 0
                    ' and 1 get width 100, columns 2 to 6 get 65, column 7 gets 75 and column 8
                    ' gets 100.
                    For j As Integer = 0 To iBrojKolona
                        Select Case j
                            Case 0 To 1
                                .AddColumn(False, 100)
                            Case iBrojKolona
                                .AddColumn(False, 100)
                            Case iBrojKolona - 1
                                .AddColumn(False, 75)
                            Case Else
                                .AddColumn(False, 65)
                        End Select
                    Next

                    ' Skipping iBrojKolona cells places the link cell in the last column of the
                    ' first row.
                    rw = t_xls.AddRow()
                    rw.SkipCell(iBrojKolona)
                    Dim linkStyle As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Style_HyperLink")
                    linkStyle.excelStyleName = "Hyperlink"
                    linkStyle.Font.Color = Drawing.Color.Gray
                    linkStyle.Font.VerticalAlign = ExcelExportLib.eFontVerticalAlign.Superscript
                    linkStyle.wrapText = False
                    rw.AddCell("inFarkturiranje 1.0", "http://www.software.example").cellStyle = "Style_HyperLink"
                    rw = .AddRow()
                    rw.AddCell(sNaziv_tbl).cellStyle = "Naslov"
                    rw = t_xls.AddRow()
                    rw.AddCell("Datum ponude :")
                    rw.AddCell(ExcelExportLib.eDateType.Date, CDate(DRow("Datum"))).cellStyle = "DatumBold"
                    rw = t_xls.AddRow()
                    rw.AddCell("Vrijedi do :")
                    ' The validity date is the quote date plus Odgoda days. CInt and CDate throw
                    ' on null values, which ends the export in the catch block.
                    rw.AddCell(ExcelExportLib.eDateType.Date, CDate(DRow("Datum")).AddDays(CInt(DRow("Odgoda")))).cellStyle = "DatumBold"
                    rw = t_xls.AddRow()
                    rw.AddCell("Kupac :")
                    ' Each customer line is written only when its field is not null. Later lines
                    ' start with an empty first cell, so their values line up under the customer
                    ' name.
                    If (IsDBNull(DRow("Partner")) = False) Then rw.AddCell(DRow("Partner").ToString()).cellStyle = "Naslov"
                    If (IsDBNull(DRow("Adresa")) = False) Then
                        rw = t_xls.AddRow()
                        rw.AddCell(String.Empty)
                        rw.AddCell(DRow("Adresa").ToString()).cellStyle = "Naslov"
                    End If
                    If (IsDBNull(DRow("Mjesto")) = False) Then
                        rw = t_xls.AddRow()
                        rw.AddCell(String.Empty)
                        rw.AddCell(DRow("Mjesto").ToString()).cellStyle = "Naslov"
                    End If
                    ' A setting of 0 shows the registration number. Any other value shows the OIB
                    ' with the current language's prefix.
                    If (bOpcijeTvrtka.PartnerIspisMBOIB = 0) Then
                        If (IsDBNull(DRow("Maticni")) = False) Then
                            rw = t_xls.AddRow()
                            rw.AddCell(String.Empty)
                            rw.AddCell("MB : " & DRow("Maticni").ToString()).cellStyle = "Naslov"
                        End If
                    Else
                        If (IsDBNull(DRow("OIB")) = False) Then
                            rw = t_xls.AddRow()
                            rw.AddCell(String.Empty)
                            rw.AddCell(bTrenutniJezik.OIB_TEXT & DRow("OIB").ToString()).cellStyle = "Naslov"
                        End If
                    End If
                    If (bOpcijeTvrtka.PartnerIspisDodatno = True) Then
                        If (DRow("Dodatno").Equals(DBNull.Value) = False) Then
                            rw = t_xls.AddRow()
                            rw.AddCell(String.Empty)
                            rw.AddCell(DRow("Dodatno").ToString()).cellStyle = "Naslov"
                        End If
                    End If
                    rw = t_xls.AddRow()
                    rw.AddCell("Popis artikala :")
                    rw = t_xls.AddRow()
                    rw.AddCell("Naziv artikla").cellStyle = "HeaderKolonaGore"
                    If (bPredlozakPonuda.PonudaArtikliDodatno = True) Then rw.AddCell("Dodatno").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Mjera").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Količina").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Cijena").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Rabat").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Rabat (%)").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Cij.-Rab.").cellStyle = "HeaderKolonaGore"
                    rw.AddCell("Iznos").cellStyle = "HeaderKolonaGore"

                    ' Items are matched by IDFakture against the quote's ID and sorted by rbr.
                    ' When none match, the sheet ends after the column headers, with no bottom
                    ' border and no totals.
                    Dim dr_atk() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & DRow("ID").ToString(), "rbr")
                    If (dr_atk.Length > 0) Then
                        For j As Integer = 0 To dr_atk.Length - 1
                            DRowAtk = dr_atk(j)
                            rw = t_xls.AddRow()
                            rw.AddCell(DRowAtk("Naziv").ToString())
                            ' When the extra column is enabled but the item has no text, SkipCell
                            ' still advances one column, so Šifra and the later values stay under
                            ' their headers.
                            If (bPredlozakPonuda.PonudaArtikliDodatno = True) AndAlso (DRowAtk("Dodatno").Equals(DBNull.Value) = False) AndAlso (DRowAtk("Dodatno").ToString().Length > 0) Then
                                rw.AddCell(DRowAtk("Dodatno").ToString())
                            ElseIf (bPredlozakPonuda.PonudaArtikliDodatno = True) Then
                                rw.SkipCell()
                            End If
                            rw.AddCell(DRowAtk("Sifra").ToString())
                            rw.AddCell(DRowAtk("Mjera").ToString())
                            ' CDec throws on a null value, so a missing numeric field ends the
                            ' whole export in the catch block rather than skipping the item.
                            rw.AddCell(CDec(DRowAtk("Kolicina"))).cellStyle = "Broj3"
                            rw.AddCell(CDec(DRowAtk("Cijena"))).cellStyle = "Broj2"
                            ' RabatIznos is multiplied by quantity to show the line's total
                            ' discount, e.g. 1.50 per unit times 4 gives 6.00.
                            rw.AddCell(CDec(DRowAtk("RabatIznos")) * CDec(DRowAtk("Kolicina"))).cellStyle = "Broj2"
                            rw.AddCell(CDec(DRowAtk("RabatPosto"))).cellStyle = "Broj2"
                            rw.AddCell(CDec(DRowAtk("RabCijena"))).cellStyle = "Broj2"
                            rw.AddCell(CDec(DRowAtk("Iznos"))).cellStyle = "Broj2"
                        Next
                        rw = t_xls.AddRow()
                        ' columns.Count equals iBrojKolona + 1, so this row puts a top border
                        ' under every item column.
                        For j As Integer = 0 To t_xls.columns.Count - 1
                            rw.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                        Next
                        rw = t_xls.AddRow()
                        ' The blank cells fill columns 0 to iBrojKolona - 2. This puts the label
                        ' under Cij.-Rab. and the amount under Iznos.
                        For j As Integer = 0 To iBrojKolona - 2
                            rw.AddCell(String.Empty)
                        Next
                        rw.AddCell("UKUPNO :").cellStyle = "HeaderKolona"
                        ' The totals come from the quote row itself, not from summing the listed
                        ' items.
                        rw.AddCell(CDec(DRow("Iznos"))).cellStyle = "Broj2Bold"
                        rw = t_xls.AddRow()
                        For j As Integer = 0 To iBrojKolona - 2
                            rw.AddCell(String.Empty)
                        Next
                        rw.AddCell("POREZ :").cellStyle = "HeaderKolona"
                        rw.AddCell(CDec(DRow("Pdv"))).cellStyle = "Broj2Bold"
                        rw = t_xls.AddRow()
                        For j As Integer = 0 To iBrojKolona - 2
                            rw.AddCell(String.Empty)
                        Next
                        rw.AddCell("SVEUKUPNO :").cellStyle = "HeaderKolona"
                        rw.AddCell(CDec(DRow("Ukupno"))).cellStyle = "Broj2Bold"
                    End If
                End With

            Next

            ' The file is written only after every sheet is built. An exception while building
            ' means this call is never reached.
            doc.Save(file_name)

            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            Return False
        End Try
    End Function

#End Region

End Class
