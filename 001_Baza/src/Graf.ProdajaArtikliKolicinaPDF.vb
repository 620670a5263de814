' Builds a printable report of sold quantity per article from the rows of _TablaProdaja and writes
' it to a file as PDF or RTF, then opens that file. Page format and orientation come from the
' printer settings. Fonts and colours come from the shared template bPredlozakFaktura, and sort
' choices come from the class fields Sortiranje, IndexSortiranja and SortAsc. The steps run in a
' fixed order: page setup, then styles, then the usable width, then the header margin. After that
' come the optional chart, the title, one table of header, data and summary rows, and finally
' rendering. The target file is deleted first so the renderer writes a fresh file.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering


Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable




    ''' <summary>
    ''' A file_format of 0 gives PDF and any other value gives RTF. When imgGraf is Nothing, the
    ''' chart is left out and the report starts at the title.
    ''' </summary>
    Public Function ExportProdajaArtikliKolicinaPDF(ByVal _filename As String, ByVal file_format As Integer, ByVal _postavkePrintera As PrinterSettings, ByVal imgGraf As Drawing.Image) As Byte


        ' Usable text width in millimetres between the left and right margins. It drives the three
        ' column widths and the chart width.
        Dim cjelina As Double
        ' Starts at 0 because it is an Integer, so the header row fills cells 0, 1 and 2 from this
        ' cursor.
        Dim indexColumn As Integer

        Dim doc As New Document
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.app.example"
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            doc.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        Dim HeightUnit, WidthUnit As Unit
        ' Variant paper kinds such as Small, Extra, Transverse and Rotated collapse to their base
        ' format. The kinds with empty branches, and any kind not listed, leave PageFormat at
        ' whatever DefaultPageSetup already holds.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind 'Vraca format stranice tipa A4, A3...
            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2
                doc.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.B5
            Case PaperKind.Ledger
                doc.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case PaperKind.Legal, PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Standard11x17
                doc.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case PaperKind.Tabloid
            Case PaperKind.Statement
            Case PaperKind.Executive
            Case PaperKind.B4
            Case PaperKind.Folio
            Case PaperKind.Quarto
            Case PaperKind.Standard10x14
            Case PaperKind.TabloidExtra
            Case PaperKind.APlus
            Case PaperKind.BPlus
            Case PaperKind.JapaneseDoublePostcard
            Case PaperKind.JapaneseEnvelopeKakuNumber2
            Case PaperKind.JapaneseEnvelopeKakuNumber3
            Case PaperKind.JapaneseEnvelopeChouNumber3
            Case PaperKind.JapaneseEnvelopeChouNumber4
            Case PaperKind.B4JisRotated
            Case PaperKind.JapanesePostcardRotated
            Case PaperKind.JapaneseDoublePostcardRotated
        End Select
        ' GetPageSize returns the size of the chosen format. Those values are written back
        ' explicitly so that the width calculation further down reads the same numbers.
        PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, WidthUnit, HeightUnit)
        doc.DefaultPageSetup.PageHeight = HeightUnit
        doc.DefaultPageSetup.PageWidth = WidthUnit


        ' The size is cast to Unit, and Underline is cast from the template font's Boolean to
        ' MigraDoc's Underline enum. Each colour is rebuilt from the template's A, R, G and B
        ' bytes.
        Dim fontHeader As New Font(bPredlozakFaktura.FakturaFontV.Name, CType(bPredlozakFaktura.FakturaFontV.Size, Unit))
        fontHeader.Bold = bPredlozakFaktura.FakturaFontV.Bold
        fontHeader.Underline = CType(bPredlozakFaktura.FakturaFontV.Underline, Underline)
        fontHeader.Italic = bPredlozakFaktura.FakturaFontV.Italic
        fontHeader.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim fontContent As New Font(bPredlozakFaktura.FakturaFontM.Name, CType(bPredlozakFaktura.FakturaFontM.Size, Unit))
        fontContent.Bold = bPredlozakFaktura.FakturaFontM.Bold
        fontContent.Underline = CType(bPredlozakFaktura.FakturaFontM.Underline, Underline)
        fontContent.Italic = bPredlozakFaktura.FakturaFontM.Italic
        fontContent.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim fontDodatno As New Font(bPredlozakFaktura.FakturaFontDodatno.Name, CType(bPredlozakFaktura.FakturaFontDodatno.Size, Unit))
        fontDodatno.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        fontDodatno.Underline = CType(bPredlozakFaktura.FakturaFontDodatno.Underline, Underline)
        fontDodatno.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        fontDodatno.Color = New Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        ' The totals font starts from the content font with bold forced on.
        Dim fontUkupno As New Font(bPredlozakFaktura.FakturaFontM.Name, CType(bPredlozakFaktura.FakturaFontM.Size, Unit))
        fontUkupno.Bold = True
        fontUkupno.Underline = CType(bPredlozakFaktura.FakturaFontM.Underline, Underline)
        fontUkupno.Italic = bPredlozakFaktura.FakturaFontM.Italic

        ' The clone is taken before fontUkupno gets its colour on the next lines, so fontUkupnoMax
        ' does not receive the content colour. It keeps bold only when FakturaUkupnoBold is True.
        ' Only fontUkupnoMax is used for the summary rows.
        Dim fontUkupnoMax As Font = fontUkupno.Clone
        If bPredlozakFaktura.FakturaUkupnoBold = False Then fontUkupnoMax.Bold = False
        fontUkupno.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        ' The title font is always bold, whatever the template says.
        Dim fontNaslov As New Font(bPredlozakFaktura.FakturaFontNaslov.Name, CType(bPredlozakFaktura.FakturaFontNaslov.Size, Unit))
        fontNaslov.Bold = True
        fontNaslov.Underline = CType(bPredlozakFaktura.FakturaFontNaslov.Underline, Underline)
        fontNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        fontNaslov.Color = New Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim fontFooter As New Font(bPredlozakFaktura.FakturaFontF.Name, CType(bPredlozakFaktura.FakturaFontF.Size, Unit))
        fontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        fontFooter.Underline = CType(bPredlozakFaktura.FakturaFontF.Underline, Underline)
        fontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        fontFooter.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        'Definiraj stilove
        DefinirajStilove(doc, fontHeader, fontContent, fontFooter, _postavkePrintera)


        ' In landscape the usable width comes from the page height minus the left and right
        ' margins. The page size is set from the format alone, and Orientation turns it. For
        ' example, a 297 mm height with 20 mm left and right margins gives 257 mm.
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            cjelina = HeightUnit.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            ' The margins read here are those present after DefinirajStilove. For example, a 210
            ' mm width with 20 mm left and right margins gives 170 mm.
            cjelina = WidthUnit.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        ' Author is assigned again with the same value set at the start.
        doc.Info.Title = "Pregled količina prodaje artikala"
        doc.Info.Subject = "Pregled količina prodaje artikala"
        doc.Info.Author = "inFarkturiranje"

        ' FakturaHeader uses this measurer to size its text, so its font is swapped to the header
        ' font before that call.
        Dim shape As New TextMeasurement(fontContent)
        ' Three equal columns. For example, 170 mm gives about 56.67 mm each.
        Dim cellWidth As Double = cjelina / 3
        Dim section As Section = doc.AddSection()

        shape.Font = fontHeader.Clone

        ' FakturaHeader's return value, in millimetres, becomes the section's top margin so the
        ' body starts below the header.
        section.PageSetup.TopMargin = Unit.FromMillimeter(FakturaHeader(section, shape, cjelina)) 'H1

        shape.Font = fontNaslov.Clone

        Dim chart_file As String
        ' The chart is saved as a PNG under a fixed name in a subfolder of the DajInternetCache
        ' path, so each export overwrites the previous image. The section refers to the image by
        ' its path, so the file must still exist when the document is rendered below.
        If imgGraf IsNot Nothing Then
            If System.IO.Directory.Exists(DajInternetCache() & "/inFarkturiranje") = False Then System.IO.Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
            chart_file = DajInternetCache() & "/inFarkturiranje/tmp.png"
            imgGraf.Save(chart_file, System.Drawing.Imaging.ImageFormat.Png)

            Dim thumbnail As Shapes.Image = section.AddImage(chart_file)
            thumbnail.LockAspectRatio = True
            ' With the aspect ratio locked, height follows width. For example, an 800×400 px chart
            ' placed at 170 mm wide becomes 85 mm tall.
            thumbnail.Width = Unit.FromMillimeter(cjelina)
        End If

        ' Two-line title with the period limits _DatumOd and _DatumDo formatted as dd.MM.yyyy.
        Dim pNaslov As Paragraph = section.AddParagraph("Pregled količina prodaje artikala" & vbNewLine & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
        pNaslov.Format.Font = fontNaslov.Clone
        pNaslov.Format.Alignment = ParagraphAlignment.Center
        pNaslov.Style = "Heading1"
        pNaslov.Format.SpaceBefore = Unit.FromCentimeter(1)
        pNaslov.Format.SpaceAfter = Unit.FromCentimeter(1)

#Region "Order Header Table - Bold b/c its content"
        ' One table holds the column header row, every data row and the four summary rows. The
        ' style name "Table" has to exist among the document's styles.
        Dim tableheader As Table = section.AddTable
        Dim column As Column
        tableheader.Style = "Table"
        'create the header of the table
        column = tableheader.AddColumn(Unit.FromMillimeter(cellWidth))

        column = tableheader.AddColumn(Unit.FromMillimeter(cellWidth))

        column = tableheader.AddColumn(Unit.FromMillimeter(cellWidth))
        ' Only the quantity column is right-aligned, so the numbers line up on their last digit.
        column.Format.Alignment = ParagraphAlignment.Right

        Dim row As Tables.Row = tableheader.AddRow
        row.Format.Font = fontContent.Clone
        row.Cells(indexColumn).AddParagraph("Šifra")
        indexColumn += 1
        row.Cells(indexColumn).AddParagraph("Naziv")
        indexColumn += 1
        row.Cells(indexColumn).AddParagraph("Količina")

        ' Rows.Count is 1 at this point, so these top and bottom lines frame only the header row
        ' and not the data rows added later.
        tableheader.SetEdge(0, 0, tableheader.Columns.Count, tableheader.Rows.Count, Edge.Top, BorderStyle.Single, 1)
        tableheader.SetEdge(0, 0, tableheader.Columns.Count, tableheader.Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

        'Calculate the Avg, Max, Min and Total values
        Dim decAvg As Decimal
        Dim decMax As Decimal
        Dim decMin As Decimal
        Dim decTotal As Decimal
        Try
            ' Compute returns DBNull when no row matches, and CDec then throws, so each statistic
            ' falls back to 0. AVG and SUM take every non-null quantity, while MAX and MIN also
            ' skip zeros. For example, quantities 0, 2 and 4 give AVG 2, SUM 6, MAX 4 and MIN 2.
            decAvg = CDec(_TablaProdaja.Compute("AVG(kolicina)", "kolicina IS NOT NULL"))
        Catch ex As Exception
            decAvg = 0
        End Try
        Try
            decMax = CDec(_TablaProdaja.Compute("MAX(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0"))
        Catch ex As Exception
            decMax = 0
        End Try
        Try
            decMin = CDec(_TablaProdaja.Compute("MIN(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0"))
        Catch ex As Exception
            decMin = 0
        End Try
        Try
            decTotal = CDec(_TablaProdaja.Compute("SUM(kolicina)", "kolicina IS NOT NULL"))
        Catch ex As Exception
            decTotal = 0
        End Try

        'Define the sort direction
        Dim sSortString As String = String.Empty
        ' Builds the sort argument for DataTable.Select as a column name, with DESC added for
        ' descending order. When Sortiranje is False, or IndexSortiranja is outside 0 to 2, the
        ' string stays empty and no sort is applied.
        If Sortiranje = True Then
            Select Case IndexSortiranja
                Case 0 '"Šifra"
                    If SortAsc = True Then
                        sSortString = "sifra"
                    Else
                        sSortString = "sifra DESC"
                    End If
                Case 1 '"Naziv"
                    If SortAsc = True Then
                        sSortString = "naziv"
                    Else
                        sSortString = "naziv DESC"
                    End If
                Case 2 '"Količina"
                    If SortAsc = True Then
                        sSortString = "kolicina"
                    Else
                        sSortString = "kolicina DESC"
                    End If
            End Select
        End If

        ' The empty filter selects every row, including rows with a null quantity that the
        ' statistics above leave out.
        Dim arrRows As DataRow() = _TablaProdaja.Select(String.Empty, sSortString)
        For i As Integer = 0 To arrRows.Length - 1
            ' The cursor resets for each row, so its three cells land in columns 0, 1 and 2.
            indexColumn = 0
            Dim _RowData As DataRow = arrRows(i)
            row = tableheader.AddRow
            row.Format.Font = fontContent.Clone
            row.Cells(indexColumn).AddParagraph(arrRows(i)("sifra").ToString)
            indexColumn += 1
            row.Cells(indexColumn).AddParagraph(arrRows(i)("naziv").ToString)
            indexColumn += 1
            ' Two decimals using the current culture's separators. For example, 3 becomes 3.00
            ' under a culture with a point separator.
            row.Cells(indexColumn).AddParagraph(FormatNumber(arrRows(i)("kolicina"), 2))
            ' Each data row gets a visible bottom border, which rules off the lines of the table.
            row.Borders.Bottom.Visible = True
        Next

        ' Summary rows start at column 1, so each label sits under Naziv and each value under
        ' Količina, with column 0 left blank.
        indexColumn = 1
        row = tableheader.AddRow
        row.Format.Font = fontUkupnoMax.Clone
        row.Cells(indexColumn).AddParagraph("UKUPNO")
        indexColumn += 1
        row.Cells(indexColumn).AddParagraph(FormatNumber(decTotal, 2))

        indexColumn = 1
        row = tableheader.AddRow
        row.Format.Font = fontUkupnoMax.Clone
        row.Cells(indexColumn).AddParagraph("MAX")
        indexColumn += 1
        row.Cells(indexColumn).AddParagraph(FormatNumber(decMax, 2))

        indexColumn = 1
        row = tableheader.AddRow
        row.Format.Font = fontUkupnoMax.Clone
        row.Cells(indexColumn).AddParagraph("MIN")
        indexColumn += 1
        row.Cells(indexColumn).AddParagraph(FormatNumber(decMin, 2))

        indexColumn = 1
        row = tableheader.AddRow
        row.Format.Font = fontUkupnoMax.Clone
        row.Cells(indexColumn).AddParagraph("AVG")
        indexColumn += 1
        row.Cells(indexColumn).AddParagraph(FormatNumber(decAvg, 2))

        indexColumn = 1

#End Region

        ' If the old file cannot be deleted, the message is shown and the method leaves without
        ' rendering or opening anything.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
        End If

        If file_format = 0 Then
            ' The True argument makes the PDF renderer use Unicode text, which keeps characters
            ' such as č and Š in the titles and data.
            Dim pdfRenderer As New PdfDocumentRenderer(True)
            pdfRenderer.Document = doc
            pdfRenderer.RenderDocument()
            pdfRenderer.Save(_filename)
        Else
            ' The third argument of Render is the working directory for relative image paths. Here
            ' it is Nothing, and the chart path is already absolute.
            Dim rtfRenderer As New RtfDocumentRenderer()
            rtfRenderer.Render(doc, _filename, Nothing)
        End If

        ' Runs for both formats and receives the path just written.
        OtvoriDatoteku(_filename)

    End Function

End Class
