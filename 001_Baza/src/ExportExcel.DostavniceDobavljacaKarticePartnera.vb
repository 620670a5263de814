' Exports two reports to Excel workbooks through ExcelExportLib: supplier delivery notes with one
' sheet per note, and partner account cards stacked on a single sheet. Both methods take header
' rows from kPrintanje.Tablica and detail rows from kPrintanje.TablicaArtikli. Details are picked
' per header with a DataTable.Select filter on the header's ID and sorted by rbr. Cell formats are
' first registered as named styles through the shared ExcelCellStyle.AddCellStyle, and cells then
' refer to them only by the name string, so each cellStyle text must match a registered name
' exactly. Any exception is shown in a message box and turned into a False return instead of being
' passed on.
Imports ExcelExportLib

Partial Public Class ExportExcel


    ''' <summary>
    ''' Returns True only when every sheet has been built and the single Save call at the end has
    ''' finished; any exception along the way means no file is written.
    ''' </summary>
    Public Function DostavniceDobavljacaExportExcel(ByVal file_name As String, ByVal kPrintanje As Printanje) As Boolean

        ' Starts as False and is set to True only after Save succeeds, so the Catch path and the
        ' final Return agree.
        Dim bRet As Boolean
        Try
            Dim excel = New ExcelExportLib.ExcelDocument


            ' "Naslov" is the plain bold, non-wrapping style used for the title and for every
            ' partner detail value below it.
            Dim excelCellStyle As ExcelCellStyle = ExcelCellStyle.AddCellStyle("Naslov")
            excelCellStyle.numberFormat = String.Empty
            excelCellStyle.Font.Bold = True
            excelCellStyle.wrapText = False

            Dim styleHeaderKolona = ExcelCellStyle.AddCellStyle("HeaderKolona")
            styleHeaderKolona.numberFormat = String.Empty
            styleHeaderKolona.Font.Bold = True

            Dim styleHeaderKolonaGore = ExcelCellStyle.AddCellStyle("HeaderKolonaGore")
            styleHeaderKolonaGore.numberFormat = String.Empty
            styleHeaderKolonaGore.Font.Bold = True
            ' The column header row carries both a top and a bottom border, which frames the item
            ' table's column titles.
            styleHeaderKolonaGore.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Thin, Color.Black)
            styleHeaderKolonaGore.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Thin, Color.Black)

            Dim styleHeaderKolonaDoljnja = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            styleHeaderKolonaDoljnja.numberFormat = String.Empty
            ' Has a bottom border only; it is applied to an empty closing row so a line is drawn
            ' under the last item.
            styleHeaderKolonaDoljnja.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Thin, Color.Black)

            Dim styleBroj2 = ExcelCellStyle.AddCellStyle("Broj2")
            styleBroj2.numberFormat = "#,##0.00"
            styleBroj2.horizontal = eHorizontalAlignment.Right

            Dim styleBroj3 = ExcelCellStyle.AddCellStyle("Broj3")
            styleBroj3.numberFormat = "#,##0.000"
            styleBroj3.horizontal = eHorizontalAlignment.Right

            ' This is registered under the name "DatumBold", and the cells refer to that name, not
            ' to the variable name.
            Dim styleBroj4 = ExcelCellStyle.AddCellStyle("DatumBold")
            styleBroj4.numberFormat = "dd.MM.yyyy"
            styleBroj4.Font.Bold = True

            Dim styleBroj4Obicno = ExcelCellStyle.AddCellStyle("Datum")
            styleBroj4Obicno.numberFormat = "dd.MM.yyyy"
            styleBroj4Obicno.Font.Bold = False

            Dim styleBroj2Bold = ExcelCellStyle.AddCellStyle("Broj2Bold")
            styleBroj2Bold.numberFormat = "#,##0.00"
            styleBroj2Bold.horizontal = eHorizontalAlignment.Right
            styleBroj2Bold.Font.Bold = True


            Dim kRow As ExcelRow

            Dim dRow As DataRow


            'END STYLES

            Dim n_kolona As Integer = 8


            Dim rowStavka As DataRow

            ' One sheet is built per header row; n_kolona = 8 is the last column index, so each
            ' sheet has nine columns, 0 to 8.
            For i = 0 To kPrintanje.Tablica.Rows.Count - 1
                dRow = kPrintanje.Tablica.Rows(i)
                ' The sheet name is Broj padded to three digits, "_", the four-digit year, and "
                ' (id" + ID + ")"; for example, Broj 7 with ID 1234 gives "007_", the year, then "
                ' (id1234)", which is 17 characters.
                Dim tabName = Format(dRow.Item("Broj"), "000") & "_" & Format(dRow.Item("Datum"), "yyyy") & " (id" & dRow.Item("ID").ToString & ")"
                ' Names are cut to their first 30 characters so they stay within Excel's
                ' 31-character sheet name limit.
                If tabName.Length > 30 Then
                    tabName = tabName.Substring(0, 30)

                End If

                Dim tablica = excel.AddTable(tabName)
                With tablica

                    ' The Select Case order sets the widths: columns 0 and 1 get 100, column 8
                    ' gets 100, column 7 gets 75, and columns 2 to 6 get 65. These nine columns
                    ' match the nine cells of each item row.
                    For j = 0 To n_kolona
                        Select Case j
                            Case 0, 1
                                .AddColumn(False, 100)
                            Case n_kolona
                                .AddColumn(False, 100)
                            Case n_kolona - 1
                                .AddColumn(False, 75)
                            Case Else
                                .AddColumn(False, 65)

                        End Select

                    Next

                    ' Two rows are added here and the first stays empty, which leaves a blank
                    ' spacer row above the title.
                    kRow = tablica.AddRow
                    kRow = .AddRow()
                    kRow.AddCell("DOSTAVNICA DOBAVLJAČA br." & Format(dRow.Item("Broj"), "000") & "/" & Format(dRow.Item("Datum"), "yyyy")).cellStyle = "Naslov"
                    kRow = tablica.AddRow()
                    kRow.AddCell("Datum :")
                    ' CDate throws on a DBNull Datum; the outer Catch handles that, so a note
                    ' without a date stops the whole export.
                    kRow.AddCell(eDateType.Date, CDate(dRow.Item("Datum"))).cellStyle = "DatumBold"

                    kRow = tablica.AddRow()
                    kRow.AddCell("Dobavljačev broj :")
                    ' ToString on a DBNull value gives an empty string, so a missing PartnerBroj
                    ' prints as an empty cell rather than failing.
                    kRow.AddCell(dRow.Item("PartnerBroj").ToString).cellStyle = "Naslov"

                    kRow = tablica.AddRow()
                    ' The label row is always written, but the partner name cell next to it is
                    ' added only when Partner is not null.
                    kRow.AddCell("Kupac :")
                    If IsDBNull(dRow.Item("Partner")) = False Then
                        kRow.AddCell(dRow.Item("Partner").ToString).cellStyle = "Naslov"

                    End If

                    ' The extra partner line is printed only when the company option is on and the
                    ' value exists. Like the address and place rows below, it starts with an empty
                    ' cell so the value lines up in column 1 under the partner name.
                    If bOpcijeTvrtka.PartnerIspisDodatno = True Then
                        If Not dRow.Item("Dodatno").Equals(DBNull.Value) Then
                            kRow = tablica.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell(dRow.Item("Dodatno").ToString).cellStyle = "Naslov"
                        End If

                    End If

                    If IsDBNull(dRow.Item("Adresa")) = False Then
                        kRow = tablica.AddRow()
                        kRow.AddCell(String.Empty)
                        kRow.AddCell(dRow.Item("Adresa").ToString).cellStyle = "Naslov"
                    End If

                    If IsDBNull(dRow.Item("Mjesto")) = False Then
                        kRow = tablica.AddRow()
                        kRow.AddCell(String.Empty)
                        kRow.AddCell(dRow.Item("Mjesto").ToString).cellStyle = "Naslov"

                    End If


                    ' A PartnerIspisMBOIB value of 0 prints the MB number; any other value prints
                    ' the OIB, prefixed with the current language's OIB_TEXT.
                    If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                        If IsDBNull(dRow.Item("Maticni")) = False Then
                            kRow = tablica.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell("MB : " & dRow.Item("Maticni").ToString).cellStyle = "Naslov"
                        End If
                    Else
                        If IsDBNull(dRow.Item("OIB")) = False Then
                            kRow = tablica.AddRow()
                            kRow.AddCell(String.Empty)
                            kRow.AddCell(bTrenutniJezik.OIB_TEXT & dRow.Item("OIB").ToString).cellStyle = "Naslov"

                        End If

                    End If

                    kRow = tablica.AddRow()
                    kRow.AddCell("Popis artikala :")
                    kRow = tablica.AddRow()
                    kRow.AddCell("Naziv artikla").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Mjera").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Količina").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Cijena").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Rabat").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Iznos").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Porez").cellStyle = "HeaderKolonaGore"
                    kRow.AddCell("Ukupno").cellStyle = "HeaderKolonaGore"


                    ' The filter text is built by concatenation; for example, ID 1234 gives
                    ' "IDFakture = 1234". The matching item rows are returned in rbr order.
                    Dim rows = kPrintanje.TablicaArtikli.Select("IDFakture = " & dRow.Item("ID").ToString, "rbr")

                    ' When a note has no items, the sheet ends after the column header row, with
                    ' no closing line and no totals rows.
                    If rows.Length > 0 Then

                        For j = 0 To rows.Length - 1
                            rowStavka = rows(j)

                            kRow = tablica.AddRow()
                            ' The nine cells follow the header order. Each CDec throws on a DBNull
                            ' amount, which ends the export through the Catch.
                            kRow.AddCell(rowStavka.Item("Naziv").ToString)

                            kRow.AddCell(rowStavka.Item("Sifra").ToString)
                            kRow.AddCell(rowStavka.Item("Mjera").ToString)
                            kRow.AddCell(CDec(rowStavka.Item("Kolicina"))).cellStyle = "Broj3"
                            kRow.AddCell(CDec(rowStavka.Item("Cijena"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(rowStavka.Item("Rabat"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(rowStavka.Item("Iznos"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(rowStavka.Item("Porez"))).cellStyle = "Broj2"
                            kRow.AddCell(CDec(rowStavka.Item("Ukupno"))).cellStyle = "Broj2"

                        Next

                        kRow = tablica.AddRow()
                        ' tablica.columns.Count is 9 here, so the bordered closing row spans the
                        ' full width of the table.
                        For j = 0 To tablica.columns.Count - 1

                            kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"

                        Next


                        kRow = tablica.AddRow()
                        ' ix runs 0 to 6, which gives seven empty cells, so each label lands in
                        ' column 7 (width 75) and its amount in column 8.
                        For ix = 0 To n_kolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("UKUPNO :").cellStyle = "HeaderKolona"
                        ' The totals are read from the header row's Iznos, Porez and Sveukupno
                        ' fields, not summed from the item rows above.
                        kRow.AddCell(CDec(dRow.Item("Iznos"))).cellStyle = "Broj2Bold"
                        kRow = tablica.AddRow()
                        For ix = 0 To n_kolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("POREZ :").cellStyle = "HeaderKolona"
                        kRow.AddCell(CDec(dRow.Item("Porez"))).cellStyle = "Broj2Bold"
                        kRow = tablica.AddRow()
                        For ix = 0 To n_kolona - 2
                            kRow.AddCell(String.Empty)
                        Next
                        kRow.AddCell("SVEUKUPNO :").cellStyle = "HeaderKolona"
                        kRow.AddCell(CDec(dRow.Item("Sveukupno"))).cellStyle = "Broj2Bold"

                    End If

                End With

            Next

            ' Save runs once, after all sheets exist; an empty Tablica still saves a workbook with
            ' no sheets added here.
            excel.Save(file_name)

            bRet = True

        Catch ex As Exception
            ' The error is only shown to the user; the caller sees it as a False return.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            bRet = False

        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Builds one sheet with a block per partner: title, optional period and payment filter rows,
    ''' two header rows, a carryover row, entry rows and a totals row. With a non-empty file_name it
    ''' saves the workbook. With an empty file_name it skips saving and instead returns the document
    ''' through exDokument and the registered styles through out_styles, so the caller can extend or
    ''' save it.
    ''' </summary>
    Public Function KarticePartneraExportExcelSinglePage(ByVal file_name As String, _
                                                         ByVal _DatumOd As Date, _
                                                         ByVal _datumDo As Date, _
                                                         ByVal _SviZapisi As Boolean, _
                                                         ByVal intFilterPlacanje As Integer, _
                                                         ByVal kPrintanje As Printanje, _
                                         Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, _
                                         Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean
        Try


            ' Whatever the caller passed in exDokument is replaced, so the caller always receives
            ' the document built here.
            exDokument = New ExcelExportLib.ExcelDocument()

            Dim tablica = exDokument.AddTable("Kartice partnera")

            ' Eight columns: date (75), description (175), then two groups of three amount columns
            ' (75 each).
            tablica.AddColumn(True, 75)
            tablica.AddColumn(True, 175)

            tablica.AddColumn(True, 75)
            tablica.AddColumn(True, 75)
            tablica.AddColumn(True, 75)
            tablica.AddColumn(True, 75)
            tablica.AddColumn(True, 75)
            tablica.AddColumn(True, 75)

            Dim kRow As ExcelRow
            Dim dRow As DataRow

            'my styles
            Dim styleMojHeader = ExcelCellStyle.AddCellStyle("MojHeader")
            styleMojHeader.vertical = eVerticalAlignment.Center
            styleMojHeader.numberFormat = String.Empty
            styleMojHeader.Font.Bold = True

            Dim styleHeaderKolonaGornja = ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
            styleHeaderKolonaGornja.vertical = eVerticalAlignment.Center
            styleHeaderKolonaGornja.numberFormat = String.Empty
            styleHeaderKolonaGornja.Font.Bold = True
            styleHeaderKolonaGornja.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Thin, Color.Black)


            Dim styleHeaderKolonaDoljnja = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            styleHeaderKolonaDoljnja.vertical = eVerticalAlignment.Center
            styleHeaderKolonaDoljnja.numberFormat = String.Empty
            styleHeaderKolonaDoljnja.Font.Bold = True
            ' Has a hair-thin top and a thin bottom border; it is used for the second header row
            ' and for the totals row label cells.
            styleHeaderKolonaDoljnja.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Hair, Color.Black)
            styleHeaderKolonaDoljnja.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Thin, Color.Black)

            Dim styleBroj2 = ExcelCellStyle.AddCellStyle("Broj2")
            styleBroj2.numberFormat = "#,##0.00"
            styleBroj2.horizontal = eHorizontalAlignment.Right


            Dim styleBroj2Bold = ExcelCellStyle.AddCellStyle("Broj2Bold")
            styleBroj2Bold.numberFormat = "#,##0.00"
            styleBroj2Bold.horizontal = eHorizontalAlignment.Right
            styleBroj2Bold.Font.Bold = True

            ' Same borders as HeaderKolonaDoljnja, with a number format, so the totals row forms
            ' one continuous bordered band.
            Dim styleBroj2BoldKolonaDoljnja = ExcelCellStyle.AddCellStyle("Broj2BoldKolonaDoljnja")
            styleBroj2BoldKolonaDoljnja.vertical = eVerticalAlignment.Center
            styleBroj2BoldKolonaDoljnja.numberFormat = "#,##0.00"
            styleBroj2BoldKolonaDoljnja.horizontal = eHorizontalAlignment.Right
            styleBroj2BoldKolonaDoljnja.Font.Bold = True
            styleBroj2BoldKolonaDoljnja.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Hair, Color.Black)
            styleBroj2BoldKolonaDoljnja.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Thin, Color.Black)


            Dim styleBroj4 = ExcelCellStyle.AddCellStyle("DatumBold")
            styleBroj4.numberFormat = "dd.MM.yyyy"
            styleBroj4.Font.Bold = True

            Dim styleBroj4Obicno = ExcelCellStyle.AddCellStyle("Datum")
            styleBroj4Obicno.numberFormat = "dd.MM.yyyy"

            'END STYLES

            For i = 0 To kPrintanje.Tablica.Rows.Count - 1
                dRow = kPrintanje.Tablica.Rows(i)
                ' The first of these two rows stays empty as a spacer between partner blocks; the
                ' second receives the title.
                kRow = tablica.AddRow()
                kRow = tablica.AddRow()

                kRow.AddCell("KARTICA PARTNERA :").cellStyle = "MojHeader"
                kRow = tablica.AddRow()
                kRow.AddCell(dRow.Item("Naziv").ToString).cellStyle = "MojHeader"
                ' The period row is written only for a date-limited run, and it is followed by one
                ' blank row.
                If _SviZapisi = False Then
                    kRow = tablica.AddRow()
                    kRow.AddCell("ZA RAZDOBLJE OD").cellStyle = "MojHeader"
                    kRow.AddCell(eDateType.Date, _DatumOd).cellStyle = "DatumBold"
                    kRow.AddCell("DO").cellStyle = "MojHeader"
                    kRow.AddCell(eDateType.Date, _datumDo).cellStyle = "DatumBold"

                    kRow = tablica.AddRow()

                End If


                ' 0 means no payment filter and no subtitle; 1 means paid invoices; any other
                ' positive value means unpaid. These three cases match the filters built at strRow
                ' below.
                If intFilterPlacanje > 0 Then
                    kRow = tablica.AddRow()
                    If intFilterPlacanje = 1 Then
                        kRow.AddCell("PODMIRENI RAČUNI").cellStyle = "MojHeader"
                    Else
                        kRow.AddCell("NEPODMIRENI RAČUNI").cellStyle = "MojHeader"
                    End If

                End If

                kRow = tablica.AddRow()
                ' The first header row centres POTRAŽUJE over columns 2 to 4 by placing it in
                ' column 3, and DUGUJE over columns 5 to 7 by placing it in column 6.
                kRow.AddCell("DATUM").cellStyle = "HeaderKolonaGornja"
                kRow.AddCell("SADRŽAJ").cellStyle = "HeaderKolonaGornja"
                kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
                kRow.AddCell("POTRAŽUJE").cellStyle = "HeaderKolonaGornja"
                kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
                kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
                kRow.AddCell("DUGUJE").cellStyle = "HeaderKolonaGornja"
                kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"


                ' The second header row names the three amount columns under each group.
                kRow = tablica.AddRow()
                kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell("Iznos").cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell("Porez").cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell("Ukupno").cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell("Iznos").cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell("Porez").cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell("Ukupno").cellStyle = "HeaderKolonaDoljnja"

                Dim strRow As String = String.Empty

                ' Example: partner ID 42 with filter 1 gives "IDPartner = 42 AND Placeno > 0";
                ' filter 2 gives "... AND Placeno = 0".
                If intFilterPlacanje = 0 Then
                    strRow = "IDPartner = " & dRow.Item("ID").ToString

                ElseIf intFilterPlacanje = 1 Then
                    strRow = "IDPartner = " & dRow.Item("ID").ToString & " AND Placeno > 0"

                Else
                    strRow = "IDPartner = " & dRow.Item("ID").ToString & " AND Placeno = 0"

                End If

                ' The entries are sorted by rbr ascending, so the running totals follow that
                ' order.
                Dim rows = kPrintanje.TablicaArtikli.Select(strRow, "rbr ASC")


                ' The total_ variables accumulate the POTRAŽUJE group (columns 2 to 4), and the
                ' total_u_ variables accumulate the DUGUJE group (columns 5 to 7).
                Dim total_iznos = 0D
                Dim total_porez = 0D
                Dim total_ukupno = 0D

                Dim total_u_iznos = 0D
                Dim total_u_porez = 0D
                Dim total_u_ukupno = 0D


                ' Each total starts from the partner's carryover field, and a DBNull carryover
                ' counts as 0.
                If Not dRow.Item("UlazIznos").Equals(DBNull.Value) Then
                    total_iznos = CDec(dRow.Item("UlazIznos"))
                Else
                    total_iznos = 0
                End If


                If Not dRow.Item("UlazPorez").Equals(DBNull.Value) Then
                    total_porez = CDec(dRow.Item("UlazPorez"))
                Else
                    total_porez = 0
                End If

                If Not dRow.Item("UlazUkupno").Equals(DBNull.Value) Then
                    total_ukupno = CDec(dRow.Item("UlazUkupno"))
                Else
                    total_ukupno = 0
                End If

                If Not dRow.Item("IzlazIznos").Equals(DBNull.Value) Then
                    total_u_iznos = CDec(dRow.Item("IzlazIznos"))
                Else
                    total_u_iznos = 0
                End If

                If Not dRow.Item("IzlazPorez").Equals(DBNull.Value) Then
                    total_u_porez = CDec(dRow.Item("IzlazPorez"))
                Else
                    total_u_porez = 0
                End If


                If Not dRow.Item("IzlazUkupno").Equals(DBNull.Value) Then
                    total_u_ukupno = CDec(dRow.Item("IzlazUkupno"))
                Else
                    total_u_ukupno = 0
                End If

                ' The carryover row shows the opening values before any entry is added.
                kRow = tablica.AddRow()
                kRow.AddCell(String.Empty)
                kRow.AddCell("Donos iz prethodnog razdoblja")
                kRow.AddCell(total_iznos).cellStyle = "Broj2Bold"
                kRow.AddCell(total_porez).cellStyle = "Broj2Bold"
                kRow.AddCell(total_ukupno).cellStyle = "Broj2Bold"
                kRow.AddCell(total_u_iznos).cellStyle = "Broj2Bold"
                kRow.AddCell(total_u_porez).cellStyle = "Broj2Bold"
                kRow.AddCell(total_u_ukupno).cellStyle = "Broj2Bold"

                For j = 0 To rows.Length - 1
                    Dim rowStavka = rows(j)

                    kRow = tablica.AddRow()

                    kRow.AddCell(eDateType.Date, CDate(rowStavka.Item("Datum"))).cellStyle = "Datum"
                    kRow.AddCell(rowStavka.Item("Naziv").ToString)

                    ' Vrsta 0 writes into columns 2 to 4. Any other value skips those three cells
                    ' and writes into columns 5 to 7. For example, Vrsta 1 with Iznos 100, Porez
                    ' 25 and Ukupno 125 adds 100, 25 and 125 to the total_u_ sums.
                    If CInt(rowStavka.Item("Vrsta")) = 0 Then
                        kRow.AddCell(CDec(rowStavka.Item("Iznos"))).cellStyle = "Broj2"
                        total_iznos += CDec(rowStavka.Item("Iznos"))

                        kRow.AddCell(CDec(rowStavka.Item("Porez"))).cellStyle = "Broj2"
                        total_porez += CDec(rowStavka.Item("Porez"))

                        kRow.AddCell(CDec(rowStavka.Item("Ukupno"))).cellStyle = "Broj2"
                        total_ukupno += CDec(rowStavka.Item("Ukupno"))

                    Else
                        kRow.SkipCell(3)

                        kRow.AddCell(CDec(rowStavka.Item("Iznos"))).cellStyle = "Broj2"
                        total_u_iznos += CDec(rowStavka.Item("Iznos"))
                        kRow.AddCell(CDec(rowStavka.Item("Porez"))).cellStyle = "Broj2"
                        total_u_porez += CDec(rowStavka.Item("Porez"))

                        kRow.AddCell(CDec(rowStavka.Item("Ukupno"))).cellStyle = "Broj2"
                        total_u_ukupno += CDec(rowStavka.Item("Ukupno"))


                    End If

                Next
                ' Each total is carryover plus entries; for example, UlazIznos 500 plus two Vrsta
                ' 0 entries of 100 and 200 shows 800 under the first Iznos.
                kRow = tablica.AddRow()
                kRow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnja"
                kRow.AddCell(total_iznos).cellStyle = "Broj2BoldKolonaDoljnja"
                kRow.AddCell(total_porez).cellStyle = "Broj2BoldKolonaDoljnja"
                kRow.AddCell(total_ukupno).cellStyle = "Broj2BoldKolonaDoljnja"
                kRow.AddCell(total_u_iznos).cellStyle = "Broj2BoldKolonaDoljnja"
                kRow.AddCell(total_u_porez).cellStyle = "Broj2BoldKolonaDoljnja"
                kRow.AddCell(total_u_ukupno).cellStyle = "Broj2BoldKolonaDoljnja"

                ' Two empty rows follow each block; the next partner adds one more spacer row
                ' before its title.
                kRow = tablica.AddRow()
                kRow = tablica.AddRow()

            Next

            ' An empty file_name skips saving, so the built document reaches the caller only
            ' through exDokument.
            If file_name.Length > 0 Then

                exDokument.Save(file_name)

            Else
                ' out_styles is filled only on the no-save path. It holds every entry in
                ' ExcelCellStyle.styles at this point, so the caller can use the same style names.
                out_styles = New Dictionary(Of String, ExcelCellStyle)()
                For Each style In ExcelCellStyle.styles

                    out_styles.Add(style.Key, style.Value)

                Next

            End If

            ' True means the sheet was built, and also either saved or handed back through the
            ' ByRef parameters.
            Return True

        Catch ex As Exception
            ' After the message box, control falls through to Return False.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")

        End Try

        Return False

    End Function


End Class
