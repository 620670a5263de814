' Writes Excel workbooks for two kinds of document, shipping notes and incoming invoices, with
' each row of kPrintanje.Tablica on its own worksheet. Both functions first register the same set
' of named cell styles. For every document they then build a header block of date and partner
' lines, an item table filtered from kPrintanje.TablicaArtikli by the document's ID, and three
' total rows. Cells choose their look by style name, and the shipping-note export also reads the
' shared settings bOpcijeTvrtka, kDostavnice, bPredlozakOtpremnica and bTrenutniJezik to form its
' number, title and partner lines. The workbook is saved once, after its last sheet.
Partial Public Class ExportExcel
    ''' <summary>
    ''' Returns True once the file is saved. Any exception, including CDec or CDate failing on a
    ''' null field, shows a message box and returns False. Save is the last step, so a failure
    ''' before it writes no file.
    ''' </summary>
    Public Function OtpremniceExportExcel(file_name As String, kPrintanje As Printanje) As Boolean
        Try
            Dim kExcelFile = New ExcelExportLib.ExcelDocument()
            Dim kStyleNaslov As ExcelExportLib.ExcelCellStyle
            ' Cells refer to these styles only through the string given to cellStyle, so renaming
            ' a style here means changing every matching string further down.
            kStyleNaslov = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            kStyleNaslov.numberFormat = String.Empty
            kStyleNaslov.Font.Bold = True
            kStyleNaslov.wrapText = False
            Dim kStyleHeaderKolona As ExcelExportLib.ExcelCellStyle
            kStyleHeaderKolona = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolona")
            kStyleHeaderKolona.numberFormat = String.Empty
            kStyleHeaderKolona.Font.Bold = True
            Dim kStyleHeaderKolonaGore As ExcelExportLib.ExcelCellStyle
            kStyleHeaderKolonaGore = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGore")
            kStyleHeaderKolonaGore.numberFormat = String.Empty
            kStyleHeaderKolonaGore.Font.Bold = True
            ' The item header row gets a top and a bottom border. The closing row under the items
            ' uses HeaderKolonaDoljnja, which has only a bottom border, so the item block is
            ' framed.
            kStyleHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)
            kStyleHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)
            Dim kStyleHeaderKolonaDoljnja As ExcelExportLib.ExcelCellStyle
            kStyleHeaderKolonaDoljnja = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            kStyleHeaderKolonaDoljnja.numberFormat = String.Empty
            kStyleHeaderKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)

            Dim kStyleBroj2 As ExcelExportLib.ExcelCellStyle
            kStyleBroj2 = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            ' Two decimals with thousands grouping, so 1234.5 shows as 1,234.50. Broj3 below gives
            ' quantities three decimals, so 2.5 shows as 2.500.
            kStyleBroj2.numberFormat = "#,##0.00"
            kStyleBroj2.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            Dim kStyleBroj3 As ExcelExportLib.ExcelCellStyle
            kStyleBroj3 = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj3")
            kStyleBroj3.numberFormat = "#,##0.000"
            kStyleBroj3.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            Dim kStyleDatumBold As ExcelExportLib.ExcelCellStyle
            kStyleDatumBold = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            kStyleDatumBold.numberFormat = "dd.MM.yyyy"
            kStyleDatumBold.Font.Bold = True
            Dim kStyleDatum As ExcelExportLib.ExcelCellStyle
            kStyleDatum = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            kStyleDatum.numberFormat = "dd.MM.yyyy"
            kStyleDatum.Font.Bold = False

            Dim kStyleBroj2Bold As ExcelExportLib.ExcelCellStyle
            kStyleBroj2Bold = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            kStyleBroj2Bold.numberFormat = "#,##0.00"
            kStyleBroj2Bold.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            kStyleBroj2Bold.Font.Bold = True

            Dim kTable As ExcelExportLib.ExcelTable
            Dim kRow As ExcelExportLib.ExcelRow
            Dim kRowOtprema As DataRow
            Dim kRowArtikl As DataRow
            ' Gives nine columns, indices 0 to 8. The header and item rows each write nine cells.
            ' The total rows derive their position from this value: the label goes in index 7 and
            ' the amount in index 8.
            Dim BrojKolona As Integer = 8
            ' Each document row becomes one worksheet. An empty Tablica adds no sheets, and Save
            ' is still called.
            For i = 0 To kPrintanje.Tablica.Rows.Count - 1
                kRowOtprema = kPrintanje.Tablica.Rows(i)

                Dim BrojDokumenta As String = String.Empty

                ' The number format comes from a shared company setting. A value other than 0, 1
                ' or 2 matches no case, which leaves BrojDokumenta empty, so the title carries
                ' only its prefix.
                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                    Case 0 '    1/18 - po godini
                        ' Broj is padded to at least three digits and followed by the four-digit
                        ' year. Broj 7 dated 2018 gives "007/2018", and Broj 1234 gives
                        ' "1234/2018".
                        BrojDokumenta = Format(kRowOtprema("Broj"), "00#") & "/" & Format(kRowOtprema("Datum"), "yyyy")
                    Case 1 '    2018-01 - godina-mjesec-broj
                        ' The result is the year, a dash, the two-digit month, then the padded
                        ' number with no separator. Broj 7 dated March 2018 gives "2018-03007".
                        BrojDokumenta = Format(kRowOtprema("Datum"), "yyyy") & "-" & Format(kRowOtprema("Datum"), "MM") & Format(kRowOtprema("Broj"), "00#")
                    Case 2
                        ' An empty custom template falls back to the year-based form of case 0.
                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                            BrojDokumenta = bOpcijeTvrtka.NumeriranjeCustomString
                            ' Every token is matched together with its angle brackets, so "<G>"
                            ' never matches inside "<GG>" and the order of these replacements
                            ' doesn't matter. The "%" prefix makes a one-letter pattern a custom
                            ' format rather than a standard one, so "%y" gives the year without
                            ' century and without padding: 2018 gives "18" and 2005 gives "5".
                            BrojDokumenta = BrojDokumenta.Replace("<G>", Format(kRowOtprema("Datum"), "%y"))
                            BrojDokumenta = BrojDokumenta.Replace("<GG>", Format(kRowOtprema("Datum"), "yy"))
                            BrojDokumenta = BrojDokumenta.Replace("<GGG>", Format(kRowOtprema("Datum"), "yyy"))
                            BrojDokumenta = BrojDokumenta.Replace("<GGGG>", Format(kRowOtprema("Datum"), "yyyy"))
                            ' "%M" gives the month unpadded (March is "3") and "MM" gives it
                            ' padded ("03"). "MMM" and "MMMM" give the abbreviated and full month
                            ' names in the current culture.
                            BrojDokumenta = BrojDokumenta.Replace("<M>", Format(kRowOtprema("Datum"), "%M"))
                            BrojDokumenta = BrojDokumenta.Replace("<MM>", Format(kRowOtprema("Datum"), "MM"))
                            BrojDokumenta = BrojDokumenta.Replace("<MMM>", Format(kRowOtprema("Datum"), "MMM"))
                            BrojDokumenta = BrojDokumenta.Replace("<MMMM>", Format(kRowOtprema("Datum"), "MMMM"))
                            ' Days work the same way: "%d" is unpadded and "dd" is padded. "ddd"
                            ' and "dddd" give the abbreviated and full weekday names.
                            BrojDokumenta = BrojDokumenta.Replace("<D>", Format(kRowOtprema("Datum"), "%d"))
                            BrojDokumenta = BrojDokumenta.Replace("<DD>", Format(kRowOtprema("Datum"), "dd"))
                            BrojDokumenta = BrojDokumenta.Replace("<DDD>", Format(kRowOtprema("Datum"), "ddd"))
                            BrojDokumenta = BrojDokumenta.Replace("<DDDD>", Format(kRowOtprema("Datum"), "dddd"))
                            ' "<B>" inserts Broj as stored, with no padding. Wider tokens are
                            ' handled by the loop below.
                            BrojDokumenta = BrojDokumenta.Replace("<B>", kRowOtprema("Broj").ToString)

                            ' Expands padded number tokens. "<" plus n B's plus ">" becomes Broj
                            ' padded to n digits. For example, "<BBBB>" uses format "000#", so
                            ' Broj 7 gives "0007" and 12345 stays "12345". j starts at 1, so the
                            ' shortest token handled here is "<BB>". The loop bound is read once,
                            ' from the string length at this point. A token of n B's is n+2
                            ' characters long, so every token in the template gets its pass.
                            For j = 1 To BrojDokumenta.Length - 1
                                ' The first inner loop adds j+1 B's, and the second adds j zeros
                                ' before "#". The padding width therefore always equals the number
                                ' of B's; for example, j=1 pairs "<BB>" with "0#".
                                Dim Pattern As String = "<"
                                For k = 0 To j
                                    Pattern = Pattern & "B"
                                Next
                                Pattern = Pattern & ">"

                                Dim Vals As String = String.Empty
                                For k = 0 To j - 1
                                    Vals = Vals & "0"
                                Next
                                Vals = Vals & "#"

                                ' Replace leaves the string unchanged when the pattern is absent,
                                ' so most passes do nothing. The inserted digits can't form a new
                                ' token, because they contain no brackets or B's.
                                BrojDokumenta = BrojDokumenta.Replace(Pattern, Format(kRowOtprema("Broj"), Vals))
                            Next

                            ' When BrojDodatno is null, the "<DODATNO>" token is removed.
                            If Not kRowOtprema("BrojDodatno").Equals(DBNull.Value) Then
                                BrojDokumenta = BrojDokumenta.Replace("<DODATNO>", kRowOtprema("BrojDodatno").ToString)
                            Else
                                BrojDokumenta = BrojDokumenta.Replace("<DODATNO>", String.Empty)
                            End If
                        Else
                            ' With no custom template, this builds the same number as case 0.
                            BrojDokumenta = Format(kRowOtprema("Broj"), "00#") & "/" & Format(kRowOtprema("Datum"), "yyyy")
                        End If
                End Select

                Dim NazivZaglavlja As String = String.Empty
                ' When Sustav is 0 the title template is NaslovDostavnica, and for any other value
                ' it is NaslovOtpremnicaMalo. An empty template falls back to "OTPREMNICA br. ". A
                ' configured title is joined to the number with no separator, so it must carry its
                ' own trailing space or punctuation.
                If kDostavnice.Sustav = 0 Then
                    If bPredlozakOtpremnica.NaslovDostavnica.Length = 0 Then
                        NazivZaglavlja = "OTPREMNICA br. " & BrojDokumenta
                    Else
                        NazivZaglavlja = bPredlozakOtpremnica.NaslovDostavnica & BrojDokumenta
                    End If
                Else
                    If bPredlozakOtpremnica.NaslovOtpremnicaMalo.Length = 0 Then
                        NazivZaglavlja = "OTPREMNICA br. " & BrojDokumenta
                    Else
                        NazivZaglavlja = bPredlozakOtpremnica.NaslovOtpremnicaMalo & BrojDokumenta
                    End If
                End If
                ' "/" is replaced with "_" because Excel doesn't allow "/" in sheet names. The id
                ' suffix keeps sheets apart when two documents share a title. "OTPREMNICA br.
                ' 007/2018" with ID 15 becomes "OTPREMNICA br. 007_2018 (id15)", exactly 30
                ' characters, so it isn't cut.
                Dim TableName As String = NazivZaglavlja.Replace("/", "_") & " (id" & kRowOtprema("ID").ToString & ")"
                ' Excel caps sheet names at 31 characters, and this keeps 30. With a long title,
                ' the cut is taken from the title, so the id suffix is kept.
                If TableName.Length > 30 Then
                    Dim Sufiks As String = " (id" & kRowOtprema("ID").ToString & ")"
                    ' With ID 150 the same name has 31 characters. The suffix " (id150)" takes 8
                    ' of them, so 22 title characters remain: "OTPREMNICA br. 007_201 (id150)". If
                    ' the suffix alone were longer than 30, Math.Max yields 0 and the name is just
                    ' the suffix.
                    TableName = TableName.Substring(0, Math.Max(0, 30 - Sufiks.Length)) & Sufiks
                End If
                kTable = kExcelFile.AddTable(TableName)

                With kTable

                    ' Widths by index: 0 and 1 get 100, 2 through 6 get 65, 7 gets 75 and 8 gets
                    ' 100. BrojKolona and BrojKolona - 1 are never equal, so the order of those
                    ' two cases doesn't matter.
                    For k = 0 To BrojKolona
                        Select Case k
                            Case 0, 1
                                .AddColumn(False, 100)
                            Case BrojKolona
                                .AddColumn(False, 100)
                            Case BrojKolona - 1
                                .AddColumn(False, 75)
                            Case Else
                                .AddColumn(False, 65)
                        End Select
                    Next

                    ' The first AddRow leaves the top row blank, and the title goes in the second
                    ' row. kTable and the With target are the same object, so both forms append to
                    ' the same sheet.
                    kRow = kTable.AddRow()
                    kRow = .AddRow()
                    kRow.AddCell(NazivZaglavlja).cellStyle = "Naslov"

                    kRow = kTable.AddRow()
                    kRow.AddCell("Datum :")
                    ' The date is written as a date value rather than text, so DatumBold's
                    ' "dd.MM.yyyy" format controls how it shows. A null Datum makes CDate throw,
                    ' which ends the export.
                    kRow.AddCell(ExcelExportLib.eDateType.Date, CDate(kRowOtprema("Datum"))).cellStyle = "DatumBold"

                    kRow = kTable.AddRow()
                    kRow.AddCell("Sustav :")
                    ' This reads the same Sustav switch that chose the title template above, so
                    ' the label and the title always agree.
                    If kDostavnice.Sustav = 0 Then
                        kRow.AddCell("Veleprodaja")
                    Else
                        kRow.AddCell("Maloprodaja")
                    End If

                    kRow = kTable.AddRow()
                    kRow.AddCell("Kupac :")
                    ' The "Kupac :" label is written even when Partner is null, so that row can
                    ' hold the label alone.
                    If Not IsDBNull(kRowOtprema("Partner")) Then
                        kRow.AddCell(kRowOtprema("Partner").ToString).cellStyle = "Naslov"
                    End If


                    ' The address, the place and the ID lines below sit in column 1, under the
                    ' partner name, with column 0 left empty for labels. Each line is added only
                    ' when its field isn't null, so no blank rows appear.
                    If Not IsDBNull(kRowOtprema("Adresa")) Then
                        kRow = kTable.AddRow()
                        kRow.AddCell(String.Empty)
                        kRow.AddCell(kRowOtprema("Adresa").ToString).cellStyle = "Naslov"
                    End If


                    If Not IsDBNull(kRowOtprema("Mjesto")) Then
                        kRow = kTable.AddRow()
                        kRow.AddCell(String.Empty)
                        kRow.AddCell(kRowOtprema("Mjesto").ToString).cellStyle = "Naslov"
                    End If

                    'Maticni i OIB
                    If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                        If Not IsDBNull(kRowOtprema("Maticni")) Then
                            kRow = kTable.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell("MB : " & kRowOtprema("Maticni").ToString).cellStyle = "Naslov"
                        End If
                    Else
                        If Not IsDBNull(kRowOtprema("OIB")) Then
                            kRow = kTable.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell(bTrenutniJezik.OIB_TEXT & kRowOtprema("OIB").ToString).cellStyle = "Naslov"
                        End If
                    End If

                    'DODATNO
                    If bOpcijeTvrtka.PartnerIspisDodatno Then
                        If Not kRowOtprema("Dodatno").Equals(DBNull.Value) Then
                            kRow = kTable.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell(kRowOtprema("Dodatno").ToString).cellStyle = "Naslov"
                        End If
                    End If

                    kRow = kTable.AddRow()
                    kRow.AddCell("Popis artikala :")

                    kRow = kTable.AddRow()
                    ' Nine headings, one per column added above, in the order the item cells are
                    ' written below.
                    kRow.AddCell("Naziv artikla").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Mjera").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Količina").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Cijena").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Rabat").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Rabat (%)").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Cij.-Rab.").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Iznos").cellStyle = "HeaderKolonaGore"

                    ' DataTable.Select takes a filter expression and a sort order, so this
                    ' document's items come back sorted by rbr. The ID is pasted into the filter
                    ' text, so ID 15 gives "IDFakture = 15".
                    Dim Artikli() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & kRowOtprema("ID").ToString, "rbr")

                    ' When a document has no items, the border row and all three total rows are
                    ' skipped, and the sheet ends at the column headings.
                    If Artikli.Length > 0 Then
                        For j = 0 To Artikli.Length - 1
                            kRowArtikl = Artikli(j)

                            kRow = kTable.AddRow()

                            kRow.AddCell(kRowArtikl("Naziv").ToString)
                            kRow.AddCell(kRowArtikl("Sifra").ToString)
                            kRow.AddCell(kRowArtikl("Mjera").ToString)
                            ' CDec throws on a null field. The exception reaches the Catch at the
                            ' end, so the whole export stops rather than skipping this item.
                            kRow.AddCell(CDec(kRowArtikl("Kolicina"))).cellStyle = "Broj3"
                            kRow.AddCell(CDec(kRowArtikl("Cijena"))).cellStyle = "Broj2"
                            ' Shows the discount for the whole line, the per-unit RabatIznos times
                            ' the quantity. A discount of 1.50 per unit with quantity 4 gives
                            ' 6.00.
                            kRow.AddCell(CDec(kRowArtikl("RabatIznos")) * CDec(kRowArtikl("Kolicina"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(kRowArtikl("RabatPosto"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(kRowArtikl("RabCijena"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(kRowArtikl("Iznos"))).cellStyle = "Broj2"
                        Next

                        kRow = kTable.AddRow()
                        ' The sheet has nine columns, so the closing border spans every column.
                        For j = 0 To .columns.Count - 1
                            kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                        Next

                        kRow = kTable.AddRow()
                        ' j runs from 0 to 6, giving seven empty cells. That puts the label in
                        ' column 7, under "Cij.-Rab.", and the amount in column 8, under "Iznos".
                        For j = 0 To BrojKolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("UKUPNO :").cellStyle = "HeaderKolona"
                        ' The totals come from the document row itself, not from a sum of the item
                        ' rows above. The tax uses its Pdv field and the grand total its Ukupno
                        ' field.
                        kRow.AddCell(CDec(kRowOtprema("Iznos"))).cellStyle = "Broj2Bold"

                        kRow = kTable.AddRow()
                        For j = 0 To BrojKolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("POREZ :").cellStyle = "HeaderKolona"
                        kRow.AddCell(CDec(kRowOtprema("Pdv"))).cellStyle = "Broj2Bold"

                        kRow = kTable.AddRow()
                        For j = 0 To BrojKolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("SVEUKUPNO :").cellStyle = "HeaderKolona"
                        kRow.AddCell(CDec(kRowOtprema("Ukupno"))).cellStyle = "Broj2Bold"
                    End If
                End With

            Next

            ' Every document's sheet is built in memory first, and the file is written only here.
            kExcelFile.Save(file_name)
            Return True
        Catch ex As Exception
            ' Only ex.Message is shown. The caller learns of the failure only through the False
            ' result.
            MsgBox(ex.Message, vbCritical + vbOKOnly, "Greška")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same layout as OtpremniceExportExcel but for incoming invoices. It reads the
    ''' invoice fields PartnerBroj, Porez and Sveukupno, and forms the number with a fixed
    ''' "000/yyyy" pattern rather than the company numbering setting. It returns True once the file
    ''' is saved and False after showing any exception.
    ''' </summary>
    Public Function UlazniRacuniExportExcel(file_name As String, kPrintanje As Printanje) As Boolean
        Try
            Dim kExcelFile = New ExcelExportLib.ExcelDocument()
            Dim kStyleNaslov As ExcelExportLib.ExcelCellStyle
            kStyleNaslov = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            kStyleNaslov.numberFormat = String.Empty
            kStyleNaslov.Font.Bold = True
            kStyleNaslov.wrapText = False
            Dim kStyleHeaderKolona As ExcelExportLib.ExcelCellStyle
            kStyleHeaderKolona = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolona")
            kStyleHeaderKolona.numberFormat = String.Empty
            kStyleHeaderKolona.Font.Bold = True
            Dim kStyleHeaderKolonaGore As ExcelExportLib.ExcelCellStyle
            kStyleHeaderKolonaGore = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGore")
            kStyleHeaderKolonaGore.numberFormat = String.Empty
            kStyleHeaderKolonaGore.Font.Bold = True
            kStyleHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)
            kStyleHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)
            Dim kStyleHeaderKolonaDoljnja As ExcelExportLib.ExcelCellStyle
            kStyleHeaderKolonaDoljnja = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            kStyleHeaderKolonaDoljnja.numberFormat = String.Empty
            kStyleHeaderKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)

            Dim kStyleBroj2 As ExcelExportLib.ExcelCellStyle
            kStyleBroj2 = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            kStyleBroj2.numberFormat = "#,##0.00"
            kStyleBroj2.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            Dim kStyleBroj3 As ExcelExportLib.ExcelCellStyle
            kStyleBroj3 = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj3")
            kStyleBroj3.numberFormat = "#,##0.000"
            kStyleBroj3.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            Dim kStyleDatumBold As ExcelExportLib.ExcelCellStyle
            kStyleDatumBold = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            kStyleDatumBold.numberFormat = "dd.MM.yyyy"
            kStyleDatumBold.Font.Bold = True
            Dim kStyleDatum As ExcelExportLib.ExcelCellStyle
            kStyleDatum = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            kStyleDatum.numberFormat = "dd.MM.yyyy"
            kStyleDatum.Font.Bold = False
            Dim kStyleBroj2Bold As ExcelExportLib.ExcelCellStyle
            kStyleBroj2Bold = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            kStyleBroj2Bold.numberFormat = "#,##0.00"
            kStyleBroj2Bold.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            kStyleBroj2Bold.Font.Bold = True

            Dim kTable As ExcelExportLib.ExcelTable
            Dim kRow As ExcelExportLib.ExcelRow
            Dim kRowFaktura As DataRow
            Dim kRowArtikl As DataRow
            Dim BrojKolona As Integer = 8
            For i = 0 To kPrintanje.Tablica.Rows.Count - 1
                kRowFaktura = kPrintanje.Tablica.Rows(i)

                ' The sheet name is the number padded to three digits, an underscore and the year,
                ' then the id suffix. Broj 7 from 2018 with ID 15 gives "007_2018 (id15)", 15
                ' characters.
                Dim TableName As String = Format(kRowFaktura("Broj"), "000") & "_" & Format(kRowFaktura("Datum"), "yyyy") & " (id" & kRowFaktura("ID").ToString & ")"

                ' A name over 30 characters keeps its first 30, so the cut falls on the id suffix.
                ' The shipping-note export instead shortens the title part.
                If TableName.Length > 30 Then
                    TableName = TableName.Substring(0, 30)
                End If

                kTable = kExcelFile.AddTable(TableName)

                With kTable

                    ' Same nine columns and widths as the shipping-note sheet.
                    For k = 0 To BrojKolona
                        Select Case k
                            Case 0, 1
                                .AddColumn(False, 100)
                            Case BrojKolona
                                .AddColumn(False, 100)
                            Case BrojKolona - 1
                                .AddColumn(False, 75)
                            Case Else
                                .AddColumn(False, 65)
                        End Select
                    Next

                    kRow = kTable.AddRow()
                    kRow = .AddRow()
                    ' The title uses the same "000/yyyy" number as the sheet name, but keeps "/"
                    ' because it is cell text, not a sheet name.
                    kRow.AddCell("ULAZNA FAKTURA br." & Format(kRowFaktura("Broj"), "000") & "/" & Format(kRowFaktura("Datum"), "yyyy")).cellStyle = "Naslov"

                    kRow = kTable.AddRow()
                    kRow.AddCell("Datum :")
                    kRow.AddCell(ExcelExportLib.eDateType.Date, CDate(kRowFaktura("Datum"))).cellStyle = "DatumBold"

                    kRow = kTable.AddRow()
                    kRow.AddCell("Dobavljačev broj :")
                    ' DBNull.ToString returns an empty string, so a missing supplier number leaves
                    ' an empty cell instead of throwing.
                    kRow.AddCell(kRowFaktura("PartnerBroj").ToString).cellStyle = "Naslov"

                    kRow = kTable.AddRow()
                    kRow.AddCell("Kupac :")
                    If Not IsDBNull(kRowFaktura("Partner")) Then
                        kRow.AddCell(kRowFaktura("Partner").ToString).cellStyle = "Naslov"
                    End If


                    If Not IsDBNull(kRowFaktura("Adresa")) Then
                        kRow = kTable.AddRow()
                        kRow.AddCell(String.Empty)
                        kRow.AddCell(kRowFaktura("Adresa").ToString).cellStyle = "Naslov"
                    End If


                    If Not IsDBNull(kRowFaktura("Mjesto")) Then
                        kRow = kTable.AddRow()
                        kRow.AddCell(String.Empty)
                        kRow.AddCell(kRowFaktura("Mjesto").ToString).cellStyle = "Naslov"
                    End If


                    ' The same MB/OIB choice as in the shipping-note export, driven by the same
                    ' company setting.
                    If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                        If Not IsDBNull(kRowFaktura("Maticni")) Then
                            kRow = kTable.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell("MB : " & kRowFaktura("Maticni").ToString).cellStyle = "Naslov"
                        End If
                    Else
                        If Not IsDBNull(kRowFaktura("OIB")) Then
                            kRow = kTable.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell(bTrenutniJezik.OIB_TEXT & kRowFaktura("OIB").ToString).cellStyle = "Naslov"
                        End If
                    End If

                    If bOpcijeTvrtka.PartnerIspisDodatno Then
                        If Not kRowFaktura("Dodatno").Equals(DBNull.Value) Then
                            kRow = kTable.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell(kRowFaktura("Dodatno").ToString).cellStyle = "Naslov"
                        End If
                    End If

                    kRow = kTable.AddRow()
                    kRow.AddCell("Popis artikala :")

                    kRow = kTable.AddRow()
                    ' From index 5 onward the headings are Rabat, Iznos, Porez and Ukupno. Each
                    ' item value below is copied as stored, without any calculation.
                    kRow.AddCell("Naziv artikla").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Mjera").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Količina").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Cijena").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Rabat").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Iznos").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Porez").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Ukupno").cellStyle = "HeaderKolonaGore"

                    ' Same filter and rbr ordering as the shipping-note items, keyed on this
                    ' invoice's ID.
                    Dim Artikli() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & kRowFaktura("ID").ToString, "rbr")

                    If Artikli.Length > 0 Then
                        For j = 0 To Artikli.Length - 1
                            kRowArtikl = Artikli(j)

                            kRow = kTable.AddRow()

                            kRow.AddCell(kRowArtikl("Naziv").ToString)
                            kRow.AddCell(kRowArtikl("Sifra").ToString)
                            kRow.AddCell(kRowArtikl("Mjera").ToString)
                            kRow.AddCell(CDec(kRowArtikl("Kolicina"))).cellStyle = "Broj3"
                            kRow.AddCell(CDec(kRowArtikl("Cijena"))).cellStyle = "Broj2"
                            ' Rabat is written as stored. The shipping-note export instead
                            ' multiplies a per-unit discount by the quantity.
                            kRow.AddCell(CDec(kRowArtikl("Rabat"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(kRowArtikl("Iznos"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(kRowArtikl("Porez"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(kRowArtikl("Ukupno"))).cellStyle = "Broj2"

                        Next

                        kRow = kTable.AddRow()
                        For j = 0 To .columns.Count - 1
                            kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                        Next

                        kRow = kTable.AddRow()
                        ' Seven empty cells put each label in column 7, under "Porez", and each
                        ' amount in column 8, under "Ukupno".
                        For j = 0 To BrojKolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("UKUPNO :").cellStyle = "HeaderKolona"
                        ' Like the shipping note, the totals come from the invoice row's own
                        ' Iznos, Porez and Sveukupno fields, not from the items above.
                        kRow.AddCell(CDec(kRowFaktura("Iznos"))).cellStyle = "Broj2Bold"

                        kRow = kTable.AddRow()
                        For j = 0 To BrojKolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("POREZ :").cellStyle = "HeaderKolona"
                        kRow.AddCell(CDec(kRowFaktura("Porez"))).cellStyle = "Broj2Bold"

                        kRow = kTable.AddRow()
                        For j = 0 To BrojKolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("SVEUKUPNO :").cellStyle = "HeaderKolona"
                        kRow.AddCell(CDec(kRowFaktura("Sveukupno"))).cellStyle = "Broj2Bold"
                    End If
                End With

            Next

            kExcelFile.Save(file_name)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical + vbOKOnly, "Greška")
            Return False
        End Try
    End Function
End Class
