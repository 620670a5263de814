' Builds one printable document of incoming invoices from kPrintanje, in which each row of Tablica
' becomes its own section. Each section holds a partner address block, a date frame, a numbered
' title, an item table filled from the matching rows of TablicaArtikli, and a block of totals.
' Page orientation and format are copied from the printer settings first, and the line width
' derived from them fixes every column width before the loop starts. Fonts come from the
' bPredlozakPonuda template and are cloned wherever they are applied, while one TextMeasurement is
' switched between fonts for each measurement. Once all sections are built, any existing file is
' removed and the document is rendered as PDF or RTF and then opened; a failure in that stage is
' shown in a message box and reported as False.
Imports MigraDoc
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports MigraDoc.Rendering

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when rendering, saving and opening all succeed. A file_format of 0 selects
    ''' PDF, and every other value selects RTF. Exceptions raised while the document is being built,
    ''' before the Try block, are not caught here and reach the caller.
    ''' </summary>
    Public Function ExportUlazneFakture(ByVal _filename As String, ByVal file_format As Integer, ByVal _PostavkePrintera As PrinterSettings, ByVal kPrintanje As Printanje) As Boolean
        Dim row As DataRow = Nothing

        Dim doc As MigraDoc.DocumentObjectModel.Document = New MigraDoc.DocumentObjectModel.Document
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.vendor.example"

        ' **** ORIJENTACIJA

        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            doc.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        ' **** FORMAT STRANICE

        Dim kWidth As MigraDoc.DocumentObjectModel.Unit
        Dim kHeight As MigraDoc.DocumentObjectModel.Unit

        ' Maps the printer's paper kind to a MigraDoc page format, with the variants of one size
        ' (small, extra, transverse, rotated, plus) sharing the base format. Kinds with an empty
        ' branch, and kinds not listed, leave PageFormat as it already was, and the page size
        ' below is then taken from that format.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind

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

        ' GetPageSize fills kWidth and kHeight by reference with the width and height of the
        ' chosen format. They are then set explicitly on the default page setup, so the width
        ' arithmetic below works on concrete values.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, kWidth, kHeight)
        doc.DefaultPageSetup.PageHeight = kHeight
        doc.DefaultPageSetup.PageWidth = kWidth

        ' **** STILOVI 
        Dim _styleHeader As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontV.Name, bPredlozakPonuda.PonudaFontV.Size)
        ' The header font copies weight, underline and slant from the template's V font. Its
        ' colour is rebuilt from the bytes of PonudaBojaHeader, with alpha passed first as
        ' MigraDoc's Color constructor expects.
        _styleHeader.Bold = bPredlozakPonuda.PonudaFontV.Bold
        _styleHeader.Underline = bPredlozakPonuda.PonudaFontV.Underline
        _styleHeader.Italic = bPredlozakPonuda.PonudaFontV.Italic
        _styleHeader.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaHeader.A, bPredlozakPonuda.PonudaBojaHeader.R, bPredlozakPonuda.PonudaBojaHeader.G, bPredlozakPonuda.PonudaBojaHeader.B)

        ' The content font follows the template's M font and content colour in the same way as the
        ' header.
        Dim _styleContent As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size)
        _styleContent.Bold = bPredlozakPonuda.PonudaFontM.Bold
        _styleContent.Underline = bPredlozakPonuda.PonudaFontM.Underline
        _styleContent.Italic = bPredlozakPonuda.PonudaFontM.Italic
        _styleContent.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)

        ' The title font is the content font forced to bold. It is used for the address, date,
        ' title, table header and every totals row, and it is cloned on each use so that no two
        ' elements share one Font object.
        Dim _styleContentTitle As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size)
        _styleContentTitle.Bold = True
        _styleContentTitle.Underline = bPredlozakPonuda.PonudaFontM.Underline
        _styleContentTitle.Italic = bPredlozakPonuda.PonudaFontM.Italic
        _styleContentTitle.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)


        ' The footer font is built from the template's F font and footer colour; here it is only
        ' handed to DefinirajStilove.
        Dim _styleFooter As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontF.Name, bPredlozakPonuda.PonudaFontF.Size)
        _styleFooter.Bold = bPredlozakPonuda.PonudaFontF.Bold
        _styleFooter.Underline = bPredlozakPonuda.PonudaFontF.Underline
        _styleFooter.Italic = bPredlozakPonuda.PonudaFontF.Italic
        _styleFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaFooter.A, bPredlozakPonuda.PonudaBojaFooter.R, bPredlozakPonuda.PonudaBojaFooter.G, bPredlozakPonuda.PonudaBojaFooter.B)

        ' **** ŠIRINA PAPIRA

        Dim kPageWidth As Double

        ' In landscape the long side of the format, kHeight, becomes the line width, less the left
        ' and right margins. For example, a 210 mm width with 20 mm on each side leaves 170 mm.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            kPageWidth = kHeight.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            kPageWidth = kWidth.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        ' DefinirajStilove receives the document, the printer settings and the header, content and
        ' footer fonts. The bold title font is not passed; it is applied directly to each
        ' paragraph below.
        DefinirajStilove(doc, _PostavkePrintera, _styleHeader, _styleContent, _styleFooter)

        doc.Info.Title = "Ulazni računi"
        doc.Info.Subject = "Ulazni računi"
        doc.Info.Author = "inFarkturiranje"

        ' One TextMeasurement serves the whole export, and its Font is swapped before
        ' measurements. The font in force at a given call therefore decides the measured sizes.
        Dim tmContent As New MigraDoc.DocumentObjectModel.TextMeasurement(_styleContent)

        ' Splits the line width W into nine columns that always sum to W. The partner column gets
        ' W/2.25 less the width of nine A's, and the code column gets exactly that nine-A width.
        ' The remaining W - W/2.25 is shared by seven equal columns. For W = 170 mm and nine A's
        ' measuring 18 mm, the widths are 75.56 - 18 = 57.56 mm, then 18 mm, then 94.44 / 7 =
        ' 13.49 mm each.
        Dim _kolPartner As Double = (kPageWidth / 2.25) - tmContent.MeasureString("AAAAAAAAA", UnitType.Millimeter).Width
        Dim _kolIznos As Double = (kPageWidth / 2.25) - _kolPartner
        Dim _kolRBR As Double = (kPageWidth - (_kolIznos + _kolPartner)) / 7

        ' Each row of Tablica becomes its own section, and MigraDoc starts every section on a new
        ' page, so each invoice begins on a fresh page.
        For kk As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1

            row = kPrintanje.Tablica.Rows(kk)

            Dim section As MigraDoc.DocumentObjectModel.Section = doc.AddSection()

            ' ZAGLAVLJE ULAZNE FAKTURE !

            tmContent.Font = _styleHeader.Clone
            ' The header font must be on tmContent before FakturaHeader runs, because that method
            ' receives the measurer. Its return value is used as this section's top margin in
            ' millimetres. The title font is restored right after, so the address line height
            ' below is measured in bold content font.
            Dim kMarginTop As Double = FakturaHeader(section, tmContent, kPageWidth)
            tmContent.Font = _styleContentTitle.Clone

            ' ADRESA PARTNERA

            Dim _sbMjesto As StringBuilder = New StringBuilder
            ' _redak counts the lines in the address block and drives the height of the date
            ' frame. Every appended line must therefore increment it exactly once.
            Dim _redak As Integer = 0


            With _sbMjesto

                If Not IsDBNull(row("Partner")) Then
                    .Append(row("Partner").ToString)
                    _redak += 1
                End If

                ' The extra partner text is printed only when the company option
                ' PartnerIspisDodatno is on and the column holds a value.
                If bOpcijeTvrtka.PartnerIspisDodatno AndAlso Not row("Dodatno").Equals(DBNull.Value) Then
                    .Append(vbNewLine & row("Dodatno").ToString)
                    _redak += 1
                End If

                ' Address and town are skipped when they are null or only whitespace. Each one
                ' starts with a line break so that it sits below the partner name.
                If Not IsDBNull(row("Adresa")) AndAlso row("Adresa").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(row("Adresa").ToString)
                    _redak += 1
                End If

                If Not IsDBNull(row("Mjesto")) AndAlso row("Mjesto").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(row("Mjesto").ToString)
                    _redak += 1

                    ' The country joins the town on the same line after a comma, so _redak is not
                    ' incremented here.
                    If Not IsDBNull(row("Drzava")) AndAlso row("Drzava").ToString.Length > 0 Then
                        .Append(", ")
                        .Append(row("Drzava").ToString)
                    End If

                End If

                ' A PartnerIspisMBOIB of 0 prints the registration number with its localised MB
                ' prefix. Any other value prints the OIB with its prefix instead, so never both.
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                    If Not IsDBNull(row("Maticni")) AndAlso row("Maticni").ToString.Length > 0 Then
                        .Append(vbNewLine)
                        .Append(bTrenutniJezik.MB & row("Maticni").ToString)
                        _redak += 1
                    End If
                Else
                    If Not IsDBNull(row("OIB")) AndAlso row("OIB").ToString.Trim.Length > 0 Then
                        .Append(vbNewLine)
                        .Append(bTrenutniJezik.OIB_TEXT & row("OIB").ToString)
                        _redak += 1
                    End If
                End If

            End With

            ' The top margin returned by FakturaHeader pushes the body of this section below the
            ' header area.
            section.PageSetup.TopMargin = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(kMarginTop)

            ' Line height comes from the bold content font. The date frame is sized for the
            ' address lines plus one more: with four lines at 5 mm, _kolPrazanRedak is 25 mm, and
            ' the Height assignment adds another line, giving 30 mm.
            Dim _duzinaRetka As Double = tmContent.MeasureString("A", MigraDoc.DocumentObjectModel.UnitType.Millimeter).Height
            Dim _kolPrazanRedak As Double = _duzinaRetka * (_redak + 1)

            ' ISPIS PARTNER, ADRESA i MB
            Dim paragraph As MigraDoc.DocumentObjectModel.Paragraph = section.AddParagraph(_sbMjesto.ToString)
            paragraph.Format.Font = _styleContentTitle.Clone
            ' The 6 pt space before matches the date frame's Top offset, so the date lines up with
            ' the first address line.
            paragraph.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromPoint(6)

            ' ISPIS DATUM-a
            Dim shpMjesto As MigraDoc.DocumentObjectModel.Shapes.TextFrame = section.AddTextFrame
            ' The date sits in a text frame anchored to the margins and pushed to the right edge.
            ' Through wrapping leaves the address paragraph in place instead of moving it below
            ' the frame.
            Dim paraDatum As MigraDoc.DocumentObjectModel.Paragraph = shpMjesto.AddParagraph(Format(row("Datum"), "dd.MM.yyyy"))
            shpMjesto.RelativeVertical = MigraDoc.DocumentObjectModel.Shapes.RelativeVertical.Margin
            shpMjesto.RelativeHorizontal = MigraDoc.DocumentObjectModel.Shapes.RelativeHorizontal.Margin
            paraDatum.Format.Alignment = ParagraphAlignment.Center
            paraDatum.Format.Font = _styleContentTitle.Clone

            shpMjesto.Top = MigraDoc.DocumentObjectModel.Unit.FromPoint(6)
            shpMjesto.Left = MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Right
            shpMjesto.WrapFormat.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.Through
            shpMjesto.Height = MigraDoc.DocumentObjectModel.Unit.FromMillimeter(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolPrazanRedak).Millimeter + tmContent.MeasureString("A", MigraDoc.DocumentObjectModel.UnitType.Millimeter).Height)

            ' ISPIS NAZIV RAČUNA
            Dim sNazivRacuna As String = "ULAZNA FAKTURA br." & Format(row("Broj"), "000") & "/" & Format(row("Datum"), "yyyy")
            ' The number is padded to three digits and followed by the invoice year, so Broj 7
            ' gives "ULAZNA FAKTURA br.007/" plus the four-digit year. The Heading1 style is set
            ' first, and the explicit font and spacing then override its formatting for this
            ' paragraph.
            Dim p_NaslovRacuna As MigraDoc.DocumentObjectModel.Paragraph = section.AddParagraph(sNazivRacuna)
            p_NaslovRacuna.Style = "Heading1"
            p_NaslovRacuna.Format.Alignment = ParagraphAlignment.Center
            p_NaslovRacuna.Format.Font = _styleContentTitle.Clone
            p_NaslovRacuna.Format.SpaceAfter = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(0.25)
            p_NaslovRacuna.Format.SpaceBefore = MigraDoc.DocumentObjectModel.Unit.FromCentimeter(0.25)

            ' ISPIS BROJ DOBAVLJAČA

            If Not IsDBNull(row("PartnerBroj")) Then
                ' The line with the supplier's own invoice number appears only when PartnerBroj is
                ' not null.
                Dim p_Partner_Broj As MigraDoc.DocumentObjectModel.Paragraph = section.AddParagraph("DOBAVLJAČEV BROJ RAČUNA : " & row("PartnerBroj").ToString)
                p_Partner_Broj.Format.Font = _styleContentTitle.Clone
            End If

            ' ISPIS TABLICE
            Dim table As MigraDoc.DocumentObjectModel.Tables.Table = section.AddTable

            tmContent.Font = _styleContentTitle.Clone

            With table

                Dim _tblColumns As MigraDoc.DocumentObjectModel.Tables.Columns = .Columns

                ' Columns are added in the order of the header cells filled below. The item name
                ' is left-aligned and the code centred, followed by seven right-aligned numeric
                ' columns of equal width _kolRBR.
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolPartner)).Format.Alignment = ParagraphAlignment.Left
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolIznos)).Format.Alignment = ParagraphAlignment.Center

                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolRBR)).Format.Alignment = ParagraphAlignment.Right
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolRBR)).Format.Alignment = ParagraphAlignment.Right
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolRBR)).Format.Alignment = ParagraphAlignment.Right
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolRBR)).Format.Alignment = ParagraphAlignment.Right
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolRBR)).Format.Alignment = ParagraphAlignment.Right
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolRBR)).Format.Alignment = ParagraphAlignment.Right
                .AddColumn(MigraDoc.DocumentObjectModel.Unit.FromMillimeter(_kolRBR)).Format.Alignment = ParagraphAlignment.Right

            End With

            ' OPIS ARTIKALA:
            Dim _dataSet() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & row("ID").ToString, "rbr")

            ' The item rows are those of TablicaArtikli whose IDFakture equals this invoice's ID,
            ' ordered by rbr; when none match, the table holds only the header and the totals
            ' rows. brojac is the cell index and is advanced once per column, so its value always
            ' names the column being filled.
            Dim brojac As Integer = 0

            With table

                Dim rowArtikl As MigraDoc.DocumentObjectModel.Tables.Row
                Dim cell As MigraDoc.DocumentObjectModel.Tables.Cell

                Dim _tblColumns As MigraDoc.DocumentObjectModel.Tables.Columns = .Columns

                ' The header row uses the bold title font and a 1 pt bottom border to set it apart
                ' from the items.
                rowArtikl = .AddRow()
                rowArtikl.Format.Font = _styleContentTitle.Clone

                rowArtikl.Cells(brojac).AddParagraph("Naziv artikla")
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph(bTrenutniJezik.Sifra)
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph(bTrenutniJezik.MjernaJedinica)
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph(bTrenutniJezik.Kolicina)
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph(bTrenutniJezik.Cijena)
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph(bTrenutniJezik.RabatIznos)
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph(bTrenutniJezik.Iznos)
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph("Porez")
                brojac += 1
                rowArtikl.Cells(brojac).AddParagraph("Ukupno")

                rowArtikl.Borders.Bottom.Visible = True
                rowArtikl.Borders.Bottom.Width = 1

                For i As Integer = 0 To _dataSet.Length - 1

                    brojac = 0

                    rowArtikl = .AddRow

                    rowArtikl.Cells(brojac).AddParagraph(_dataSet(i).Item("Naziv").ToString)
                    brojac += 1
                    rowArtikl.Cells(brojac).AddParagraph(_dataSet(i).Item("Sifra").ToString)
                    brojac += 1
                    rowArtikl.Cells(brojac).AddParagraph(_dataSet(i).Item("Mjera").ToString)
                    brojac += 1
                    ' Quantity shows three decimals with thousands grouping, so 1234.5 becomes
                    ' 1,234.500 under a culture using those separators. Price uses FormatNumber
                    ' with two decimals, while the amount columns go through FormatirajIznosValuta
                    ' with the invoice date.
                    rowArtikl.Cells(brojac).AddParagraph(Format(_dataSet(i).Item("Kolicina"), "#,##0.000"))
                    brojac += 1
                    rowArtikl.Cells(brojac).AddParagraph(FormatNumber(_dataSet(i).Item("Cijena"), 2))
                    brojac += 1
                    ' A null discount or tax leaves the cell empty, but brojac still advances so
                    ' that later values stay in their own columns.
                    If Not _dataSet(i).Item("Rabat").Equals(DBNull.Value) Then
                        rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(_dataSet(i).Item("Rabat"), 2, row("Datum")))
                    End If
                    brojac += 1
                    rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(_dataSet(i).Item("Iznos"), 2, row("Datum")))
                    brojac += 1
                    If Not _dataSet(i).Item("Porez").Equals(DBNull.Value) Then
                        rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(_dataSet(i).Item("Porez"), 2, row("Datum")))
                    End If
                    brojac += 1
                    rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(_dataSet(i).Item("Ukupno"), 2, row("Datum")))

                    ' Each item row gets a bottom border, which separates the items from one
                    ' another inside the box drawn later.
                    rowArtikl.Borders.Bottom.Visible = True

                Next

                ' ISPIS UKUPNO:
                rowArtikl = .AddRow
                ' Each totals row merges the last two columns, indices 7 and 8 of nine, for the
                ' value. It also merges columns 0 to 6 for the right-aligned label, through
                ' MergeRight = Count - 3 = 6.
                rowArtikl.Cells(_tblColumns.Count - 2).MergeRight = 1
                brojac = _tblColumns.Count - 2
                rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(row("Iznos"), 2, row("Datum"))).Format.Font = _styleContentTitle.Clone
                rowArtikl.Cells(0).MergeRight = _tblColumns.Count - 3
                Dim P_Ukupno As MigraDoc.DocumentObjectModel.Paragraph = rowArtikl.Cells(0).AddParagraph("UKUPNO :")
                P_Ukupno.Format.Font = _styleContentTitle.Clone
                P_Ukupno.Format.Alignment = ParagraphAlignment.Right

                ' ISPIS PDV
                rowArtikl = .AddRow
                rowArtikl.Cells(_tblColumns.Count - 2).MergeRight = 1
                brojac = _tblColumns.Count - 2
                ' A null total tax still gets an empty paragraph, so the value cell stays present
                ' while the label is printed.
                If Not row("Porez").Equals(DBNull.Value) Then
                    rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(row("Porez"), 2, row("Datum"))).Format.Font = _styleContentTitle.Clone
                Else
                    rowArtikl.Cells(brojac).AddParagraph()
                End If
                rowArtikl.Cells(0).MergeRight = _tblColumns.Count - 3
                Dim P_Porez As MigraDoc.DocumentObjectModel.Paragraph = rowArtikl.Cells(0).AddParagraph(bTrenutniJezik.PorezUkupno)
                P_Porez.Format.Font = _styleContentTitle.Clone
                P_Porez.Format.Alignment = ParagraphAlignment.Right

                ' ISPIS SVEUKUPNO
                rowArtikl = .AddRow
                rowArtikl.Cells(_tblColumns.Count - 2).MergeRight = 1
                brojac = _tblColumns.Count - 2
                rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(row("Sveukupno"), 2, row("Datum"))).Format.Font = _styleContentTitle.Clone
                rowArtikl.Cells(0).MergeRight = _tblColumns.Count - 3
                Dim P_Sveukupno As MigraDoc.DocumentObjectModel.Paragraph = rowArtikl.Cells(0).AddParagraph("SVEUKUPNO :")
                P_Sveukupno.Format.Font = _styleContentTitle.Clone
                P_Sveukupno.Format.Alignment = ParagraphAlignment.Right

                ' OVISNI TROŠKOVI
                If row("Ovisni").ToString.Length > 0 AndAlso CDec(row("Ovisni")) <> 0 Then

                    ' Dependent costs get a fourth totals row only when the value is non-empty and
                    ' non-zero. Because AndAlso short-circuits, CDec is reached only after the
                    ' length check passes.
                    rowArtikl = .AddRow
                    rowArtikl.Cells(_tblColumns.Count - 2).MergeRight = 1
                    brojac = _tblColumns.Count - 2
                    rowArtikl.Cells(brojac).AddParagraph(FormatirajIznosValuta(row("Ovisni"), 2, row("Datum"))).Format.Font = _styleContentTitle.Clone
                    rowArtikl.Cells(0).MergeRight = _tblColumns.Count - 3
                    Dim P_Sveukupno2 As MigraDoc.DocumentObjectModel.Paragraph = rowArtikl.Cells(0).AddParagraph("OVISNI TROŠKOVI :")
                    P_Sveukupno2.Format.Font = _styleContentTitle.Clone
                    P_Sveukupno2.Format.Alignment = ParagraphAlignment.Right

                    ' SetEdge draws a box over all nine columns, from row 0 through the header and
                    ' item rows, excluding the totals rows (four here, three in the other branch).
                    ' With five items there are 1 + 5 + 4 = 10 rows, and the box covers the first
                    ' 6.
                    .SetEdge(0, 0, .Columns.Count, .Rows.Count - 4, MigraDoc.DocumentObjectModel.Tables.Edge.Box, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
                Else
                    .SetEdge(0, 0, .Columns.Count, .Rows.Count - 3, MigraDoc.DocumentObjectModel.Tables.Edge.Box, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
                End If


            End With

            ' The paid note appears only when Placeno is not null and converts to 1, and it shows
            ' PlacenoDatum as day.month.year.
            If Not row("Placeno").Equals(DBNull.Value) Then
                If CInt(row("Placeno")) = 1 Then
                    Dim pFaktura_placeno As MigraDoc.DocumentObjectModel.Paragraph = section.AddParagraph("Račun je plaćen " & Format(row("PlacenoDatum"), "dd.MM.yyyy"))
                    pFaktura_placeno.Format.Font = _styleContentTitle.Clone
                End If
            End If

        Next

        Try
            ' Any existing file at the target path is deleted first. If it cannot be deleted, the
            ' exception reaches the Catch, the user sees its message and the method returns False.
            If System.IO.File.Exists(_filename) = True Then
                System.IO.File.Delete(_filename)
            End If

            If file_format = 0 Then
                ' PdfDocumentRenderer(True) renders with Unicode encoding, so letters such as Č
                ' and Š in the labels are kept. RenderDocument has to run before Save writes the
                ' file.
                Dim _renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True)
                _renderer.Document = doc
                _renderer.RenderDocument()
                _renderer.Save(_filename)
            Else
                ' The RTF renderer writes the file directly, with Nothing passed for the working
                ' directory.
                Dim _Renderer As RtfDocumentRenderer = New RtfDocumentRenderer()
                _Renderer.Render(doc, _filename, Nothing)
            End If

            ' OtvoriDatoteku is reached only after a successful save. An exception there is caught
            ' too and turns the result into False.
            OtvoriDatoteku(_filename)

            Return True
        Catch ex As Exception
            MsgBox(ex.Message, , Nothing)
            Return False
        End Try

    End Function

End Class
