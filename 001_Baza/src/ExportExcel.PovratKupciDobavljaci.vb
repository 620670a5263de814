' Turns return documents held in a Printanje object into an Excel workbook, one worksheet per row
' of its Tablica table. Each function first registers named cell styles in the shared
' ExcelCellStyle registry. Then, for every document row, it writes a header block (title, date,
' partner, address, place, MB or OIB), the matching item rows from TablicaArtikli, a bordered
' closing line and a total. Cells refer to styles only by name, so each string later assigned to
' cellStyle must match a name registered at the start. The customer variant can hand back the
' built document and a copy of the styles instead of saving, while the supplier variant always
' saves to file_name.
Imports ExcelExportLib


Partial Public Class ExportExcel

    ''' <summary>
    ''' Customer variant. exDokument is assigned on the first step, so after a failure the caller's
    ''' variable still holds the partly built document. boolNabCijena changes only one header label.
    ''' With an empty file_name nothing is written; the caller gets exDokument and out_styles to use
    ''' instead.
    ''' </summary>
    Public Function PovratKupciExportExcel(ByVal file_name As String, ByVal kPrintanje As Printanje, Optional ByVal boolNabCijena As Boolean = False, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean
        Try

            exDokument = New ExcelExportLib.ExcelDocument()

            ' AddCellStyle is called on the type, not on exDokument, so these styles land in the
            ' shared ExcelCellStyle.styles collection that is copied into out_styles below.
            Dim stilNaslov As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            stilNaslov.numberFormat = String.Empty
            stilNaslov.Font.Bold = True
            stilNaslov.wrapText = False

            Dim stilHeaderKolona As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolona")
            stilHeaderKolona.numberFormat = String.Empty
            stilHeaderKolona.Font.Bold = True

            Dim stilHeaderKolonaGore As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGore")
            stilHeaderKolonaGore.numberFormat = String.Empty
            stilHeaderKolonaGore.Font.Bold = True
            ' Top and bottom borders frame the column header row, while HeaderKolonaDoljnja below
            ' has only a bottom border and closes the item list.
            stilHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)
            stilHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)

            Dim stilHeaderKolonaDoljnja As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            stilHeaderKolonaDoljnja.numberFormat = String.Empty
            stilHeaderKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)

            Dim stilBroj2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            ' Thousands grouping and two decimals, so 1234.5 is shown as 1,234.50 (the actual
            ' separators follow Excel's locale).
            stilBroj2.numberFormat = "#,##0.00"
            stilBroj2.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            Dim stilDatum As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            stilDatum.numberFormat = "dd.MM.yyyy"
            stilDatum.Font.Bold = True

            Dim stilBrojBold2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            stilBrojBold2.numberFormat = "#,##0.00"
            stilBrojBold2.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            stilBrojBold2.Font.Bold = True

            Dim dr As DataRow
            Dim dt As ExcelExportLib.ExcelTable
            Dim r As ExcelExportLib.ExcelRow

            ' The starting value 6 is never read; each loop pass sets dColCount to 5 before it is
            ' used.
            Dim dColCount As Integer = 6

            For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1

                dr = kPrintanje.Tablica.Rows(i)

                ' For Broj 7 and ID 12345 this gives "007_", the four-digit year and " (id12345)",
                ' which is 18 characters.
                Dim sNazivTablice As String = Format(dr("Broj"), "000") + "_" + Format(dr("Datum"), "yyyy")
                sNazivTablice = (sNazivTablice + " (id" + dr("ID").ToString + ")")

                'ogranicenje na broj karaktera za ime tablice
                If sNazivTablice.Length > 30 Then sNazivTablice = sNazivTablice.Substring(0, 30)

                ' The name was cut to 30 characters above. With a Broj below 1000 the fixed parts
                ' take 13 characters, so IDs of up to 17 digits keep the whole name and longer
                ' ones lose their tail, including the closing parenthesis.
                dt = exDokument.AddTable(sNazivTablice)

                With dt
                    ' Looping 0 To 5 adds six columns, one per item field. dColCount is reused by
                    ' the total row further down.
                    dColCount = 5
                    For col As Integer = 0 To dColCount
                        .AddColumn(False, 100)
                    Next

                End With

                ' The first AddRow leaves an empty top row. r is replaced at once, so the title
                ' goes into the second row.
                r = dt.AddRow()
                r = dt.AddRow()
                r.AddCell("Povratnica kupca br." + Format(dr("Broj"), "000") + "/" + Format(dr("Datum"), "yyyy")).cellStyle = "Naslov"

                r = dt.AddRow()
                r.AddCell("Datum povratnice :")
                r.AddCell(ExcelExportLib.eDateType.Date, CDate(dr("Datum"))).cellStyle = "DatumBold"

                r = dt.AddRow()
                ' The label row is written even when Partner is DBNull. The address and place rows
                ' each start with an empty cell so their value lines up in the second column under
                ' the partner name.
                r.AddCell("Kupac :")

                If Not IsDBNull(dr("Partner")) Then
                    r.AddCell(dr("Partner").ToString).cellStyle = "Naslov"
                End If

                If Not IsDBNull(dr("Adresa")) Then
                    r = dt.AddRow()
                    r.AddCell(String.Empty)
                    r.AddCell(dr("Adresa").ToString).cellStyle = "Naslov"
                End If

                If Not IsDBNull(dr("Mjesto")) Then
                    r = dt.AddRow()
                    r.AddCell(String.Empty)
                    r.AddCell(dr("Mjesto").ToString).cellStyle = "Naslov"
                End If

                ' A value of 0 prints the MB line; any other value prints the OIB line with the
                ' OIB_TEXT prefix. At most one of the two appears, and none if that field is
                ' DBNull.
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                    If Not IsDBNull(dr("Maticni")) Then
                        r = dt.AddRow()
                        r.AddCell(String.Empty)
                        r.AddCell("MB : " + dr("Maticni").ToString).cellStyle = "Naslov"
                    End If
                Else
                    If Not IsDBNull(dr("OIB")) Then
                        r = dt.AddRow()
                        r.AddCell(String.Empty)
                        r.AddCell(bTrenutniJezik.OIB_TEXT + dr("OIB").ToString).cellStyle = "Naslov"
                    End If
                End If

                r = dt.AddRow()
                r.AddCell("Popis artikala :")

                r = dt.AddRow()
                r.AddCell("Naziv artikla").cellStyle = "HeaderKolonaGore"
                r.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                r.AddCell("Mjera").cellStyle = "HeaderKolonaGore"
                r.AddCell("Količina").cellStyle = "HeaderKolonaGore"
                ' The flag changes only this label; the item rows below always read the Cijena
                ' column.
                If Not boolNabCijena Then
                    r.AddCell("Cijena").cellStyle = "HeaderKolonaGore"
                Else
                    r.AddCell("Nab.cijena").cellStyle = "HeaderKolonaGore"
                End If

                r.AddCell("Iznos").cellStyle = "HeaderKolonaGore"

                ' ID is concatenated into the filter expression, and the matches are sorted by rbr
                ' ascending. With no matches there are no item rows, bordered line or total, and
                ' the sheet ends at the column header row.
                Dim rowsStavke() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " + dr("ID").ToString, "rbr")
                If rowsStavke.Length > 0 Then

                    For ij As Integer = 0 To rowsStavke.Length - 1

                        Dim drStavka As DataRow = rowsStavke(ij)
                        r = dt.AddRow()
                        r.AddCell(drStavka("Naziv").ToString)
                        r.AddCell(drStavka("Sifra").ToString)
                        r.AddCell(drStavka("Mjera").ToString)
                        ' CDec throws on DBNull or non-numeric values. The Catch below then ends
                        ' the whole export with False, and no file is saved.
                        r.AddCell(CDec(drStavka("Kolicina"))).cellStyle = "Broj2"
                        r.AddCell(CDec(drStavka("Cijena"))).cellStyle = "Broj2"
                        r.AddCell(CDec(drStavka("Iznos"))).cellStyle = "Broj2"
                    Next

                    r = dt.AddRow()
                    ' dt.columns.Count is 6 here, so six empty bordered cells draw a line under
                    ' the whole item list.
                    For f As Integer = 0 To dt.columns.Count - 1
                        r.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                    Next

                    r = dt.AddRow()
                    ' 0 To dColCount - 2 is 0 To 3, which gives four empty cells. "UKUPNO :"
                    ' therefore lands in column five under the price header, and the amount in
                    ' column six under Iznos.
                    For f As Integer = 0 To dColCount - 2
                        r.AddCell(String.Empty)
                    Next

                    r.AddCell("UKUPNO :").cellStyle = "HeaderKolona"
                    ' The total is read from the document row's Iznos, not summed from the item
                    ' rows above.
                    r.AddCell(CDec(dr("Iznos"))).cellStyle = "Broj2Bold"

                    ' Leaves an empty row after the total.
                    r = dt.AddRow()

                End If

            Next

            ' Set before Save so the written XML, including header texts such as Šifra and
            ' Količina, uses the system's default encoding.
            exDokument.xml_encoding = System.Text.Encoding.Default

            ' A Nothing file_name makes Length throw; the Catch reports it and returns False.
            If file_name.Length > 0 Then

                exDokument.Save(file_name)

            Else

                ' Copies every entry currently in the shared registry, so styles registered by
                ' other code are handed back too. The document itself is not saved on this branch.
                out_styles = New Dictionary(Of String, ExcelCellStyle)
                For Each kvp As KeyValuePair(Of String, ExcelCellStyle) In ExcelCellStyle.styles
                    out_styles.Add(kvp.Key, kvp.Value)
                Next


            End If


            PovratKupciExportExcel = True

        Catch ex As Exception

            ' The exception is shown to the user and not rethrown, so callers only see the False
            ' result.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            PovratKupciExportExcel = False

        End Try
    End Function

    ''' <summary>
    ''' Supplier variant with the same layout. The document stays local and is always saved to
    ''' file_name, and the price header is fixed, so there are no optional parameters.
    ''' </summary>
    Public Function PovratDobavljaciExportExcel(ByVal file_name As String, ByVal kPrintanje As Printanje) As Boolean
        Try

            Dim dExcelDocument As New ExcelExportLib.ExcelDocument()

            Dim stilNaslov As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            stilNaslov.numberFormat = String.Empty
            stilNaslov.Font.Bold = True
            stilNaslov.wrapText = False

            Dim stilHeaderKolona As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolona")
            stilHeaderKolona.numberFormat = String.Empty
            stilHeaderKolona.Font.Bold = True

            Dim stilHeaderKolonaGore As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGore")
            stilHeaderKolonaGore.numberFormat = String.Empty
            stilHeaderKolonaGore.Font.Bold = True
            stilHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)
            stilHeaderKolonaGore.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)

            Dim stilHeaderKolonaDoljnja As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            stilHeaderKolonaDoljnja.numberFormat = String.Empty
            stilHeaderKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, Drawing.Color.Black)

            Dim stilBroj2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            stilBroj2.numberFormat = "#,##0.00"
            stilBroj2.horizontal = ExcelExportLib.eHorizontalAlignment.Right

            Dim stilDatum As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
            stilDatum.numberFormat = "dd.MM.yyyy"
            stilDatum.Font.Bold = True

            Dim stilBrojBold2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
            stilBrojBold2.numberFormat = "#,##0.00"
            stilBrojBold2.horizontal = ExcelExportLib.eHorizontalAlignment.Right
            stilBrojBold2.Font.Bold = True

            Dim dr As DataRow
            Dim dt As ExcelExportLib.ExcelTable
            Dim r As ExcelExportLib.ExcelRow

            Dim dColCount As Integer = 6

            For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1

                dr = kPrintanje.Tablica.Rows(i)

                Dim sNazivTablice As String = Format(dr("Broj"), "000") + "_" + Format(dr("Datum"), "yyyy")
                sNazivTablice = (sNazivTablice + " (id" + dr("ID").ToString + ")")

                'ogranicenje na broj karaktera za ime tablice
                If sNazivTablice.Length > 30 Then sNazivTablice = sNazivTablice.Substring(0, 30)

                dt = dExcelDocument.AddTable(sNazivTablice)

                With dt
                    dColCount = 5
                    For col As Integer = 0 To dColCount
                        .AddColumn(False, 100)
                    Next

                End With

                r = dt.AddRow()
                r = dt.AddRow()
                ' Only the title text differs from the customer variant; the partner label below
                ' still reads "Kupac :".
                r.AddCell("Povratnica dobavljaču br." + Format(dr("Broj"), "000") + "/" + Format(dr("Datum"), "yyyy")).cellStyle = "Naslov"

                r = dt.AddRow()
                r.AddCell("Datum povratnice :")
                r.AddCell(ExcelExportLib.eDateType.Date, CDate(dr("Datum"))).cellStyle = "DatumBold"

                r = dt.AddRow()
                r.AddCell("Kupac :")

                If Not IsDBNull(dr("Partner")) Then
                    r.AddCell(dr("Partner").ToString).cellStyle = "Naslov"
                End If

                If Not IsDBNull(dr("Adresa")) Then
                    r = dt.AddRow()
                    r.AddCell(String.Empty)
                    r.AddCell(dr("Adresa").ToString).cellStyle = "Naslov"
                End If

                If Not IsDBNull(dr("Mjesto")) Then
                    r = dt.AddRow()
                    r.AddCell(String.Empty)
                    r.AddCell(dr("Mjesto").ToString).cellStyle = "Naslov"
                End If

                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                    If Not IsDBNull(dr("Maticni")) Then
                        r = dt.AddRow()
                        r.AddCell(String.Empty)
                        r.AddCell("MB : " + dr("Maticni").ToString).cellStyle = "Naslov"
                    End If
                Else
                    If Not IsDBNull(dr("OIB")) Then
                        r = dt.AddRow()
                        r.AddCell(String.Empty)
                        r.AddCell(bTrenutniJezik.OIB_TEXT + dr("OIB").ToString).cellStyle = "Naslov"
                    End If
                End If

                r = dt.AddRow()
                r.AddCell("Popis artikala :")

                r = dt.AddRow()

                r.AddCell("Naziv artikla").cellStyle = "HeaderKolonaGore"
                r.AddCell("Šifra").cellStyle = "HeaderKolonaGore"
                r.AddCell("Mjera").cellStyle = "HeaderKolonaGore"
                r.AddCell("Količina").cellStyle = "HeaderKolonaGore"

                ' Always the purchase-price label, though the item rows below take their values
                ' from the Cijena column.
                r.AddCell("Nab.cijena").cellStyle = "HeaderKolonaGore"


                r.AddCell("Iznos").cellStyle = "HeaderKolonaGore"

                Dim rowsStavke() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " + dr("ID").ToString, "rbr")
                If rowsStavke.Length > 0 Then

                    For ij As Integer = 0 To rowsStavke.Length - 1

                        Dim drStavka As DataRow = rowsStavke(ij)
                        r = dt.AddRow()
                        r.AddCell(drStavka("Naziv").ToString)
                        r.AddCell(drStavka("Sifra").ToString)
                        r.AddCell(drStavka("Mjera").ToString)
                        r.AddCell(CDec(drStavka("Kolicina"))).cellStyle = "Broj2"
                        r.AddCell(CDec(drStavka("Cijena"))).cellStyle = "Broj2"
                        r.AddCell(CDec(drStavka("Iznos"))).cellStyle = "Broj2"
                    Next

                    r = dt.AddRow()
                    For f As Integer = 0 To dt.columns.Count - 1
                        r.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                    Next

                    r = dt.AddRow()
                    For f As Integer = 0 To dColCount - 2
                        r.AddCell(String.Empty)
                    Next

                    r.AddCell("UKUPNO :").cellStyle = "HeaderKolona"
                    r.AddCell(CDec(dr("Iznos"))).cellStyle = "Broj2Bold"

                    r = dt.AddRow()

                End If

            Next

            dExcelDocument.xml_encoding = System.Text.Encoding.Default

            ' Save is unconditional here, unlike the customer variant, which skips it for an empty
            ' file_name.
            dExcelDocument.Save(file_name)

            PovratDobavljaciExportExcel = True

        Catch ex As Exception

            ' As in the customer variant, the error is only displayed, and the caller sees False.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
            PovratDobavljaciExportExcel = False

        End Try
    End Function

End Class
