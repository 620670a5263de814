' Builds Excel reports from the supplier summary rows in _TablaProdaja, escapes text for XML, and
' releases the class's data tables. Each export registers named cell styles through ExcelExportLib
' and writes a title block with the _DatumOd to _DatumDo period, then a header. It then writes one
' row per table row, in the order set by Sortiranje, IndexSortiranja and SortAsc. A footer follows
' with total, maximum, minimum and average figures from DataTable.Compute. Cells refer to styles
' only by name string, so every name used must be registered earlier in the same method.
Imports System.ComponentModel

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable


#Region "EXPORT U EXCEL"
    ''' <summary>
    ''' Writes a two-column sheet of supplier name and nabava to file_name and returns True once
    ''' saved. Any exception is caught and yields False, including a null nabava in a row or a
    ''' failed save.
    ''' </summary>
    Public Function ExportNabavaDobavljaci(ByVal file_name As String) As Boolean
        Try
            ' The document exists only in memory until excel.Save at the end of the Try.
            Dim excel As New ExcelExportLib.ExcelDocument
            Dim table As ExcelExportLib.ExcelTable = excel.AddTable("Pregled nabave po dobavljačima")

            ' Two columns, one for the name and one for the amount, match the two cells added per
            ' data row below.
            table.AddColumn(True, 130)
            table.AddColumn(True, 130)


            'Stil
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
                ' Styles are registered through a member called on the ExcelCellStyle type and are
                ' looked up later by name. ExportOdnosDobavljaci registers the same names with the
                ' same settings.
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True
            End With

            'Stil 
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder()
            End With
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
                ' The format shows thousands separators and two decimals, so 12345.6 appears as
                ' 12,345.60.
                .numberFormat = "#,##0.00"
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder()
            End With

            ' The Doljnja pair with full borders plus a bottom border is used for the UKUPNO row.
            ' The Avg pair with dark grey hairline left and bottom borders is used for the MAX,
            ' MIN and AVG rows.
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder()
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom)
            End With
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
                .numberFormat = "#,##0.00"
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True
                .AddBorder()
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom)
            End With

            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
            End With
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
                .numberFormat = "#,##0.00"
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
            End With

            ' Data cells use these two styles: names wrap within the column width, and both
            ' columns get a black hairline left border.
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
                .wrapText = True
                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.Black)
            End With

            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
                .numberFormat = "#,##0.00"
                .wrapText = True
                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.Black)
            End With

            ' Layout is a blank row, the title, the period as day.month.year with leading zeros,
            ' another blank row, then the header, so data starts on the sixth row.
            table.AddRow()
            table.AddRow.AddCell("Pregled nabave po dobavljačima").cellStyle = "Naslov"
            table.AddRow.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            table.AddRow()


            Dim r As ExcelExportLib.ExcelRow
            r = table.AddRow()
            r.AddCell("Dobavljač").cellStyle = "Header"
            r.AddCell("Nabava").cellStyle = "Header"

            ' Footer figures are computed over the whole table. Select below uses no filter, so
            ' they cover the same rows that are exported.
            Dim AVG As Decimal
            Dim MAX As Decimal
            Dim MIN As Decimal
            Dim SUM As Decimal
            Try
                ' Rows with nabava of zero are left out of every aggregate, so values 100, 0 and
                ' 50 give an average of 75, not 50; the sum is unaffected. When no row matches,
                ' Compute returns DBNull, the conversion to Decimal throws, and the Catch sets the
                ' figure to 0.
                AVG = _TablaProdaja.Compute("AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                AVG = 0
            End Try
            Try
                MAX = _TablaProdaja.Compute("MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                MAX = 0
            End Try
            Try
                MIN = _TablaProdaja.Compute("MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                MIN = 0
            End Try
            Try
                SUM = _TablaProdaja.Compute("SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                SUM = 0
            End Try

            ' The sort string stays empty, leaving the table's default order, when Sortiranje is
            ' False or IndexSortiranja is neither 0 nor 1.
            Dim sortt As String = String.Empty
            'UPIT
            If Sortiranje = True Then
                Select Case IndexSortiranja
                    Case 0
                        If SortAsc = True Then
                            sortt = "naziv"
                        Else
                            sortt = "naziv DESC"
                        End If
                    Case 1
                        If SortAsc = True Then
                            sortt = "nabava"
                        Else
                            sortt = "nabava DESC"
                        End If
                End Select

            End If
            ' The empty filter selects every row, so only the sort expression shapes the result.
            Dim rows As DataRow() = _TablaProdaja.Select(String.Empty, sortt)
            'UPIT

            For Each row As DataRow In rows
                Dim pom As ExcelExportLib.ExcelRow
                pom = table.AddRow
                pom.AddCell(row("naziv").ToString).cellStyle = "Naziv"
                ' CDec on a DBNull throws, which aborts the whole export through the outer Catch.
                ' Every row therefore needs a numeric nabava, even though the aggregates above
                ' skip nulls.
                pom.AddCell(CDec(row("nabava"))).cellStyle = "Broj2"
            Next


            ' The footer is UKUPNO with the sum, one blank row, then MAX, MIN and AVG; the
            ' trailing blank rows only pad the sheet.
            r = table.AddRow()
            r.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            r.AddCell(SUM).cellStyle = "HeaderKolonaDoljnjaBroj"
            table.AddRow()
            r = table.AddRow()
            r.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            r.AddCell(MAX).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            r = table.AddRow()
            r.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            r.AddCell(MIN).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            r = table.AddRow()
            r.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            r.AddCell(AVG).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            table.AddRow()
            table.AddRow()


            ' Reaching Return True means Save completed without throwing.
            excel.Save(file_name)
            Return True
        Catch ex As Exception

        End Try
        ' Reached only after the Catch has swallowed an exception.
        Return False
    End Function

    ''' <summary>
    ''' Writes a four-column sheet per partner of nabava, prodaja and razlika to file_name,
    ''' returning True on a successful save and False on any exception. The nabava column and its
    ''' footer figures are shown negated, while prodaja and razlika are shown as stored.
    ''' </summary>
    Public Function ExportOdnosDobavljaci(ByVal file_name As String) As Boolean
        Try
            Dim excel As New ExcelExportLib.ExcelDocument
            Dim table As ExcelExportLib.ExcelTable = excel.AddTable("prodaja-nabava-partneri")

            table.AddColumn(True, 175)
            table.AddColumn(True, 100)
            table.AddColumn(True, 100)
            table.AddColumn(True, 130)

            'Stil
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Naslov")
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True
            End With

            'Stil 
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Header")
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder()
            End With
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderBroj")
                .numberFormat = "#,##0.00"
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder()
            End With

            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaText")
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder()
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom)
            End With
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBroj")
                .numberFormat = "#,##0.00"
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder()
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom)
            End With

            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaTextAvg")
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
            End With
            With ExcelExportLib.ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnjaBrojAvg")
                .numberFormat = "#,##0.00"
                .vertical = ExcelExportLib.eVerticalAlignment.Center
                .Font.Bold = True

                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
                .AddBorder(ExcelExportLib.eBorderPosition.Bottom, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.DarkGray)
            End With

            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Naziv")
                .wrapText = True
                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.Black)
            End With

            With ExcelExportLib.ExcelCellStyle.AddCellStyle("Broj2")
                .numberFormat = "#,##0.00"
                .wrapText = True
                .AddBorder(ExcelExportLib.eBorderPosition.Left, ExcelExportLib.eBorderStyle.Continuous, ExcelExportLib.eBorderWeight.Hair, System.Drawing.Color.Black)
            End With

            ' Same layout as the other export: blank row, title, period, blank row and header,
            ' with data from the sixth row.
            table.AddRow()
            table.AddRow.AddCell("Odnos nabava-prodaja po partnerima").cellStyle = "Naslov"
            table.AddRow.AddCell("Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")).cellStyle = "Naslov"
            table.AddRow()


            Dim r As ExcelExportLib.ExcelRow
            r = table.AddRow()
            r.AddCell("Partner").cellStyle = "Header"
            r.AddCell("Nabava").cellStyle = "Header"
            r.AddCell("Prodaja").cellStyle = "Header"
            ' This label describes razlika, but the value is read from the table's razlika column,
            ' not computed here.
            r.AddCell("Razlika (prodaja-nabava)").cellStyle = "Header"

            Dim AVG As Decimal
            Dim MAX As Decimal
            Dim MIN As Decimal
            Dim SUM As Decimal

            Dim AVG_prodaja As Decimal
            Dim MAX_prodaja As Decimal
            Dim MIN_prodaja As Decimal
            Dim SUM_prodaja As Decimal
            Dim AVG_razlika As Decimal
            Dim MAX_razlika As Decimal
            Dim MIN_razlika As Decimal
            Dim SUM_razlika As Decimal

            ' Razlika aggregates keep zero values and skip only nulls. An empty or all-null column
            ' gives DBNull, which the Catch turns into 0.
            Try
                AVG_razlika = _TablaProdaja.Compute("AVG(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                AVG_razlika = 0
            End Try
            Try
                MAX_razlika = _TablaProdaja.Compute("MAX(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                MAX_razlika = 0
            End Try
            Try
                MIN_razlika = _TablaProdaja.Compute("MIN(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                MIN_razlika = 0
            End Try
            Try
                SUM_razlika = _TablaProdaja.Compute("SUM(razlika)", "razlika IS NOT NULL")
            Catch ex As Exception
                SUM_razlika = 0
            End Try

            Try
                ' The prodaja average and sum count zero rows, while MAX and MIN below skip them.
                ' For prodaja 0 and 100 the average is 50 but the minimum is 100.
                AVG_prodaja = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                AVG_prodaja = 0
            End Try
            Try
                MAX_prodaja = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                MAX_prodaja = 0
            End Try
            Try
                MIN_prodaja = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
            Catch ex As Exception
                MIN_prodaja = 0
            End Try
            Try
                SUM_prodaja = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
            Catch ex As Exception
                SUM_prodaja = 0
            End Try


            Try
                ' The nabava column is printed negated, so its footer figures are negated as well;
                ' an average of 40 is shown as -40.
                AVG = _TablaProdaja.Compute("0 - AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                AVG = 0
            End Try
            Try
                ' Negation reverses order, so the largest shown value comes from the smallest
                ' stored one. Stored -100 and -40 display as 100 and 40, and MAX = 0 - MIN(nabava)
                ' = 100; MIN likewise uses MAX(nabava).
                MAX = _TablaProdaja.Compute("0 - MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                MAX = 0
            End Try
            Try
                MIN = _TablaProdaja.Compute("0 - MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                MIN = 0
            End Try
            Try
                SUM = _TablaProdaja.Compute("0- SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
            Catch ex As Exception
                SUM = 0
            End Try


            Dim sortt As String = String.Empty
            'UPIT
            If Sortiranje = True Then
                ' Here index 1 sorts by prodaja and index 2 by nabava, unlike
                ' ExportNabavaDobavljaci, where index 1 means nabava.
                Select Case IndexSortiranja
                    Case 0
                        If SortAsc = True Then
                            sortt = "naziv"
                        Else
                            sortt = "naziv DESC"
                        End If
                    Case 1
                        If SortAsc = True Then
                            sortt = "prodaja"
                        Else
                            sortt = "prodaja DESC"
                        End If
                    Case 2
                        ' The sort runs on stored nabava, but the column shows it negated, so
                        ' ascending display order needs a descending sort. Stored -100 and -40
                        ' sorted DESC give -40 then -100, shown as 40 then 100.
                        If SortAsc = True Then
                            sortt = "nabava DESC"
                        Else
                            sortt = "nabava"
                        End If
                End Select
            End If
            Dim rows As DataRow() = _TablaProdaja.Select(String.Empty, sortt)
            'UPIT

            For Each row As DataRow In rows
                Dim pom As ExcelExportLib.ExcelRow
                pom = table.AddRow
                pom.AddCell(row("naziv").ToString).cellStyle = "Naziv"
                ' Each row needs numeric nabava, prodaja and razlika. A null in any of them makes
                ' CDec throw, and the method returns False.
                pom.AddCell(0 - CDec(row("nabava"))).cellStyle = "Broj2"
                pom.AddCell(CDec(row("prodaja"))).cellStyle = "Broj2"
                pom.AddCell(CDec(row("razlika"))).cellStyle = "Broj2"
            Next


            ' Footer cells follow the header's column order: nabava, prodaja, razlika.
            r = table.AddRow()
            r.AddCell("UKUPNO").cellStyle = "HeaderKolonaDoljnjaText"
            r.AddCell(SUM).cellStyle = "HeaderKolonaDoljnjaBroj"
            r.AddCell(SUM_prodaja).cellStyle = "HeaderKolonaDoljnjaBroj"
            r.AddCell(SUM_razlika).cellStyle = "HeaderKolonaDoljnjaBroj"
            table.AddRow()
            r = table.AddRow()
            r.AddCell("MAX").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            r.AddCell(MAX).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            r.AddCell(MAX_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            r.AddCell(MAX_razlika).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            r = table.AddRow()
            r.AddCell("MIN").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            r.AddCell(MIN).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            r.AddCell(MIN_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            r.AddCell(MIN_razlika).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            r = table.AddRow()
            r.AddCell("AVG").cellStyle = "HeaderKolonaDoljnjaTextAvg"
            r.AddCell(AVG).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            r.AddCell(AVG_prodaja).cellStyle = "HeaderKolonaDoljnjaBrojAvg"
            r.AddCell(AVG_razlika).cellStyle = "HeaderKolonaDoljnjaBrojAvg"

            table.AddRow()
            table.AddRow()

            excel.Save(file_name)
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
#End Region
    ''' <summary>
    ''' Escapes &amp;, &lt;, &gt; and " for XML text or attribute values, and turns Nothing into an
    ''' empty string. Ampersands are replaced first so later entities are not escaped again:
    ''' "a&lt;b" becomes "a&amp;lt;b", whereas handling &amp; last would give "a&amp;amp;lt;b".
    ''' Single quotes pass through unchanged.
    ''' </summary>
    Private Function FormatirajXml(ByVal nesto As String) As String
        If nesto IsNot Nothing Then
            Return nesto.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
        Else
            Return String.Empty
        End If
    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' disposedValue makes repeated calls do nothing. The four tables are disposed on the first
    ''' call whatever the disposing argument is.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            _TablaSortiranje.Dispose()
            _TablaProdajaTemp.Dispose()
            _TablaProdaja.Dispose()
            _TablicaDobavljaci.Dispose()
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Raises PropertyChanged with the given name so listeners bound to this object refresh that
    ''' property. The name must match the property exactly for bindings to react.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
