' Writes Excel reports from the rows of _TablaProdaja and prepares MigraDoc paragraph styles for
' printed output. Each export creates a new ExcelDocument with one sheet of two columns and
' registers named cell styles. It then writes a title block, a header row and one row per DataRow,
' ordered by the shared Sortiranje, IndexSortiranja and SortAsc settings, followed by a totals
' block that DataTable.Compute works out. The file is saved to the given path only when every step
' before it succeeds. DefinirajStilove sets the Normal and Header styles and adds a Table style,
' placing tab stops at the right edge of the text area for the printer's orientation.
Imports System.ComponentModel
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports PdfSharp.Drawing
Imports MigraDoc.DocumentObjectModel.Styles

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

#Region "Private polja"
#End Region

    ''' <summary>
    ''' Exports the daily purchase values (datum, nabava) to file_name. It returns True once Save
    ''' completes; any exception is swallowed by the outer Catch, so the function falls through and
    ''' returns the Boolean default False.
    ''' </summary>
    Public Function ExportNabavaDani(file_name As String) As Boolean

        Try
            Dim app As ExcelExportLib.ExcelDocument = New ExcelExportLib.ExcelDocument

            ' The sheet gets two columns, date and amount, both set up the same way by the two
            ' AddColumn calls below.
            Dim ws As ExcelExportLib.ExcelTable = app.AddTable("Pregled nabave po danima")

            ' Kolone
            With ws
                .AddColumn(True, 130)
                .AddColumn(True, 130)
            End With

            ' Styles are registered by name, and cells pick one up through the cellStyle string,
            ' so every name assigned later must match one of the AddCellStyle names here exactly.
            Dim normalStyle As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            normalStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            normalStyle.Font.Bold = True

            Dim normalBold As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            normalBold.vertical = ExcelExportLib.eVerticalAlignment.Center
            normalBold.Font.Bold = True
            normalBold.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)

            Dim normalBoldE As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            normalBoldE.numberFormat = "#,##0.00"
            normalBoldE.vertical = ExcelExportLib.eVerticalAlignment.Center
            normalBoldE.Font.Bold = True
            normalBoldE.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)

            ' The "Doljnja" styles frame the totals block: thick black top and bottom borders for
            ' the UKUPNO row, and thin dark-gray borders (the Avg variants) for the MAX, MIN and
            ' AVG rows.
            Dim colHeaderTekst As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            colHeaderTekst.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderTekst.Font.Bold = True
            colHeaderTekst.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)
            colHeaderTekst.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)

            Dim colHeaderKolonaBroj As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            colHeaderKolonaBroj.numberFormat = "#,##0.00"
            colHeaderKolonaBroj.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderKolonaBroj.Font.Bold = True
            colHeaderKolonaBroj.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)
            colHeaderKolonaBroj.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)


            Dim colHeaderTekstAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            colHeaderTekstAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderTekstAvg.Font.Bold = True
            colHeaderTekstAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)
            colHeaderTekstAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)

            Dim colHeaderKolonaBrojAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            colHeaderKolonaBrojAvg.numberFormat = "#,##0.00"
            colHeaderKolonaBrojAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderKolonaBrojAvg.Font.Bold = True
            colHeaderKolonaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)
            colHeaderKolonaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)

            ' Gives each data row a thin bottom border and shows dates as day.month.year, the same
            ' pattern used for the period line.
            Dim datum As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Datum")
            datum.numberFormat = "dd.MM.yyyy"
            datum.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.Black)

            Dim broj2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            broj2.numberFormat = "#,##0.00"
            broj2.wrapText = True
            broj2.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.Black)


            ' The first AddRow leaves row 1 empty. The title goes in row 2, the period in row 3,
            ' row 4 stays blank and the column headers go in row 5.
            Dim row As ExcelExportLib.ExcelRow = ws.AddRow

            row = ws.AddRow
            row.AddCell("Pregled nabave po danima").cellStyle = "Naslov"

            row = ws.AddRow
            ' _DatumOd and _DatumDo are only shown here as text and are not used to filter rows;
            ' every row of _TablaProdaja is exported.
            row.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"


            row = ws.AddRow
            row = ws.AddRow
            row.AddCell("Datum").cellStyle = "Header"
            row.AddCell("Nabava").cellStyle = "Header"

            Dim uk_neto As Decimal
            Dim uk_bruto As Decimal
            Dim uk_bruto_rabat As Decimal
            Dim uk_brutom_rabat As Decimal

            ' Each aggregate skips null and zero amounts. If no row matches, Compute returns
            ' DBNull, CDec throws and the Catch stores 0, so an empty table shows 0 for SUM, MAX,
            ' MIN and AVG. Because zeros are skipped, values 10, 0 and 20 give AVG 15, MIN 10, MAX
            ' 20 and SUM 30.
            Try
                uk_bruto_rabat = CDec(_TablaProdaja.Compute("AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                uk_bruto_rabat = 0
            End Try


            Try
                uk_brutom_rabat = CDec(_TablaProdaja.Compute("MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                uk_brutom_rabat = 0
            End Try

            Try
                uk_bruto = CDec(_TablaProdaja.Compute("MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                uk_bruto = 0
            End Try


            Try
                uk_neto = CDec(_TablaProdaja.Compute("SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0"))
            Catch ex As Exception
                uk_neto = 0
            End Try



            ' An empty sort string keeps the table's own row order. This happens when Sortiranje
            ' is False or when IndexSortiranja is anything other than 0 or 1.
            Dim sort As String = String.Empty

            If Sortiranje = True Then
                Select Case IndexSortiranja
                    Case 0 'datum
                        If SortAsc = True Then
                            sort = "datum"
                        Else
                            sort = "datum DESC"
                        End If

                    Case 1 'ukupno
                        If SortAsc = True Then
                            sort = "nabava"
                        Else
                            sort = "nabava DESC"
                        End If

                End Select
            End If


            ' An empty filter selects every row; the sort expression only orders them.
            Dim r As DataRow() = _TablaProdaja.Select(String.Empty, sort)

            For i As Integer = 0 To r.Length - 1

                Dim rr As DataRow = r(i)
                With rr
                    row = ws.AddRow
                    ' datum must not be null. CDate of DBNull throws, the outer Catch ends the
                    ' export, and no file is saved.
                    row.AddCell(ExcelExportLib.eDateType.DateTime, CDate(.Item("datum"))).cellStyle = "Datum"
                    ' A null nabava is written as 0.
                    row.AddCell(If(IsDBNull(.Item("nabava")), 0D, CDec(.Item("nabava")))).cellStyle = "Broj2"

                End With

            Next

            ' The totals follow the last data row directly: UKUPNO, then one blank row, then MAX,
            ' MIN and AVG in that order.
            row = ws.AddRow()
            row.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            row.AddCell(uk_neto).cellStyle = "HeaderKolonaDoljnjaBroj"

            ws.AddRow()

            row = ws.AddRow()
            row.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(uk_brutom_rabat).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            row = ws.AddRow()
            row.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(uk_bruto).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            row = ws.AddRow()
            row.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(uk_bruto_rabat).cellStyle = "HeaderKolonaDoljnjaBrojAvg"


            ws.AddRow()
            ws.AddRow()

            ' Save is the last step that can fail, so a True result means the file was written.
            app.Save(file_name)

            Return True

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Exports sales per customer (naziv, prodaja) with the same layout as ExportNabavaDani. The
    ''' aggregates use different filters, though, and the neto argument does not affect the output.
    ''' </summary>
    Public Function ExportProdajaDobavljaci(file_name As String, neto As Boolean) As Boolean

        Try
            Dim app As ExcelExportLib.ExcelDocument = New ExcelExportLib.ExcelDocument

            ' The styles below repeat the ones in ExportNabavaDani, plus "Naziv" for wrapped text
            ' cells. The style names must stay in step with the cellStyle strings used further
            ' down.
            Dim ws As ExcelExportLib.ExcelTable = app.AddTable("Prodaja po kupcima")

            ' Kolone
            With ws
                .AddColumn(True, 130)
                .AddColumn(True, 130)
            End With

            Dim normalStyle As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
            normalStyle.vertical = ExcelExportLib.eVerticalAlignment.Center
            normalStyle.Font.Bold = True

            Dim normalBold As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
            normalBold.vertical = ExcelExportLib.eVerticalAlignment.Center
            normalBold.Font.Bold = True
            normalBold.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)

            Dim normalBoldE As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
            normalBoldE.numberFormat = "#,##0.00"
            normalBoldE.vertical = ExcelExportLib.eVerticalAlignment.Center
            normalBoldE.Font.Bold = True
            normalBoldE.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)

            Dim colHeaderTekst As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
            colHeaderTekst.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderTekst.Font.Bold = True
            colHeaderTekst.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)
            colHeaderTekst.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)

            Dim colHeaderKolonaBroj As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
            colHeaderKolonaBroj.numberFormat = "#,##0.00"
            colHeaderKolonaBroj.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderKolonaBroj.Font.Bold = True
            colHeaderKolonaBroj.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)
            colHeaderKolonaBroj.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thick, System.Drawing.Color.Black)

            Dim colHeaderTekstAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
            colHeaderTekstAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderTekstAvg.Font.Bold = True
            colHeaderTekstAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)
            colHeaderTekstAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)

            Dim colHeaderKolonaBrojAvg As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
            colHeaderKolonaBrojAvg.numberFormat = "#,##0.00"
            colHeaderKolonaBrojAvg.vertical = ExcelExportLib.eVerticalAlignment.Center
            colHeaderKolonaBrojAvg.Font.Bold = True
            colHeaderKolonaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)
            colHeaderKolonaBrojAvg.AddBorder(ExcelExportLib.eBorderPosition.Top, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.DarkGray)

            ' The name column wraps its text, so long customer names grow the row height instead
            ' of spilling into the amount column.
            Dim naziv As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
            naziv.wrapText = True
            naziv.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.Black)

            Dim broj2 As ExcelExportLib.ExcelCellStyle = ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
            broj2.numberFormat = "#,##0.00"
            broj2.wrapText = True
            broj2.AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Thin, System.Drawing.Color.Black)


            Dim row As ExcelExportLib.ExcelRow = ws.AddRow

            row = ws.AddRow
            ' The layout is the same as in ExportNabavaDani: a blank row 1, the title in row 2,
            ' the period in row 3, a blank row 4 and the headers in row 5.
            row.AddCell("Pregled prodaje po kupcima").cellStyle = "Naslov"

            row = ws.AddRow
            row.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"


            row = ws.AddRow
            row = ws.AddRow
            row.AddCell("Kupac").cellStyle = "Header"
            row.AddCell("Prodaja").cellStyle = "Header"

            Dim uk_neto As Decimal
            Dim uk_bruto As Decimal
            Dim uk_bruto_rabat As Decimal
            Dim uk_brutom_rabat As Decimal



            ' Unlike MAX and MIN, AVG and SUM here only skip nulls, so zero sales count toward the
            ' average. Values 10, 0 and 20 give AVG 10, MIN 10, MAX 20 and SUM 30. Any Compute
            ' result that is DBNull turns into 0 through the Catch.
            Try
                uk_bruto_rabat = CDec(_TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL"))
            Catch ex As Exception
                uk_bruto_rabat = 0
            End Try


            Try
                ' MAX and MIN ignore zero sales. When all sales are zero or null, both fall back
                ' to 0 through the Catch.
                uk_brutom_rabat = CDec(_TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"))
            Catch ex As Exception
                uk_brutom_rabat = 0
            End Try

            Try
                uk_bruto = CDec(_TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0"))
            Catch ex As Exception
                uk_bruto = 0
            End Try


            Try
                uk_neto = CDec(_TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL"))
            Catch ex As Exception
                uk_neto = 0
            End Try

            ' Index 0 orders by customer name and index 1 by amount. Any other index leaves the
            ' table's own row order.
            Dim sort As String = String.Empty

            If Sortiranje = True Then
                Select Case IndexSortiranja
                    Case 0 'naziv
                        If SortAsc = True Then
                            sort = "naziv"
                        Else
                            sort = "naziv DESC"
                        End If

                    Case 1 'ukupno
                        If SortAsc = True Then
                            sort = "prodaja"
                        Else
                            sort = "prodaja DESC"
                        End If

                End Select
            End If

            ' Every row is written. The sort string only changes the order in which the rows
            ' appear on the sheet.
            Dim r As DataRow() = _TablaProdaja.Select(String.Empty, sort)

            For i As Integer = 0 To r.Length - 1

                Dim rr As DataRow = r(i)
                With rr
                    row = ws.AddRow
                    row.AddCell(.Item("naziv").ToString).cellStyle = "Naziv"
                    ' prodaja must not be null here. CDec of DBNull throws, and the outer Catch
                    ' makes the function return False without saving.
                    row.AddCell(CDec(.Item("prodaja"))).cellStyle = "Broj2"

                End With

            Next

            row = ws.AddRow()
            row.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            ' uk_neto was computed before the loop from the whole table, so it is the same
            ' whatever sort order was chosen.
            row.AddCell(uk_neto).cellStyle = "HeaderKolonaDoljnjaBroj"

            ws.AddRow()

            row = ws.AddRow()
            row.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(uk_brutom_rabat).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            row = ws.AddRow()
            row.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(uk_bruto).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            row = ws.AddRow()
            row.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            row.AddCell(uk_bruto_rabat).cellStyle = "HeaderKolonaDoljnjaBrojAvg"


            ws.AddRow()
            ws.AddRow()

            ' The file is written only after every data and totals row has been added. An
            ' exception earlier leaves no file and returns False.
            app.Save(file_name)

            Return True

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Prepares the MigraDoc document's styles before any content is added. It sets the Normal font
    ''' to fontM, gives Header the fontV font and a right-aligned tab at the right edge of the text
    ''' area, and adds a Table style based on Normal.
    ''' </summary>
    Private Sub DefinirajStilove(document As Document, fontV As MigraDoc.DocumentObjectModel.Font, fontM As MigraDoc.DocumentObjectModel.Font, fontF As MigraDoc.DocumentObjectModel.Font, _postavkePrintera As System.Drawing.Printing.PrinterSettings)
        '=== STILOVI  ====================================================================
        'Stil predlozak  
        document.Styles("Normal").Font = fontM.Clone

        'Stil header-a
        Dim style As MigraDoc.DocumentObjectModel.Style = document.Styles("Header")
        ' This holds the tab position as a MigraDoc unit string in centimetres. For example, a 21
        ' cm page width with 2.5 cm left and right margins gives "16cm".
        Dim tab_na_kraju As String = String.Empty

        ' When the printer is landscape, the page height minus the left and right margins is used
        ' as the line length, since the long side runs across the page.
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            tab_na_kraju = CStr(document.DefaultPageSetup.PageHeight.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter) & "cm"
        Else
            ' In portrait it is the page width minus the left and right margins, since tab
            ' positions are measured from the left margin.
            tab_na_kraju = (document.DefaultPageSetup.PageWidth.Centimeter - document.DefaultPageSetup.LeftMargin.Centimeter - document.DefaultPageSetup.RightMargin.Centimeter).ToString & "cm"
        End If

        ' With a right-aligned tab at the text width, text after a tab in a Header paragraph ends
        ' flush with the right margin.
        style.ParagraphFormat.AddTabStop(tab_na_kraju, MigraDoc.DocumentObjectModel.TabAlignment.Right)
        ' The font is cloned so that later changes to the Header style's font do not reach the
        ' caller's fontV object or other styles.
        style.Font = fontV.Clone

        'Stil predloška za izradu tabele i ostalu grafiku
        Dim stilPredlozak As MigraDoc.DocumentObjectModel.Style = document.Styles.AddStyle("Table", "Normal")
        ' Because Table inherits from Normal, resetting the font to a clone of fontM keeps it
        ' independent of the Normal style's font object.
        stilPredlozak.Font = fontM.Clone
        ' The Table style gets a tab stop at the same right-edge position but with default
        ' alignment, so text after the tab starts at that point rather than ending there.
        stilPredlozak.ParagraphFormat.AddTabStop(tab_na_kraju)

    End Sub

End Class
