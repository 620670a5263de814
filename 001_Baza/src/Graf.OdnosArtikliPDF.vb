' Builds a report comparing purchases and sales per article as a MigraDoc document, writes it to
' disk as PDF or RTF, and then opens the file. The single method does this in stages. It reads
' paper size and orientation from the given printer settings and derives fonts from the
' bPredlozakFaktura template. It then hands styling and the page header to DefinirajStilove and
' FakturaHeader, and optionally embeds a chart image. Rows come from the shared _TablaProdaja
' DataTable, ordered by the Sortiranje, IndexSortiranja and SortAsc members, and are followed by
' total, maximum, minimum and average rows computed with DataTable.Compute. The heading uses
' _DatumOd and _DatumDo, so those members and the table must be filled before the call.
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports Raverus.FiskalizacijaDEV
Imports MigraDoc.DocumentObjectModel

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

#Region "Properties"

#End Region

#Region "PDF stav"


    ''' <summary>
    ''' Any existing file at _filename is deleted first. A file_format of 0 renders PDF and any
    ''' other value renders RTF. Passing Nothing for imgGraf leaves the chart out and puts the
    ''' heading directly under the header.
    ''' </summary>
    Public Function ExportOdnosArtikliPDF(_filename As String, file_format As Integer, _postavkePrintera As PrinterSettings, imgGraf As Image) As Byte


        ' Create a new MigraDoc document
        Dim oDocument As New MigraDoc.DocumentObjectModel.Document
        oDocument.Info.Author = "inFarkturiranje"
        oDocument.Info.Comment = "inFarkturiranje 1.0" & vbCrLf &
                                 "http://www.invoicing.example"

        'Ovisno o postavkama printera na stav u landscape way 
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            ' Orientation follows the printer's default page settings. The usable width further
            ' down is chosen from the same Landscape flag, so layout and orientation stay in step.
            oDocument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            oDocument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        'Namjestam raspoloziva vertikalna polja ovisno o tome da li koristim zaglavlje ili ne
        Dim visinaPolja As Double
        Dim sirinaPolja As Double
        Dim virtualnaSirinaPolja As Double


        'postavljam format stranice prema defaultnim vrijednostima
        Select Case _postavkePrintera.DefaultPageSettings.PaperSize.Kind
            ' Paper kinds with a MigraDoc equivalent set the format, with rotated, transverse,
            ' extra and plus variants collapsing to their base size. The kinds from Tabloid onward
            ' have empty branches, so, like any kind not listed, they keep whatever format the
            ' document already had.
            Case PaperKind.A2
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Rotated, PaperKind.A3Transverse,
                     PaperKind.A3ExtraTransverse, PaperKind.A3Extra
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3
            Case PaperKind.A4, PaperKind.A4Extra, PaperKind.A4Rotated, PaperKind.A4Small,
                     PaperKind.A4Transverse, PaperKind.A4Plus
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4
            Case PaperKind.A5, PaperKind.A5Extra, PaperKind.A5Rotated, PaperKind.A5Transverse
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Extra, PaperKind.B5JisRotated,
                     PaperKind.B5Transverse
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5
            Case PaperKind.Ledger
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger
            Case PaperKind.Legal, PaperKind.LegalExtra
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterExtra, PaperKind.LetterRotated, PaperKind.LetterSmall,
                     PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter
            Case PaperKind.Standard11x17
                oDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.P11x17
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

        Dim _visinaStranice As Unit
        Dim _sirinaStranice As Unit
        ' GetPageSize fills its first out argument with the format's width and its second with its
        ' height. _visinaStranice therefore holds the width and _sirinaStranice the height, and
        ' the two assignments below set height and width correctly in portrait terms; for A4 the
        ' width is 210 mm and the height 297 mm.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(oDocument.DefaultPageSetup.PageFormat, _visinaStranice, _sirinaStranice)

        oDocument.DefaultPageSetup.PageHeight = _sirinaStranice
        oDocument.DefaultPageSetup.PageWidth = _visinaStranice

        'Definiram vrijednosti parametara za određene elemente u fakture

        'Naglasak
        Dim FontNaglasak = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        ' Each font copies name, size, bold, underline and italic from its template font. Its
        ' colour is rebuilt from the alpha, red, green and blue parts of the matching template
        ' colour.
        FontNaglasak.Bold = bPredlozakFaktura.FakturaFontV.Bold
        FontNaglasak.Underline = CType(bPredlozakFaktura.FakturaFontV.Underline, MigraDoc.DocumentObjectModel.Underline)
        FontNaglasak.Italic = bPredlozakFaktura.FakturaFontV.Italic
        FontNaglasak.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G,
                                                                    bPredlozakFaktura.FakturaBojaHeader.B)

        'Clan
        Dim FontClan = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        FontClan.Bold = bPredlozakFaktura.FakturaFontM.Bold
        FontClan.Underline = CType(bPredlozakFaktura.FakturaFontM.Underline, MigraDoc.DocumentObjectModel.Underline)
        FontClan.Italic = bPredlozakFaktura.FakturaFontM.Italic
        FontClan.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G,
                                                                bPredlozakFaktura.FakturaBojaContent.B)

        'font za dopunu uz clan
        Dim FontDopuna = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontDodatno.Name, bPredlozakFaktura.FakturaFontDodatno.Size)
        FontDopuna.Bold = bPredlozakFaktura.FakturaFontDodatno.Bold
        FontDopuna.Underline = CType(bPredlozakFaktura.FakturaFontDodatno.Underline, MigraDoc.DocumentObjectModel.Underline)
        FontDopuna.Italic = bPredlozakFaktura.FakturaFontDodatno.Italic
        FontDopuna.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaFontDodatnoBoja.A, bPredlozakFaktura.FakturaFontDodatnoBoja.R, bPredlozakFaktura.FakturaFontDodatnoBoja.G,
                                                                  bPredlozakFaktura.FakturaFontDodatnoBoja.B)

        'Ukupni iznos
        Dim FontUkupniIznos = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {
                    .Bold = True,
                    .Underline = CType(bPredlozakFaktura.FakturaFontM.Underline, MigraDoc.DocumentObjectModel.Underline),
                    .Italic = bPredlozakFaktura.FakturaFontM.Italic
                    }

        ' The clone is taken before the colour assignment below, so that content colour goes only
        ' to FontUkupniIznos. The summary rows use this clone, which stays bold unless
        ' FakturaUkupnoBold is False.
        Dim FontUkupniIznosBezBold As MigraDoc.DocumentObjectModel.Font = FontUkupniIznos.Clone

        If Not bPredlozakFaktura.FakturaUkupnoBold Then
            FontUkupniIznosBezBold.Bold = False
        End If
        FontUkupniIznos.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G,
                                                                bPredlozakFaktura.FakturaBojaContent.B)


        'Naslov
        Dim FontNaslov = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        FontNaslov.Bold = True
        FontNaslov.Underline = CType(bPredlozakFaktura.FakturaFontNaslov.Underline, MigraDoc.DocumentObjectModel.Underline)
        FontNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        FontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G,
                                                                  bPredlozakFaktura.FakturaBojaNaslov.B)

        'Footer
        Dim FontFooter = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FontFooter.Underline = CType(bPredlozakFaktura.FakturaFontF.Underline, MigraDoc.DocumentObjectModel.Underline)
        FontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FontFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G,
                                                                  bPredlozakFaktura.FakturaBojaFooter.B)

        'definiram stilove
        DefinirajStilove(oDocument, FontNaglasak, FontClan, FontFooter, _postavkePrintera)

        'uvjerava se da li je printer u portrait ili landscape modu, te ovisno o tome kalkuilira dostupne vertikalne dimenzije
        If _postavkePrintera.DefaultPageSettings.Landscape Then
            'namjestam sirinu zauzetog prostora
            sirinaPolja = _sirinaStranice.Millimeter - (oDocument.DefaultPageSetup.RightMargin.Millimeter + oDocument.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            'namjestam sirinu zauzetog prostora
            sirinaPolja = _visinaStranice.Millimeter - (oDocument.DefaultPageSetup.RightMargin.Millimeter + oDocument.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        'dodijeljujem info property dokumentu
        oDocument.Info.Title = "Odnos nabava-prodaja po artiklima"
        oDocument.Info.Subject = "Odnos nabava-prodaja po artiklima"
        oDocument.Info.Author = "inFarkturiranje"


        ' With the emphasis font set on it, the measurement object goes to FakturaHeader, which
        ' returns a header height in millimetres. That height becomes the section's top margin so
        ' body content starts below the header.
        Dim TextMeasure As MigraDoc.DocumentObjectModel.TextMeasurement = New MigraDoc.DocumentObjectModel.TextMeasurement(FontClan)

        ' sirinaPolja uses the format's height in landscape and its width in portrait, because
        ' turning the page puts the long side horizontally. It is computed after DefinirajStilove,
        ' so any margins set there are counted. The four columns split it equally: an A4 portrait
        ' page with 20 mm margins on each side leaves 170 mm, so each column is 42.5 mm.
        Dim sirinaKolone As Double = sirinaPolja / 4
        Dim _Stranica As Section = oDocument.AddSection
        TextMeasure.Font = FontNaglasak.Clone
        Dim visinaHeader As Double = FakturaHeader(_Stranica,
                                                    TextMeasure, sirinaPolja)

        _Stranica.PageSetup.TopMargin = Unit.FromMillimeter(visinaHeader)

        TextMeasure.Font = FontNaslov.Clone

        'Ukoliko je definiran graf dodajem ga 
        If imgGraf IsNot Nothing Then

            ' The chart passes through a PNG file with a fixed name in an inFarkturiranje folder
            ' under DajInternetCache(). The folder is created on first use, and each export
            ' overwrites the same file.
            If Not System.IO.Directory.Exists(DajInternetCache() + "/inFarkturiranje") Then
                System.IO.Directory.CreateDirectory(DajInternetCache() + "/inFarkturiranje")
            End If
            imgGraf.Save(DajInternetCache() + "/inFarkturiranje/tmp.png",
                                         System.Drawing.Imaging.ImageFormat.Png)


            Dim saveGraf = _Stranica.AddImage(DajInternetCache() + "/inFarkturiranje/tmp.png")
            saveGraf.LockAspectRatio = True
            ' With the aspect ratio locked, setting only the width scales the height in
            ' proportion, so the chart spans the full text width whatever its pixel size.
            saveGraf.Width = Unit.FromMillimeter(sirinaPolja)


        End If


        ' The two-line heading gives the report name and the period from _DatumOd to _DatumDo,
        ' both written as day.month.year with two-digit day and month.
        Dim _tekstPodnaslov As MigraDoc.DocumentObjectModel.Paragraph = _Stranica.AddParagraph("Odnos nabava-prodaja po artiklima" & vbCrLf &
                                                                              "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))

        _tekstPodnaslov.Format.Font = FontNaslov.Clone
        _tekstPodnaslov.Format.Alignment = MigraDoc.DocumentObjectModel.ParagraphAlignment.Center
        ' Direct Format settings on a paragraph take precedence over its style, so the font,
        ' centring and one-centimetre spacing set here override what Heading1 defines.
        _tekstPodnaslov.Style = "Heading1"
        _tekstPodnaslov.Format.SpaceBefore = Unit.FromCentimeter(1)
        _tekstPodnaslov.Format.SpaceAfter = Unit.FromCentimeter(1)





        Dim TableTabela As Tables.Table
        Dim TableTabelaRed As Tables.Row


        Dim ColumnColumn As Tables.Columns


        TableTabela = _Stranica.AddTable
        TableTabela.Style = "Table"

        ColumnColumn = TableTabela.Columns
        ' The first column holds article names and stays left aligned. The three numeric columns
        ' are right aligned so their two-decimal values line up.
        TableTabela.AddColumn(Unit.FromMillimeter(sirinaKolone))
        TableTabela.AddColumn(Unit.FromMillimeter(sirinaKolone)).Format.Alignment = MigraDoc.DocumentObjectModel.ParagraphAlignment.Right
        TableTabela.AddColumn(Unit.FromMillimeter(sirinaKolone)).Format.Alignment = MigraDoc.DocumentObjectModel.ParagraphAlignment.Right
        TableTabela.AddColumn(Unit.FromMillimeter(sirinaKolone)).Format.Alignment = MigraDoc.DocumentObjectModel.ParagraphAlignment.Right

        TableTabelaRed = TableTabela.AddRow

        TableTabelaRed.Format.Font = FontClan.Clone
        Dim redIndex As Integer = 0
        TableTabelaRed.Cells(redIndex).AddParagraph("Artikal")
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph("Nabava")
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph("Prodaja")
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph("Razlika")

        ' SetEdge runs while the table holds only the header row, so the top and bottom lines
        ' frame just that row. Data rows get their own bottom border in the loop.
        TableTabela.SetEdge(0, 0, ColumnColumn.Count, TableTabela.Rows.Count, Tables.Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
        TableTabela.SetEdge(0, 0, ColumnColumn.Count, TableTabela.Rows.Count, Tables.Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)

        Dim avgRazlika As Decimal
        Dim maxRazlika As Decimal
        Dim minRazlika As Decimal
        Dim sumRazlika As Decimal
        Dim avgProdaja As Decimal
        Dim maxProdaja As Decimal
        Dim minProdaja As Decimal
        Dim sumProdaja As Decimal
        Dim avgNabava As Decimal
        Dim maxNabava As Decimal
        Dim minNabava As Decimal
        Dim sumNabava As Decimal

        ' Each Compute call has its own Try so a failed aggregate becomes 0 without affecting the
        ' others. When no row matches, Compute returns DBNull, which cannot convert to Decimal, so
        ' an empty table gives 0 in every summary cell.
        Try
            avgRazlika = _TablaProdaja.Compute("AVG(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            avgRazlika = 0
        End Try
        Try
            maxRazlika = _TablaProdaja.Compute("MAX(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            maxRazlika = 0
        End Try
        Try
            minRazlika = _TablaProdaja.Compute("MIN(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            minRazlika = 0
        End Try
        Try
            sumRazlika = _TablaProdaja.Compute("SUM(razlika)", "razlika IS NOT NULL")
        Catch ex As Exception
            sumRazlika = 0
        End Try

        Try
            avgProdaja = _TablaProdaja.Compute("AVG(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            avgProdaja = 0
        End Try
        Try
            ' Maximum and minimum of prodaja ignore zero values, while its sum and average include
            ' them. For example, sales of 0, 10 and 20 give MAX 20, MIN 10, SUM 30 and AVG 10.
            maxProdaja = _TablaProdaja.Compute("MAX(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            maxProdaja = 0
        End Try
        Try
            minProdaja = _TablaProdaja.Compute("MIN(prodaja)", "prodaja IS NOT NULL AND prodaja <> 0")
        Catch ex As Exception
            minProdaja = 0
        End Try
        Try
            sumProdaja = _TablaProdaja.Compute("SUM(prodaja)", "prodaja IS NOT NULL")
        Catch ex As Exception
            sumProdaja = 0
        End Try

        Try
            ' Purchase aggregates are negated to match the per-row display of 0 minus nabava. All
            ' four skip zeros, so the average covers non-zero purchases only, while dropping zeros
            ' leaves the sum unchanged.
            avgNabava = _TablaProdaja.Compute("0 - AVG(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            avgNabava = 0
        End Try
        Try
            ' Negation reverses order, so minNabava holds the largest displayed purchase and is
            ' printed in the MAX row, while maxNabava goes to the MIN row. Stored values of -100
            ' and -30 give a minNabava of 100 and a maxNabava of 30.
            minNabava = _TablaProdaja.Compute("0 - MIN(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            minNabava = 0
        End Try
        Try
            maxNabava = _TablaProdaja.Compute("0 - MAX(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            maxNabava = 0
        End Try
        Try
            sumNabava = _TablaProdaja.Compute("0- SUM(nabava)", "nabava IS NOT NULL AND nabava <> 0")
        Catch ex As Exception
            sumNabava = 0
        End Try

        Dim sort As String = String.Empty
        ' When Sortiranje is False, or IndexSortiranja is outside 0 to 3, sort stays empty and
        ' rows keep the table's own order.
        If Sortiranje Then

            Select Case IndexSortiranja
                Case 0
                    If SortAsc Then
                        sort = "sifra"
                    Else
                        sort = "sifra DESC"
                    End If
                Case 1
                    If SortAsc Then
                        sort = "naziv"
                    Else
                        sort = "naziv DESC"
                    End If
                Case 2
                    If SortAsc Then
                        sort = "prodaja"
                    Else
                        sort = "prodaja DESC"
                    End If
                ' For nabava the directions are swapped because the column is shown negated.
                ' Stored values sorted descending, such as -30 then -100, display as 30 then 100,
                ' which is ascending on the page.
                Case 3
                    If SortAsc Then
                        sort = "nabava DESC"
                    Else
                        sort = "nabava"
                    End If
            End Select

        End If

        ' An empty filter selects every row, in the order given by sort. Each row becomes one
        ' table row holding the name, the negated purchase, the sale and the difference, with
        ' numbers formatted to two decimals.
        For Each rekord As DataRow In _TablaProdaja.Select(String.Empty, sort)
            redIndex = 0
            TableTabelaRed = TableTabela.AddRow

            TableTabelaRed.Format.Font = FontClan.Clone

            TableTabelaRed.Cells(redIndex).AddParagraph(rekord("naziv").ToString)
            redIndex += 1
            TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(Decimal.Subtract(0,
                                                                                      CDec(rekord("nabava"))), 2))
            redIndex += 1
            TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(rekord("prodaja"), 2))
            redIndex += 1
            TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(rekord("razlika"), 2))
            ' Setting the bottom border on each data row draws a separating line under it, since
            ' the SetEdge calls above covered only the header row.
            TableTabelaRed.Borders.Bottom.Visible = True

        Next
        ' Four summary rows follow in fixed order, UKUPNO, MAX, MIN and AVG. Each uses the summary
        ' font and the same column order as the header row.
        redIndex = 0
        TableTabelaRed = TableTabela.AddRow
        TableTabelaRed.Format.Font = FontUkupniIznosBezBold.Clone
        TableTabelaRed.Cells(redIndex).AddParagraph("UKUPNO")
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(sumNabava, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(sumProdaja, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(sumRazlika, 2))

        redIndex = 0
        TableTabelaRed = TableTabela.AddRow
        TableTabelaRed.Format.Font = FontUkupniIznosBezBold.Clone
        TableTabelaRed.Cells(redIndex).AddParagraph("MAX")
        redIndex += 1
        ' The purchase cell of the MAX row takes minNabava, and the MIN row below takes maxNabava,
        ' because both values were negated when computed.
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(minNabava, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(maxProdaja, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(maxRazlika, 2))

        redIndex = 0
        TableTabelaRed = TableTabela.AddRow
        TableTabelaRed.Format.Font = FontUkupniIznosBezBold.Clone
        TableTabelaRed.Cells(redIndex).AddParagraph("MIN")
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(maxNabava, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(minProdaja, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(minRazlika, 2))

        redIndex = 0
        TableTabelaRed = TableTabela.AddRow
        TableTabelaRed.Format.Font = FontUkupniIznosBezBold.Clone
        TableTabelaRed.Cells(redIndex).AddParagraph("AVG")
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(avgNabava, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(avgProdaja, 2))
        redIndex += 1
        TableTabelaRed.Cells(redIndex).AddParagraph(FormatNumber(avgRazlika, 2))

        redIndex = 0


        ' An existing file is deleted before rendering. If the delete fails, for example because
        ' another program holds the file open, the message is shown and the method returns without
        ' writing or opening anything.
        If IO.File.Exists(_filename) Then
            Try
                'Datoteka postoji u tom direktoriju i potrebno ju je obrisati
                IO.File.Delete(_filename)

            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Function
            End Try
        End If

        If file_format = 0 Then
            ' PdfDocumentRenderer created with True renders text with Unicode encoding so
            ' non-ASCII characters survive. RenderDocument has to run before Save, which writes
            ' the result to _filename.
            Dim renderer As New MigraDoc.Rendering.PdfDocumentRenderer(True) With {
                .Document = oDocument
            }
            renderer.RenderDocument()
            renderer.Save(_filename)
        Else
            Dim rtfRenderer As New MigraDoc.RtfRendering.RtfDocumentRenderer
            ' Any other file_format value writes RTF to the same path. The third argument, the
            ' working directory for images, is left as Nothing.
            rtfRenderer.Render(oDocument, _filename, Nothing)
        End If
        ' OtvoriDatoteku receives the written path in both branches, once the chosen renderer has
        ' finished saving the file.
        OtvoriDatoteku(_filename)


    End Function
#End Region

End Class
