' Builds a report of item sales amounts with MigraDoc, saves it as PDF or RTF and then opens it.
' Page orientation and paper format come from the printer settings, and fonts and colours come
' from the template object bPredlozakFaktura. Styles are applied through DefinirajStilove and the
' page header through FakturaHeader. The body lists each row of _TablaProdaja (code, name,
' amount), optionally sorted, followed by total, maximum, minimum and average rows. An optional
' chart image goes above the title through a temporary PNG file. The document is fully built
' before the old output file is deleted, the new one is rendered and the result is opened.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports System.IO
Partial Public Class Graf
    Implements System.ComponentModel.INotifyPropertyChanged, IDisposable

#Region "Property"


#End Region
    Public Function ExportProdajaArtikliIznosPDF(_filename As String, file_format As Integer, _postavkePrintera As Printing.PrinterSettings, imgGraf As Image) As Byte

        ' Integer defaults to 0, so the header row starts filling at cell 0 without an explicit
        ' reset; the detail loop later resets it to 0 for each row and the summary rows set it to
        ' 1.
        Dim _stupac_pocetak As Integer

        Dim _MigraDocument As New Document()

        With _MigraDocument

#Region "docproperty"
            .Info.Author = "inFarkturiranje"
            .Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.software-vendor.example"
#End Region

            ' Orientation is taken straight from the printer; the page width and height set below
            ' stay in portrait order, and MigraDoc applies the orientation on top of them.
            If _postavkePrintera.DefaultPageSettings.Landscape = True Then
                .DefaultPageSetup.Orientation = Orientation.Landscape
            Else
                .DefaultPageSetup.Orientation = Orientation.Portrait
            End If


            'MigraDoc potrebno postaviti formeat papira preko postavke printera - papir se nalazi zajedno u postavki printera
            Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind

                ' Each group of related printer paper kinds, such as rotated, transverse, extra
                ' and plus variants, maps to one MigraDoc format; a paper kind not listed here
                ' leaves PageFormat unchanged.
                Case Printing.PaperKind.A4, Printing.PaperKind.A4Small, Printing.PaperKind.A4Extra, Printing.PaperKind.A4Transverse,
                    Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated
                    .DefaultPageSetup.PageFormat = PageFormat.A4
                Case Printing.PaperKind.A2
                    .DefaultPageSetup.PageFormat = PageFormat.A2
                Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra, Printing.PaperKind.A3Transverse, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated
                    .DefaultPageSetup.PageFormat = PageFormat.A3
                Case Printing.PaperKind.A5, Printing.PaperKind.A5Transverse, Printing.PaperKind.A5Extra, Printing.PaperKind.A5Rotated
                    .DefaultPageSetup.PageFormat = PageFormat.A5
                Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated
                    .DefaultPageSetup.PageFormat = PageFormat.A6
                Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Transverse, Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated
                    .DefaultPageSetup.PageFormat = PageFormat.B5
                Case Printing.PaperKind.Ledger
                    .DefaultPageSetup.PageFormat = PageFormat.Ledger
                Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra
                    .DefaultPageSetup.PageFormat = PageFormat.Legal
                Case Printing.PaperKind.Letter, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterExtra, Printing.PaperKind.LetterTransverse, Printing.PaperKind.LetterExtraTransverse,
                    Printing.PaperKind.LetterPlus, Printing.PaperKind.LetterRotated
                    .DefaultPageSetup.PageFormat = PageFormat.Letter
                Case Printing.PaperKind.Standard11x17
                    .DefaultPageSetup.PageFormat = PageFormat.P11x17
            End Select
            Dim _veilikaStranica As Unit, _malaStranica As Unit
            ' GetPageSize returns the short side into the first Unit and the long side into the
            ' second, so _malaStranica is the width and _veilikaStranica the height of the
            ' portrait page; they also feed the table width calculation below.
            PageSetup.GetPageSize(.DefaultPageSetup.PageFormat, _malaStranica, _veilikaStranica)
            .DefaultPageSetup.PageHeight = _veilikaStranica
            .DefaultPageSetup.PageWidth = _malaStranica

#Region "fontovi"

            ' Five base fonts are built from the template: V with the header colour, M with the
            ' content colour, the additional-note font with its own colour, and F with the footer
            ' colour; the title and total fonts are derived from these further down.
            Dim fakturaFontV As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
            fakturaFontV.Bold = bPredlozakFaktura.FakturaFontV.Bold
            fakturaFontV.Underline = bPredlozakFaktura.FakturaFontV.Underline
            fakturaFontV.Italic = bPredlozakFaktura.FakturaFontV.Italic
            fakturaFontV.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

            Dim fakturaFontM As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
            fakturaFontM.Bold = bPredlozakFaktura.FakturaFontM.Bold
            fakturaFontM.Underline = bPredlozakFaktura.FakturaFontM.Underline
            fakturaFontM.Italic = bPredlozakFaktura.FakturaFontM.Italic
            fakturaFontM.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

            'Font za po napominjanje 
            Dim fakturaFontPonapominjanje As New Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
            fakturaFontPonapominjanje.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
            fakturaFontPonapominjanje.Underline = bPredlozakFaktura.FakturaFontDodatno.Underline
            fakturaFontPonapominjanje.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
            fakturaFontPonapominjanje.Color = New Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G, bPredlozakFaktura.FakturaFontDodatnoBoja.B)

            ' The total font always starts bold, whatever the template's M font says, and copies
            ' only underline and italic from it.
            Dim fakturaFontUkupno As New Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {
                .Bold = True,
                .Underline = bPredlozakFaktura.FakturaFontM.Underline,
                .Italic = bPredlozakFaktura.FakturaFontM.Italic
            }

            Dim fakturaFontUkupnoBold As Font = fakturaFontUkupno.Clone

            ' The bold clone keeps Bold = True unless the template explicitly turns bold totals
            ' off; this clone is the font used on every summary row.
            If bPredlozakFaktura.FakturaUkupnoBold = False Then
                fakturaFontUkupnoBold.Bold = False
            End If

            fakturaFontUkupno.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

            Dim fakturaFontNaslov As New Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size) With {
                .Bold = True,
                .Underline = bPredlozakFaktura.FakturaFontNaslov.Underline,
                .Italic = bPredlozakFaktura.FakturaFontNaslov.Italic,
                .Color = New Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)
            }

            Dim fakturaFontF As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
            fakturaFontF.Bold = bPredlozakFaktura.FakturaFontF.Bold
            fakturaFontF.Underline = bPredlozakFaktura.FakturaFontF.Underline
            fakturaFontF.Italic = bPredlozakFaktura.FakturaFontF.Italic
            fakturaFontF.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)
#End Region
            ' Styles must be defined before content is added, because the table below refers to
            ' the "Table" style by name.
            DefinirajStilove(_MigraDocument, fakturaFontV, fakturaFontM, fakturaFontF, _postavkePrintera)

            Dim _sirinaTablice As Double

            If _postavkePrintera.DefaultPageSettings.Landscape = True Then
                ' In landscape the long side runs across the page, so the usable width is the long
                ' side minus the left and right margins. For A4 that is 297 mm minus those two
                ' margins, against 210 mm minus left and right in portrait.
                _sirinaTablice = _veilikaStranica.Millimeter - (.DefaultPageSetup.RightMargin.Millimeter + .DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' Portrait uses the short side: for example, A4 with 20 mm margins on each side
                ' gives 210 - 40 = 170 mm of usable width.
                _sirinaTablice = _malaStranica.Millimeter - (.DefaultPageSetup.RightMargin.Millimeter + .DefaultPageSetup.LeftMargin.Millimeter)
            End If

            .Info.Title = "Pregled iznosa prodaje artikala"
            .Info.Subject = "Pregled iznosa prodaje artikala"
            .Info.Author = "inFarkturiranje"

#Region "ZaglavljeFakture"
            Dim _tM As New TextMeasurement(fakturaFontM)

            ' The table has three equal columns across the usable width; with the 170 mm from the
            ' example above, each column is about 56.67 mm.
            Dim _sirinaStupca As Double = _sirinaTablice / 3
            Dim _novaVisinaZaglavlja As Double

            Dim _section As Section = .AddSection

            With _section

#Region "Table Header"

                ' The measurement object is switched to the header font before FakturaHeader
                ' receives it, so header text is measured with the font it is printed in.
                _tM.Font = fakturaFontV.Clone
                _novaVisinaZaglavlja = FakturaHeader(_section, _tM, _sirinaTablice)

                ' FakturaHeader returns the header height in millimetres, and using it as the top
                ' margin starts the body below the header instead of under it.
                .PageSetup.TopMargin = Unit.FromMillimeter(_novaVisinaZaglavlja)

#End Region

                _tM.Font = fakturaFontNaslov.Clone

                ' MigraDoc images are added by file path, so the chart bitmap is first written to
                ' disk. The folder is created if missing, and every call overwrites the same
                ' tmp.png, which must still exist when the document is rendered further down.
                If Not imgGraf Is Nothing Then
                    If Not IO.Directory.Exists(DajInternetCache() & "/inFarkturiranje") Then
                        IO.Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
                    End If
                    imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", System.Drawing.Imaging.ImageFormat.Png)

                    Dim _slika As MigraDoc.DocumentObjectModel.Shapes.Image = .AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")
                    ' Locking the aspect ratio lets only the width be set; the height follows, so
                    ' the chart fills the table width without distortion.
                    _slika.LockAspectRatio = True

                    _slika.Width = Unit.FromMillimeter(_sirinaTablice)
                End If


                ' The period dates are formatted as day.month.year, for example 05.03.2024 for the
                ' fifth of March.
                With .AddParagraph("Pregled iznosa prodaje artikala" & vbNewLine &
                                   "Razdoblje od " &
                                   Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")
                                   )
                    .Format.Font = fakturaFontNaslov.Clone
                    .Format.Alignment = ParagraphAlignment.Center
                    .Style = StyleNames.Heading1
                    .Format.SpaceBefore = Unit.FromCentimeter(1)
                    .Format.SpaceAfter = Unit.FromCentimeter(1)

                End With

                'Table

                With .AddTable

                    'Table Styles   
                    .Style = "Table"

                    .AddColumn(Unit.FromMillimeter(_sirinaStupca))
                    .AddColumn(Unit.FromMillimeter(_sirinaStupca))
                    ' AddColumn returns the column itself, so only the third column, which holds
                    ' the amounts, is right-aligned.
                    .AddColumn(Unit.FromMillimeter(_sirinaStupca)).Format.Alignment = ParagraphAlignment.Right

#Region "Header Row1"

                    With .AddRow
                        .Format.Font = fakturaFontM.Clone
                        .Cells(_stupac_pocetak).AddParagraph("Šifra")
                        _stupac_pocetak += 1
                        .Cells(_stupac_pocetak).AddParagraph("Naziv")
                        _stupac_pocetak += 1
                        .Cells(_stupac_pocetak).AddParagraph("Iznos")

                    End With

#End Region

                    ' At this point the table holds only the header row, so these top and bottom
                    ' edges frame just that row.
                    .SetEdge(0, 0, .Columns.Count, .Rows.Count, Edge.Top, BorderStyle.Single, 1)

                    .SetEdge(0, 0, .Columns.Count, .Rows.Count, Edge.Bottom, BorderStyle.Single, 1)

                    ' Each aggregate falls back to 0 if Compute throws, for example when no row
                    ' matches the filter and the result cannot be converted by CDec.
                    Dim _tmpProdajaAVG As Decimal
                    Try : _tmpProdajaAVG = CDec(_TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")) : Catch ex As Exception : _tmpProdajaAVG = 0 : End Try
                    Dim _tmpProdajaMAX As Decimal
                    ' MAX and MIN ignore zero amounts, while AVG and SUM include them. For amounts
                    ' 0, 10 and 20: AVG = 10, SUM = 30, MAX = 20, MIN = 10.
                    Try : _tmpProdajaMAX = CDec(_TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")) : Catch ex As Exception : _tmpProdajaMAX = 0 : End Try
                    Dim _tmpProdajaMIN As Decimal
                    Try : _tmpProdajaMIN = CDec(_TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")) : Catch ex As Exception : _tmpProdajaMIN = 0 : End Try
                    Dim _tmpProdajaUKUPNO As Decimal
                    Try : _tmpProdajaUKUPNO = CDec(_TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")) : Catch ex As Exception : _tmpProdajaUKUPNO = 0 : End Try

#Region "Detalji"

                    ' An empty sort string keeps the table's own row order; this happens when
                    ' sorting is off or when IndexSortiranja is not 0, 1 or 2.
                    Dim strSort As String = String.Empty

                    If Sortiranje = True Then
                        Select Case IndexSortiranja
                            Case 0
                                ' SortAsc picks ascending order on the chosen column; otherwise
                                ' DESC is appended, as in "prodaja DESC" for the highest amounts
                                ' first.
                                strSort = If(SortAsc = True, "sifra", "sifra DESC")
                            Case 1
                                strSort = If(SortAsc = True, "naziv", "naziv DESC")
                            Case 2

                                strSort = If(SortAsc = True, "prodaja", "prodaja DESC")
                        End Select
                    End If

                    ' An empty filter selects every row, so only the sort expression affects the
                    ' result.
                    Dim myRows() As Data.DataRow = _TablaProdaja.Select(String.Empty, strSort)

                    For i As Integer = 0 To myRows.Length - 1
                        ' The column index is reset for each row so that code, name and amount
                        ' always land in cells 0, 1 and 2.
                        _stupac_pocetak = 0

                        Dim myRow As Data.DataRow = myRows(i)

                        With .AddRow
                            .Format.Font = fakturaFontM.Clone
                            .Cells(_stupac_pocetak).AddParagraph(myRows(i).Item("sifra").ToString)
                            _stupac_pocetak += 1
                            .Cells(_stupac_pocetak).AddParagraph(myRows(i).Item("naziv").ToString)
                            _stupac_pocetak += 1
                            ' Amounts are shown with two decimals, and grouping, leading zero and
                            ' negative style follow the regional settings.
                            .Cells(_stupac_pocetak).AddParagraph(FormatNumber(myRows(i).Item("prodaja"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                            ' A bottom border on each detail row separates the items visually.
                            .Borders.Bottom.Visible = True
                        End With
                    Next

#End Region
                    ' Summary rows start at column 1, so the label sits under the name column and
                    ' the value under the right-aligned amount column, leaving column 0 empty.
                    _stupac_pocetak = 1
                    'Sumarni dio
                    With .AddRow
                        .Format.Font = fakturaFontUkupnoBold.Clone
                        .Cells(_stupac_pocetak).AddParagraph("UKUPNO")
                        _stupac_pocetak += 1
                        .Cells(_stupac_pocetak).AddParagraph(FormatNumber(_tmpProdajaUKUPNO, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                    End With

                    ' The index must be reset before each summary row because the previous row
                    ' advanced it to 2.
                    _stupac_pocetak = 1
                    With .AddRow
                        .Format.Font = fakturaFontUkupnoBold.Clone
                        .Cells(_stupac_pocetak).AddParagraph("MAX")
                        _stupac_pocetak += 1
                        .Cells(_stupac_pocetak).AddParagraph(FormatNumber(_tmpProdajaMAX, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                    End With

                    _stupac_pocetak = 1
                    With .AddRow
                        .Format.Font = fakturaFontUkupnoBold.Clone
                        .Cells(_stupac_pocetak).AddParagraph("MIN")
                        _stupac_pocetak += 1
                        .Cells(_stupac_pocetak).AddParagraph(FormatNumber(_tmpProdajaMIN, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                    End With

                    _stupac_pocetak = 1
                    With .AddRow
                        .Format.Font = fakturaFontUkupnoBold.Clone
                        .Cells(_stupac_pocetak).AddParagraph("AVG")
                        _stupac_pocetak += 1
                        .Cells(_stupac_pocetak).AddParagraph(FormatNumber(_tmpProdajaAVG, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                    End With

                    _stupac_pocetak = 1

                End With
#End Region
            End With


            ' An existing output file is removed before rendering. If deletion fails, for example
            ' because the file is still open in a viewer, the error is shown and the function
            ' exits without writing or opening anything.
            If File.Exists(_filename) Then
                Try
                    File.Delete(_filename)
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Exit Function
                End Try
            End If

            ' A file_format of 0 produces a PDF; any other value produces RTF from the same
            ' document object.
            If file_format = 0 Then
                ' The True argument makes the PDF renderer use Unicode, so characters such as Š in
                ' the header row are kept.
                Dim pdfRtf_redner As New PdfDocumentRenderer(True) With {.Document = _MigraDocument}
                pdfRtf_redner.RenderDocument()
                pdfRtf_redner.Save(_filename)
            Else
                Call New RtfDocumentRenderer().Render(_MigraDocument, _filename, Nothing)
            End If
            ' The file is opened only after it has been saved in either format, so the viewer
            ' shows the new output.
            OtvoriDatoteku(_filename)

        End With

    End Function
End Class
