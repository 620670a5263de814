' Builds Excel workbooks with one sheet per partner row of kPrintanje.Tablica, in two layouts. The
' partner card splits each movement into two three-column amount groups and adds an opening
' balance and running totals. The debt book lists invoices with their payments and ends with
' invoiced, paid and outstanding totals. Both methods create a fresh ExcelDocument, register named
' cell styles in the shared ExcelCellStyle registry, derive a unique sheet name per partner, then
' fetch that partner's detail rows with DataTable.Select. A non-empty file_name saves the
' workbook; an empty one leaves it in exDokument and copies the style registry into out_styles,
' and any exception is shown in a message box and the method returns False.
Partial Public Class ExportExcel

  ''' <summary>
  ''' Each sheet holds title rows, then a period row only when _SviZapisi is False, then an optional
  ''' settled/unsettled label. After those come a two-row column header, an opening-balance row, one
  ''' row per detail line and a closing UKUPNO row. intFilterPlacanje 0 takes all lines of the
  ''' partner, 1 only lines with Placeno &gt; 0, and any other value lines with Placeno = 0.
  ''' </summary>
  Public Function KarticePartneraExportExcelMultiPage(ByVal file_name As String, ByVal _DatumOd As Date, ByVal _datumDo As Date, ByVal _SviZapisi As Boolean, ByVal intFilterPlacanje As Integer, ByVal kPrintanje As Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean

    Try
      Dim dr As DataRow
      Dim strNazivPartnera As String

      ' The new document goes into the ByRef parameter first, so a caller passing a variable gets
      ' this workbook even when file_name is empty and nothing is saved.
      exDokument = New ExcelExportLib.ExcelDocument

      ' AddCellStyle is called on the type, not on an instance, and cells below refer to these
      ' styles only by their name strings, so renaming a style means renaming every matching
      ' cellStyle assignment too.
      Dim mojHeader = ExcelExportLib.ExcelCellStyle.AddCellStyle("MojHeader")
      mojHeader.vertical = ExcelExportLib.eVerticalAlignment.center
      mojHeader.numberFormat = String.Empty
      mojHeader.Font.Bold = True

      Dim HeaderKolonaGornja = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
      HeaderKolonaGornja.vertical = ExcelExportLib.eVerticalAlignment.center
      HeaderKolonaGornja.numberFormat = String.Empty
      HeaderKolonaGornja.Font.Bold = True
      HeaderKolonaGornja.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, System.Drawing.Color.Black)


      ' The lower header row pairs a thin left border with a medium bottom border; together with
      ' the medium left border of the upper row it frames the two-row header.
      Dim HeaderKolonaDoljnja = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
      HeaderKolonaDoljnja.vertical = ExcelExportLib.eVerticalAlignment.center
      HeaderKolonaDoljnja.numberFormat = String.Empty
      HeaderKolonaDoljnja.Font.Bold = True
      HeaderKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)
      HeaderKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, System.Drawing.Color.Black)

      Dim stil_broj_2 = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
      stil_broj_2.numberFormat = "#,##0.00"
      stil_broj_2.horizontal = ExcelExportLib.eHorizontalAlignment.right

      Dim stil_broj_2_bold = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2Bold")
      stil_broj_2_bold.numberFormat = "#,##0.00"
      stil_broj_2_bold.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_broj_2_bold.Font.Bold = True

      Dim stil_Broj2BoldKolonaDoljnja = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2BoldKolonaDoljnja")
      stil_Broj2BoldKolonaDoljnja.vertical = ExcelExportLib.eVerticalAlignment.center
      stil_Broj2BoldKolonaDoljnja.numberFormat = "#,##0.00"
      stil_Broj2BoldKolonaDoljnja.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_Broj2BoldKolonaDoljnja.Font.Bold = True
      stil_Broj2BoldKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)
      stil_Broj2BoldKolonaDoljnja.AddBorder(ExcelExportLib.eBorderPosition.bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, System.Drawing.Color.Black)

      Dim stil_datum_bold = ExcelExportLib.ExcelCellStyle.AddCellStyle("DatumBold")
      stil_datum_bold.numberFormat = "dd.MM.yyyy"
      stil_datum_bold.Font.Bold = True

      Dim stil_datum = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
      stil_datum.numberFormat = "dd.MM.yyyy"

      ' Sheet names already used in this workbook, compared without regard to case, since Excel
      ' treats sheet names that differ only in case as the same sheet.
      Dim nazivi As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

      For j = 0 To kPrintanje.Tablica.Rows.Count - 1
        dr = kPrintanje.Tablica.Rows(j)
        ' Strips or replaces characters that Excel does not accept in sheet names. Partners whose
        ' names are equal after cleaning and cutting to 30 characters get a numbered suffix.
        strNazivPartnera = dr.Item("Naziv").ToString.Trim().Replace("'", String.Empty).Replace("/", "_").Replace("\", String.Empty).Replace("]", String.Empty).Replace("[", String.Empty).Replace("*", String.Empty).Replace("?", String.Empty).Replace("""", String.Empty).Replace(":", String.Empty)

        ' Cutting to 30 keeps the plain name inside Excel's 31-character sheet-name limit.
        If strNazivPartnera.Length > 30 Then
          strNazivPartnera = strNazivPartnera.Substring(0, 30)
        End If

        Dim osnovniNaziv As String = strNazivPartnera
        Dim brojNaziva As Integer = 1
        ' HashSet.Add returns False for a name already taken, so the loop tries _2, _3 and so on,
        ' shortening the base so the result never passes 31 characters. Example: a second partner
        ' with the same 30-character cleaned name gets Min(30, 31 - 2) = 29 characters plus "_2",
        ' 31 in all; a short name such as "ABC" simply becomes "ABC_2".
        While Not nazivi.Add(strNazivPartnera)
          brojNaziva += 1
          Dim sufiks As String = "_" & brojNaziva.ToString()
          strNazivPartnera = osnovniNaziv.Substring(0, Math.Min(osnovniNaziv.Length, 31 - sufiks.Length)) & sufiks
        End While

        Dim table = exDokument.AddTable(strNazivPartnera)

        ' Eight columns: date, a wide content column, then three amount columns (amount, tax,
        ' total) for POTRAŽUJE and three for DUGUJE.
        table.AddColumn(True, 75)
        table.AddColumn(True, 175)
        table.AddColumn(True, 75)
        table.AddColumn(True, 75)
        table.AddColumn(True, 75)
        table.AddColumn(True, 75)
        table.AddColumn(True, 75)
        table.AddColumn(True, 75)

        Dim row As ExcelExportLib.ExcelRow

        ' The returned row is left empty as a top margin.
        row = table.AddRow

        row = table.AddRow
        row.AddCell("KARTICA PARTNERA :").cellStyle = "MojHeader"
        row = table.AddRow
        ' Shows the name exactly as stored in the row, not the cleaned and shortened sheet name.
        row.AddCell(dr.Item("Naziv").ToString()).cellStyle = "MojHeader"


        ' The period row appears only when the report is limited to a date range, and a blank row
        ' follows it before the header.
        If _SviZapisi = False Then
          row = table.AddRow
          row.AddCell("ZA RAZDOBLJE OD").cellStyle = "MojHeader"
          row.AddCell(ExcelExportLib.eDateType.date, _DatumOd).cellStyle = "DatumBold"
          row.AddCell("DO").cellStyle = "MojHeader"
          row.AddCell(ExcelExportLib.eDateType.date, _datumDo).cellStyle = "DatumBold"

          row = table.AddRow
        End If

        ' Only a positive filter prints a label: 1 gives the settled label, any other positive
        ' value the unsettled one, and 0 or less prints nothing.
        If intFilterPlacanje > 0 Then
          row = table.AddRow
          If intFilterPlacanje = 1 Then
            row.AddCell("PODMIRENI RAČUNI").cellStyle = "MojHeader"
          Else
            row.AddCell("NEPODMIRENI RAČUNI").cellStyle = "MojHeader"
          End If
        End If

        ' Each group label sits over the middle (Porez) column of its three-column group, in the
        ' fourth and seventh columns. The empty cells still carry the style, so the border runs
        ' along the whole row.
        row = table.AddRow
        row.AddCell("DATUM").cellStyle = "HeaderKolonaGornja"
        row.AddCell("SADRŽAJ").cellStyle = "HeaderKolonaGornja"
        row.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
        row.AddCell("POTRAŽUJE").cellStyle = "HeaderKolonaGornja"
        row.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
        row.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"
        row.AddCell("DUGUJE").cellStyle = "HeaderKolonaGornja"
        row.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

        row = table.AddRow
        row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
        row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
        row.AddCell("Iznos").cellStyle = "HeaderKolonaDoljnja"
        row.AddCell("Porez").cellStyle = "HeaderKolonaDoljnja"
        row.AddCell("Ukupno").cellStyle = "HeaderKolonaDoljnja"
        row.AddCell("Iznos").cellStyle = "HeaderKolonaDoljnja"
        row.AddCell("Porez").cellStyle = "HeaderKolonaDoljnja"
        row.AddCell("Ukupno").cellStyle = "HeaderKolonaDoljnja"

        ' The partner ID is concatenated into a DataTable.Select expression; the Placeno condition
        ' follows the same three-way split as the label above.
        Dim uvjet_WHERE As String = String.Empty
        If intFilterPlacanje = 0 Then
          uvjet_WHERE = "IDPartner = " & dr.Item("ID").ToString

        ElseIf intFilterPlacanje = 1 Then
          '' PODMIRENI RACUNI
          uvjet_WHERE = "IDPartner = " & dr.Item("ID").ToString & " AND Placeno > 0"

        Else
          '' NEPODMIRENI RACUNI
          uvjet_WHERE = "IDPartner = " & dr.Item("ID").ToString & " AND Placeno = 0"
        End If

        ' Detail lines of this partner, ordered by rbr.
        Dim drArtikli() As DataRow = kPrintanje.TablicaArtikli.Select(uvjet_WHERE, "rbr ASC")

        ' Running totals for the two amount groups; they start from the opening balances read
        ' below, so the closing row shows opening balance plus all listed lines.
        Dim NaPartneraIznos As Decimal
        Dim NaPartneraPorez As Decimal
        Dim NaPartneraUkupno As Decimal

        Dim DugujePartneruIznos As Decimal
        Dim DugujePartneruPorez As Decimal
        Dim DugujePartneruUkupno As Decimal

        ' Each of the six opening-balance columns falls back to 0 when DBNull, so a partner
        ' without a carried-over balance still gets a numeric row.
        If dr.Item("UlazIznos").Equals(DBNull.Value) = False Then
          NaPartneraIznos = dr.Item("UlazIznos")
        Else
          NaPartneraIznos = 0
        End If

        If dr.Item("UlazPorez").Equals(DBNull.Value) = False Then
          NaPartneraPorez = dr.Item("UlazPorez")
        Else
          NaPartneraPorez = 0
        End If

        If dr.Item("UlazUkupno").Equals(DBNull.Value) = False Then
          NaPartneraUkupno = dr.Item("UlazUkupno")
        Else
          NaPartneraUkupno = 0
        End If

        If dr.Item("IzlazIznos").Equals(DBNull.Value) = False Then
          DugujePartneruIznos = dr.Item("IzlazIznos")
        Else
          DugujePartneruIznos = 0
        End If

        If dr.Item("IzlazPorez").Equals(DBNull.Value) = False Then
          DugujePartneruPorez = dr.Item("IzlazPorez")
        Else
          DugujePartneruPorez = 0
        End If

        If dr.Item("IzlazUkupno").Equals(DBNull.Value) = False Then
          DugujePartneruUkupno = dr.Item("IzlazUkupno")
        Else
          DugujePartneruUkupno = 0
        End If

        ' Ulaz values go under POTRAŽUJE and Izlaz values under DUGUJE, the same groups that the
        ' loop below adds each line to.
        row = table.AddRow
        row.AddCell(String.Empty)
        row.AddCell("Donos iz prethodnog razdoblja")
        row.AddCell(NaPartneraIznos).cellStyle = "Broj2Bold"
        row.AddCell(NaPartneraPorez).cellStyle = "Broj2Bold"
        row.AddCell(NaPartneraUkupno).cellStyle = "Broj2Bold"
        row.AddCell(DugujePartneruIznos).cellStyle = "Broj2Bold"
        row.AddCell(DugujePartneruPorez).cellStyle = "Broj2Bold"
        row.AddCell(DugujePartneruUkupno).cellStyle = "Broj2Bold"


        ' CDate and CDec throw on DBNull, so a detail line missing Datum, Vrsta or an amount ends
        ' the export through the Catch.
        For i = 0 To drArtikli.Length - 1
          Dim dr_artikli = drArtikli(i)

          row = table.AddRow
          row.AddCell(ExcelExportLib.eDateType.date, CDate(dr_artikli("Datum"))).cellStyle = "Datum"
          row.AddCell(dr_artikli("Naziv").ToString)

          ' Vrsta 0 fills the first group; any other value skips those three cells and fills the
          ' second, so each line has amounts in one group only. Example: UlazUkupno 100 plus two
          ' Vrsta 0 lines with Ukupno 50 and 25 gives 175 in the first group's closing total.
          If CInt(dr_artikli("Vrsta")) = 0 Then
            row.AddCell(CDec(dr_artikli("Iznos"))).cellStyle = "Broj2"
            NaPartneraIznos += CDec(dr_artikli("Iznos"))

            row.AddCell(CDec(dr_artikli("Porez"))).cellStyle = "Broj2"
            NaPartneraPorez += CDec(dr_artikli("Porez"))

            row.AddCell(CDec(dr_artikli("Ukupno"))).cellStyle = "Broj2"
            NaPartneraUkupno += CDec(dr_artikli("Ukupno"))

          Else
            row.SkipCell(3)

            row.AddCell(CDec(dr_artikli("Iznos"))).cellStyle = "Broj2"
            DugujePartneruIznos += CDec(dr_artikli("Iznos"))

            row.AddCell(CDec(dr_artikli("Porez"))).cellStyle = "Broj2"
            DugujePartneruPorez += CDec(dr_artikli("Porez"))

            row.AddCell(CDec(dr_artikli("Ukupno"))).cellStyle = "Broj2"
            DugujePartneruUkupno += CDec(dr_artikli("Ukupno"))

          End If
        Next

        ' The labels take the lower header style and the totals a matching bold bordered number
        ' style, closing the table at the bottom.
        row = table.AddRow
        row.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
        row.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnja"
        row.AddCell(NaPartneraIznos).cellStyle = "Broj2BoldKolonaDoljnja"
        row.AddCell(NaPartneraPorez).cellStyle = "Broj2BoldKolonaDoljnja"
        row.AddCell(NaPartneraUkupno).cellStyle = "Broj2BoldKolonaDoljnja"

        row.AddCell(DugujePartneruIznos).cellStyle = "Broj2BoldKolonaDoljnja"
        row.AddCell(DugujePartneruPorez).cellStyle = "Broj2BoldKolonaDoljnja"
        row.AddCell(DugujePartneruUkupno).cellStyle = "Broj2BoldKolonaDoljnja"

        ' Two empty rows end each sheet.
        row = table.AddRow
        row = table.AddRow
      Next

      ' With an empty name nothing is saved: the caller keeps the document through exDokument and
      ' gets the styles in out_styles. A Nothing file_name throws on Length and lands in the
      ' Catch.
      If file_name.Length > 0 Then
        exDokument.Save(file_name)
      Else
        ' The copy takes everything the shared registry holds at this moment, not only the styles
        ' registered above.
        out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
        For Each kvp In ExcelExportLib.ExcelCellStyle.styles
          out_styles.Add(kvp.Key, kvp.Value)
        Next
      End If

      Return True

    Catch ex As Exception
      ' Save runs only after every sheet is built, so a failure in any partner leaves no file,
      ' though exDokument still holds the sheets built before the failure.
      MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")

    End Try

  End Function

  ''' <summary>
  ''' Three columns per sheet: date, text and amount. Invoices of the partner are listed by date,
  ''' each followed by its payments from TablicaArtikli1, which are matched on IDRacun and ordered
  ''' by date. Payments show as negative amounts but add positively to uplaceno, so the final row,
  ''' ukupno - uplaceno, is what remains unpaid.
  ''' </summary>
  Public Function KnjigeDugovanja(ByVal file_name As String, ByVal kPrintanje As Printanje, Optional ByRef exDokument As ExcelExportLib.ExcelDocument = Nothing, Optional ByRef out_styles As Dictionary(Of String, ExcelExportLib.ExcelCellStyle) = Nothing) As Boolean

    Try
      Dim dr As DataRow
      Dim ukupno, uplaceno As Decimal
      Dim strNazivPartnera As String

      exDokument = New ExcelExportLib.ExcelDocument

      ' MojHeader, HeaderKolonaGornja and Datum share their names with styles of the partner-card
      ' export; Datum here adds a left border that the invoice rows rely on.
      Dim mojHeader = ExcelExportLib.ExcelCellStyle.AddCellStyle("MojHeader")
      mojHeader.vertical = ExcelExportLib.eVerticalAlignment.center
      mojHeader.numberFormat = String.Empty
      mojHeader.Font.Bold = True

      Dim HeaderKolonaGornja = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
      HeaderKolonaGornja.vertical = ExcelExportLib.eVerticalAlignment.center
      HeaderKolonaGornja.numberFormat = String.Empty
      HeaderKolonaGornja.Font.Bold = True
      HeaderKolonaGornja.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.medium, System.Drawing.Color.Black)

      ' The Racun styles carry a thin left border and go on invoice rows. The Uplata styles have
      ' no border, which sets the payment rows apart from the invoice above them.
      Dim racunBroj2 = ExcelExportLib.ExcelCellStyle.AddCellStyle("RacunBroj2")
      racunBroj2.numberFormat = "#,##0.00"
      racunBroj2.horizontal = ExcelExportLib.eHorizontalAlignment.right
      racunBroj2.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)

      Dim racunStil2 = ExcelExportLib.ExcelCellStyle.AddCellStyle("RacunStil2")
      racunStil2.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)

      Dim uplataBroj2 = ExcelExportLib.ExcelCellStyle.AddCellStyle("UplataBroj2")
      uplataBroj2.numberFormat = "#,##0.00"
      uplataBroj2.horizontal = ExcelExportLib.eHorizontalAlignment.right

      Dim uplataStil2 = ExcelExportLib.ExcelCellStyle.AddCellStyle("UplataStil2")
      uplataStil2.horizontal = ExcelExportLib.eHorizontalAlignment.right

      ' The Broj2 variants style the amount cells and the Stil2 variants the label cells of the
      ' three total rows: Top goes on RAČUNI UKUPNO, Centar on UPLATE UKUPNO and Dole on RAZLIKA.
      ' Their borders differ row by row to frame that block.
      Dim stil_Broj2BoldKolonaDoljnjaCentar = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2BoldKolonaDoljnjaCentar")
      stil_Broj2BoldKolonaDoljnjaCentar.vertical = ExcelExportLib.eVerticalAlignment.center
      stil_Broj2BoldKolonaDoljnjaCentar.numberFormat = "#,##0.00"
      stil_Broj2BoldKolonaDoljnjaCentar.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_Broj2BoldKolonaDoljnjaCentar.Font.Bold = True
      stil_Broj2BoldKolonaDoljnjaCentar.AddBorder(ExcelExportLib.eBorderPosition.top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)


      Dim stil_Stil2BoldKolonaDoljnjaCentar = ExcelExportLib.ExcelCellStyle.AddCellStyle("Stil2BoldKolonaDoljnjaCentar")
      stil_Stil2BoldKolonaDoljnjaCentar.vertical = ExcelExportLib.eVerticalAlignment.center
      stil_Stil2BoldKolonaDoljnjaCentar.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_Stil2BoldKolonaDoljnjaCentar.Font.Bold = True
      stil_Stil2BoldKolonaDoljnjaCentar.AddBorder(ExcelExportLib.eBorderPosition.right, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)

      Dim stil_Broj2BoldKolonaDoljnjaTop = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2BoldKolonaDoljnjaTop")
      stil_Broj2BoldKolonaDoljnjaTop.vertical = ExcelExportLib.eVerticalAlignment.center
      stil_Broj2BoldKolonaDoljnjaTop.numberFormat = "#,##0.00"
      stil_Broj2BoldKolonaDoljnjaTop.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_Broj2BoldKolonaDoljnjaTop.Font.Bold = True
      stil_Broj2BoldKolonaDoljnjaTop.AddBorder(ExcelExportLib.eBorderPosition.top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)
      stil_Broj2BoldKolonaDoljnjaTop.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)


      Dim stil_Stil2BoldKolonaDoljnjaTop = ExcelExportLib.ExcelCellStyle.AddCellStyle("Stil2BoldKolonaDoljnjaTop")
      stil_Stil2BoldKolonaDoljnjaTop.vertical = ExcelExportLib.eVerticalAlignment.center
      stil_Stil2BoldKolonaDoljnjaTop.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_Stil2BoldKolonaDoljnjaTop.Font.Bold = True
      stil_Stil2BoldKolonaDoljnjaTop.AddBorder(ExcelExportLib.eBorderPosition.right, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)
      stil_Stil2BoldKolonaDoljnjaTop.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)

      Dim stil_Broj2BoldKolonaDoljnjaDole = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2BoldKolonaDoljnjaDole")
      stil_Broj2BoldKolonaDoljnjaDole.vertical = ExcelExportLib.eVerticalAlignment.center
      stil_Broj2BoldKolonaDoljnjaDole.numberFormat = "#,##0.00"
      stil_Broj2BoldKolonaDoljnjaDole.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_Broj2BoldKolonaDoljnjaDole.Font.Bold = True
      stil_Broj2BoldKolonaDoljnjaDole.AddBorder(ExcelExportLib.eBorderPosition.top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)
      stil_Broj2BoldKolonaDoljnjaDole.AddBorder(ExcelExportLib.eBorderPosition.bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)

      Dim stil_Stil2BoldKolonaDoljnjaDole = ExcelExportLib.ExcelCellStyle.AddCellStyle("Stil2BoldKolonaDoljnjaDole")
      stil_Stil2BoldKolonaDoljnjaDole.vertical = ExcelExportLib.eVerticalAlignment.center
      stil_Stil2BoldKolonaDoljnjaDole.horizontal = ExcelExportLib.eHorizontalAlignment.right
      stil_Stil2BoldKolonaDoljnjaDole.Font.Bold = True
      stil_Stil2BoldKolonaDoljnjaDole.AddBorder(ExcelExportLib.eBorderPosition.right, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)
      stil_Stil2BoldKolonaDoljnjaDole.AddBorder(ExcelExportLib.eBorderPosition.bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)


      Dim stil_datum = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
      stil_datum.numberFormat = "dd.MM.yyyy"
      stil_datum.AddBorder(ExcelExportLib.eBorderPosition.left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.thin, System.Drawing.Color.Black)

      Dim nazivi As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

      For j = 0 To kPrintanje.Tablica.Rows.Count - 1
        dr = kPrintanje.Tablica.Rows(j)
        ' Both totals restart for each partner, because each sheet sums only its own invoices and
        ' payments.
        uplaceno = 0
        ukupno = 0
        ' Same sheet-name cleaning, 30-character cut and numbered suffix as in KarticePartneraExportExcelMultiPage.
        strNazivPartnera = dr.Item("Naziv").ToString.Trim().Replace("'", String.Empty).Replace("/", "_").Replace("\", String.Empty).Replace("]", String.Empty).Replace("[", String.Empty).Replace("*", String.Empty).Replace("?", String.Empty).Replace("""", String.Empty).Replace(":", String.Empty)

        If strNazivPartnera.Length > 30 Then
          strNazivPartnera = strNazivPartnera.Substring(0, 30)
        End If

        Dim osnovniNaziv As String = strNazivPartnera
        Dim brojNaziva As Integer = 1
        While Not nazivi.Add(strNazivPartnera)
          brojNaziva += 1
          Dim sufiks As String = "_" & brojNaziva.ToString()
          strNazivPartnera = osnovniNaziv.Substring(0, Math.Min(osnovniNaziv.Length, 31 - sufiks.Length)) & sufiks
        End While

        Dim table = exDokument.AddTable(strNazivPartnera)

        ' Three columns: date, invoice or payment text, amount.
        table.AddColumn(True, 100)
        table.AddColumn(True, 275)
        table.AddColumn(True, 150)

        ' The returned row is discarded, leaving the first row empty.
        table.AddRow

        Dim row As ExcelExportLib.ExcelRow

        row = table.AddRow
        row.AddCell("KNJIGA DUGOVANJA :").cellStyle = "MojHeader"
        row = table.AddRow
        row.AddCell(dr.Item("Naziv").ToString()).cellStyle = "MojHeader"

        row = table.AddRow
        row.AddCell("DATUM").cellStyle = "HeaderKolonaGornja"
        row.AddCell("RAČUN").cellStyle = "HeaderKolonaGornja"
        row.AddCell("IZNOS").cellStyle = "HeaderKolonaGornja"

        ' Invoices of this partner, oldest first; the ID is concatenated into the Select
        ' expression.
        Dim drArtikli() As DataRow = kPrintanje.TablicaArtikli.Select("IDPartner = " & dr.Item("ID").ToString, "Datum ASC")

        For i = 0 To drArtikli.Length - 1
          Dim dr_r As DataRow = drArtikli(i)

          row = table.AddRow
          Dim br_racuna As String = "Račun br." & dr_r.Item("Broj").ToString()
          ' A Sustav value above 0 adds the (maloprodaja) marker to the invoice text; 0 or less
          ' leaves the plain number. CInt throws on DBNull.
          If CInt(dr_r.Item("Sustav")) > 0 Then
            br_racuna &= " (maloprodaja)"
          End If

          row.AddCell(ExcelExportLib.eDateType.date, CDate(dr_r.Item("Datum"))).cellStyle = "Datum"
          row.AddCell(br_racuna).cellStyle = "RacunStil2"

          row.AddCell(CDec(dr_r.Item("Sveukupno"))).cellStyle = "RacunBroj2"
          ' ukupno adds each invoice's Sveukupno; a DBNull there throws in CDec and ends the
          ' export through the Catch.
          ukupno += CDec(dr_r.Item("Sveukupno"))

          '' uplate
          Dim drArtikli1() As DataRow = kPrintanje.TablicaArtikli1.Select("IDRacun = " & dr_r.Item("ID").ToString, "Datum")

          If drArtikli1.Length() > 0 Then
            For v = 0 To drArtikli1.Length - 1
              Dim dr_u As DataRow = drArtikli1(v)

              row = table.AddRow
              row.AddCell(String.Empty)
              ' The payment date is written as text inside the label, unlike invoice dates, which
              ' are date cells in the first column.
              row.AddCell("UPLATA " & Format(dr_u.Item("Datum"), "dd.MM.yyyy")).cellStyle = "UplataStil2"
              ' Negated so the amount column reads as the invoice minus its payments, while
              ' uplaceno keeps the positive sum. Example: an invoice of 1000 with payments of 300
              ' and 200 shows 1000, -300 and -200; UPLATE UKUPNO is 500 and RAZLIKA is 500.
              row.AddCell(0 - CDec(dr_u.Item("Iznos"))).cellStyle = "UplataBroj2"
              uplaceno += CDec(dr_u.Item("Iznos"))
            Next
          End If
        Next

        row = table.AddRow()
        ' The empty first cell takes the Datum style for its left border, carrying the column line
        ' into the totals block.
        row.AddCell(String.Empty).cellStyle = "Datum"
        row.AddCell("RAČUNI UKUPNO :").cellStyle = "Stil2BoldKolonaDoljnjaTop"
        row.AddCell(ukupno).cellStyle = "Broj2BoldKolonaDoljnjaTop"

        row = table.AddRow
        row.AddCell(String.Empty)
        row.AddCell("UPLATE UKUPNO :").cellStyle = "Stil2BoldKolonaDoljnjaCentar"
        row.AddCell(uplaceno).cellStyle = "Broj2BoldKolonaDoljnjaCentar"

        row = table.AddRow
        row.AddCell(String.Empty)
        row.AddCell("RAZLIKA (DUGUJE) :").cellStyle = "Stil2BoldKolonaDoljnjaDole"
        ' Positive when more was invoiced than paid, negative when the payments exceed the
        ' invoices.
        row.AddCell(ukupno - uplaceno).cellStyle = "Broj2BoldKolonaDoljnjaDole"

        row = table.AddRow
        row = table.AddRow
      Next

      ' Same choice between saving the file and handing back the document and styles as in the
      ' partner-card export.
      If file_name.Length > 0 Then
        exDokument.Save(file_name)
      Else
        out_styles = New Dictionary(Of String, ExcelExportLib.ExcelCellStyle)
        For Each kvp In ExcelExportLib.ExcelCellStyle.styles
          out_styles.Add(kvp.Key, kvp.Value)
        Next
      End If

      Return True

    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")

    End Try

  End Function

End Class
