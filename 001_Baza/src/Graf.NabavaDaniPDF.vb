' Exports a per-day purchases report ("nabava") from _TablaProdaja to PDF or RTF using MigraDoc.
' ExportNabavaDaniPDF takes page size and orientation from the printer settings and fonts and
' colours from bPredlozakFaktura. It then calls DefinirajStilove and FakturaHeader, adds an
' optional chart image, a titled two-column table of dates and amounts, and total, maximum,
' minimum and average rows. The target file is deleted first, the chosen renderer writes it, and
' OtvoriDatoteku opens the result.
Imports Baza.Tipovi
Imports Jezici.JezikExtension
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports Serilog

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Permissions

Imports ExcelExportLib

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

    Public Function ExportNabavaDaniPDF(ByVal _filename As String, ByVal file_format As Integer, ByVal _postavkePrintera As Printing.PrinterSettings, ByVal imgGraf As Image) As Byte
        ' Column index into the current row. It starts at 0 by default and is reset to 0 before
        ' each new row is filled.
        Dim i As Integer

        Dim Dokument As New Document
        Dokument.Info.Author = "inFarkturiranje"
        Dokument.Info.Comment = "inFarkturiranje 1.0" & vbCrLf & "http://www.billing-app.example"
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            Dokument.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            Dokument.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Each printer paper kind, including its extra, transverse and rotated variants, maps to
        ' its base MigraDoc format. Any unlisted kind falls to Case Else and leaves the document's
        ' default page format in place.
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Printing.PaperKind.A4, Printing.PaperKind.A4Small, Printing.PaperKind.A4Extra, Printing.PaperKind.A4Transverse, Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra, Printing.PaperKind.A3Transverse, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Printing.PaperKind.A5, Printing.PaperKind.A5Transverse, Printing.PaperKind.A5Extra, Printing.PaperKind.A5Rotated
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Transverse, Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated
                Dokument.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra
                Dokument.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Printing.PaperKind.Letter, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterExtra, Printing.PaperKind.LetterTransverse, Printing.PaperKind.LetterExtraTransverse, Printing.PaperKind.LetterPlus, Printing.PaperKind.LetterRotated
                Dokument.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Printing.PaperKind.A2
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated
                Dokument.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Printing.PaperKind.Standard11x17
                Dokument.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case Printing.PaperKind.Ledger
                Dokument.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Else
        End Select

        Dim paperWidth As MigraDoc.DocumentObjectModel.Unit
        Dim paperHeight As MigraDoc.DocumentObjectModel.Unit
        ' Page width and height are set explicitly from the chosen format. The values are not
        ' swapped for landscape, which is why printableWidth below uses paperHeight in that case.
        PageSetup.GetPageSize(Dokument.DefaultPageSetup.PageFormat, paperWidth, paperHeight)

        Dokument.DefaultPageSetup.PageHeight = paperHeight
        Dokument.DefaultPageSetup.PageWidth = paperWidth

        Dim NaslovniFont As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        NaslovniFont.Bold = bPredlozakFaktura.FakturaFontV.Bold
        NaslovniFont.Underline = bPredlozakFaktura.FakturaFontV.Underline
        NaslovniFont.Italic = bPredlozakFaktura.FakturaFontV.Italic
        NaslovniFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim NormalFont As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        NormalFont.Bold = bPredlozakFaktura.FakturaFontM.Bold
        NormalFont.Underline = bPredlozakFaktura.FakturaFontM.Underline
        NormalFont.Italic = bPredlozakFaktura.FakturaFontM.Italic
        NormalFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim DodatniFont As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        DodatniFont.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        DodatniFont.Underline = bPredlozakFaktura.FakturaFontDodatno.Underline
        DodatniFont.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        DodatniFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        Dim TableFontUkupno As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        TableFontUkupno.Bold = True
        TableFontUkupno.Underline = bPredlozakFaktura.FakturaFontM.Underline
        TableFontUkupno.Italic = bPredlozakFaktura.FakturaFontM.Italic

        ' The clone is taken before TableFontUkupno gets its colour. The summary-row font
        ' therefore carries name, size, underline and italic, with bold only when
        ' FakturaUkupnoBold is set.
        Dim _tableFontUkupno_0 As MigraDoc.DocumentObjectModel.Font
        _tableFontUkupno_0 = TableFontUkupno.Clone

        If bPredlozakFaktura.FakturaUkupnoBold = False Then
            _tableFontUkupno_0.Bold = False
        End If

        TableFontUkupno.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        Dim NaslovFakture As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        NaslovFakture.Bold = True
        NaslovFakture.Underline = bPredlozakFaktura.FakturaFontNaslov.Underline
        NaslovFakture.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        NaslovFakture.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim FooterFont As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FooterFont.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FooterFont.Underline = bPredlozakFaktura.FakturaFontF.Underline
        FooterFont.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FooterFont.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' Styles must exist before "Heading1" and "Table" are assigned to the title and table
        ' below.
        DefinirajStilove(Dokument, NormalFont, DodatniFont, FooterFont, _postavkePrintera)

        Dim printableWidth As Double
        If _postavkePrintera.DefaultPageSettings.Landscape = True Then
            ' In landscape the long side (paperHeight) is the usable width, so the left and right
            ' margins are subtracted from it.
            printableWidth = paperHeight.Millimeter - (Dokument.DefaultPageSetup.RightMargin.Millimeter + Dokument.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            ' Portrait width is the short side minus both margins. For example, A4 is 210 mm wide,
            ' so 20 mm margins on each side give 170 mm.
            printableWidth = paperWidth.Millimeter - (Dokument.DefaultPageSetup.RightMargin.Millimeter + Dokument.DefaultPageSetup.LeftMargin.Millimeter)
        End If


        Dokument.Info.Title = "Pregled nabave po danima"
        Dokument.Info.Subject = "Pregled nabave po danima"
        Dokument.Info.Author = "inFarkturiranje"

        Dim _tm As New MigraDoc.DocumentObjectModel.TextMeasurement(NormalFont)

        ' The two table columns split the printable width equally, so the 170 mm example yields
        ' two 85 mm columns.
        Dim prW As Double = printableWidth / 2

        ' Create a Section

        Dim section As Section = Dokument.AddSection()

        ' The measurement object carries the heading font into FakturaHeader, which can use it to
        ' size header text.
        _tm.Font = NaslovniFont.Clone

        ' The returned header height, in millimetres, becomes the section's top margin so body
        ' content starts below the header.
        Dim visinaFaktureHead As Double = FakturaHeader(section, _tm, printableWidth)

        section.PageSetup.TopMargin = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(visinaFaktureHead)

        _tm.Font = NaslovFakture.Clone
        ' The chart is optional. With no image, the title paragraph is the first body element.
        If imgGraf IsNot Nothing Then
            Dim pt As String = DajInternetCache()
            If (Directory.Exists(pt & "/inFarkturiranje") = False) Then Directory.CreateDirectory(pt & "/inFarkturiranje")

            ' A fixed file name in a folder under the path from DajInternetCache means each export
            ' overwrites the previous chart image.
            imgGraf.Save(pt & "/inFarkturiranje/" & "tmp.png", Imaging.ImageFormat.Png)

            ' The image is added by file path, so tmp.png must stay in place until the document is
            ' rendered further down.
            Dim sourceImage As MigraDoc.DocumentObjectModel.Shapes.Image = section.AddImage(pt & "/inFarkturiranje/" & "tmp.png")
            sourceImage.LockAspectRatio = True
            ' With the aspect ratio locked, setting only the width to the full printable width
            ' scales the height proportionally.
            sourceImage.Width = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(printableWidth)

        End If

        ' The title shows the reporting period from _DatumOd to _DatumDo as dd.MM.yyyy dates on a
        ' second line.
        Dim Naslov As Paragraph = section.AddParagraph("Pregled nabave po danima" & vbCrLf & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))

        Naslov.Format.Font = NaslovFakture.Clone
        Naslov.Format.Alignment = ParagraphAlignment.Center
        Naslov.Style = "Heading1"
        Naslov.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1)
        Naslov.Format.SpaceAfter = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(1)

        Dim Table As MigraDoc.DocumentObjectModel.Tables.Table = section.AddTable()
        Table.Style = "Table"


        Dim tmpTEST As Integer = Table.Columns.Count


        Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(prW))

        Table.AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(prW)).Format.Alignment = ParagraphAlignment.Right

        ' Header row. Its two cells hold the column captions and use the normal content font.
        Dim row As MigraDoc.DocumentObjectModel.Tables.Row = Table.AddRow()

        row.Format.Font = NormalFont.Clone

        row.Cells(i).AddParagraph("Datum")
        i += 1

        row.Cells(i).AddParagraph("Nabava")
        i += 1


        ' These edges are applied while the table holds only the header row, so the box and bottom
        ' border frame that row alone. Data rows get their own bottom border inside the loop.
        Table.SetEdge(0, 0, Table.Columns.Count, Table.Rows.Count, Tables.Edge.Box, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1, Colors.Black)

        Table.SetEdge(0, 0, Table.Columns.Count, Table.Rows.Count, Tables.Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)

        Dim max As Decimal, min As Decimal

        Dim avg As Decimal
        ' Statistics ignore null and zero amounts. For amounts 100, 0, NULL and 300, SUM is 400,
        ' AVG is 200, MIN is 100 and MAX is 300. When no row qualifies, Compute yields DBNull, the
        ' Decimal conversion throws, and the Catch sets the value to 0.
        Try
            avg = _TablaProdaja.Compute("AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            avg = 0
        End Try

        Try
            max = _TablaProdaja.Compute("MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            max = 0
        End Try

        Try
            min = _TablaProdaja.Compute("MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            min = 0
        End Try

        Dim ukupnoIzlaz As Decimal
        Try
            ukupnoIzlaz = _TablaProdaja.Compute("SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            ukupnoIzlaz = 0
        End Try

        Dim numtrd As Integer

        Dim stSort As String = String.Empty

        ' With SortAsc set, dates run oldest first and amounts run smallest first. If Sortiranje is
        ' off, or IndexSortiranja is any other value, stSort stays empty and rows keep the table's
        ' own order.
        If Sortiranje = True Then
            ' Index 0 sorts by date and index 1 sorts by amount, using DataTable sort-expression
            ' syntax.
            Select Case IndexSortiranja
                Case 0
                    If SortAsc = True Then
                        stSort = "datum"
                    Else
                        stSort = "datum DESC"
                    End If

                Case 1
                    If SortAsc = True Then
                        stSort = "nabava"
                    Else
                        stSort = "nabava DESC"
                    End If
            End Select
        End If

        ' An empty filter selects every row, including those with null or zero amounts that the
        ' statistics skipped. The rows come back ordered by stSort.
        Dim tblProdaja() As DataRow = _TablaProdaja.Select(String.Empty, stSort)

        For numtrd = 0 To tblProdaja.Length - 1
            i = 0

            Dim oTable = tblProdaja(numtrd)

            row = Table.AddRow

            row.Format.Font = NormalFont.Clone


            row.Cells(i).AddParagraph(Format(tblProdaja(numtrd)("datum"), "dd.MM.yyyy"))
            i += 1

            ' A null amount is printed as 0, so the row still appears in the listing even though
            ' it is excluded from the totals.
            row.Cells(i).AddParagraph(FormatNumber(If(tblProdaja(numtrd).IsNull("nabava"), 0, tblProdaja(numtrd)("nabava"))))
            i += 1


            row.Borders.Bottom.Visible = True
        Next

        i = 0

        ' Four summary rows follow the data in a fixed order: total, maximum, minimum and average.
        ' Each uses the summary font, labels the first cell and puts the formatted value in the
        ' second.
        row = Table.AddRow()

        row.Format.Font = _tableFontUkupno_0.Clone
        row.Cells(i).AddParagraph("UKUPNO")
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(ukupnoIzlaz))
        i = 0

        row = Table.AddRow()
        row.Format.Font = _tableFontUkupno_0.Clone

        row.Cells(i).AddParagraph("MAX")
        i += 1
        row.Cells(i).AddParagraph(FormatNumber(max))
        i = 0

        row = Table.AddRow()
        row.Format.Font = _tableFontUkupno_0.Clone
        row.Cells(i).AddParagraph("MIN")
        i += 1

        row.Cells(i).AddParagraph(FormatNumber(min))
        i = 0

        row = Table.AddRow()

        row.Format.Font = _tableFontUkupno_0.Clone
        row.Cells(i).AddParagraph("AVG")
        i += 1

        row.Cells(i).AddParagraph(FormatNumber(avg))
        i = 0

        ' An existing file is removed before rendering. If deletion fails, for example because the
        ' file is still open elsewhere, the error message is shown and the export stops without
        ' writing anything.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try

        End If

        ' file_format 0 selects PDF, and any other value produces RTF at the same path.
        If file_format = 0 Then
            ' Passing True to the constructor makes the renderer use Unicode text encoding.
            Dim renderer As New MigraDoc.Rendering.PdfDocumentRenderer(True)
            renderer.Document = Dokument
            renderer.RenderDocument()

            renderer.Save(_filename)
        Else
            Dim rtf As New MigraDoc.RtfRendering.RtfDocumentRenderer()
            rtf.Render(Dokument, _filename, Nothing)
        End If

        ' The new file is opened only after a successful save. A rendering exception propagates
        ' instead of reaching this call.
        OtvoriDatoteku(_filename)

    End Function

End Class
