' Builds a document of supplier delivery notes from the rows of kPrintanje.Tablica, writes it as a
' PDF or RTF file and then opens that file. Page format and orientation come from the printer
' settings, and fonts and colours come from the bPredlozakPonuda template. Each note row becomes
' its own section: a header from FakturaHeader, the partner's address block with the date beside
' it, a numbered title, and an item table drawn from kPrintanje.TablicaArtikli for that note's ID,
' followed by total rows. Column widths are computed once from the usable page width and reused
' for every note.
Imports System.IO
Imports System.Text
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes

Partial Public Class Exporter
    Implements IDisposable
#Region "dokumenti poslani"
    ''' <summary>
    ''' Returns True once the file is rendered and opened, and False if anything in the save step
    ''' throws. file_format 0 selects PDF and any other value selects RTF. kPrintanje must supply
    ''' Tablica with one row per note and TablicaArtikli with the item rows. Both tables must
    ''' contain the columns read below.
    ''' </summary>
    Public Function ExportDostavniceDobavljaca(ByVal _filename As String, ByVal file_format As Integer, _PostavkePrintera As Drawing.Printing.PrinterSettings, kPrintanje As Printanje) As Boolean
        Dim dtRow As DataRow = Nothing

        Dim dokument As New Document()
        dokument.Info.Author = "inFarkturiranje"
        dokument.Info.Comment = "inFarkturiranje 1.0" + vbNewLine + "http://www.product.example"

        ' Only the printer's default page settings are consulted here; no other printer property
        ' changes the layout.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            dokument.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            dokument.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Maps the printer's paper kind onto a MigraDoc page format. Rotated and extra variants
        ' fold into their base size. Kinds whose Case has no body, and any kind not listed, leave
        ' PageFormat as it was.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Extra, Drawing.Printing.PaperKind.A4Plus, Drawing.Printing.PaperKind.A4Rotated, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Transverse
                dokument.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Drawing.Printing.PaperKind.A2
                dokument.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3ExtraTransverse, Drawing.Printing.PaperKind.A3Rotated, Drawing.Printing.PaperKind.A3Transverse
                dokument.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Extra, Drawing.Printing.PaperKind.A5Rotated, Drawing.Printing.PaperKind.A5Transverse
                dokument.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated
                dokument.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Extra, Drawing.Printing.PaperKind.B5JisRotated, Drawing.Printing.PaperKind.B5Transverse
                dokument.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger
                dokument.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra
                dokument.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterExtra, Drawing.Printing.PaperKind.LetterExtraTransverse, Drawing.Printing.PaperKind.LetterPlus, Drawing.Printing.PaperKind.LetterRotated, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterTransverse
                dokument.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17
                dokument.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case Drawing.Printing.PaperKind.Tabloid
            Case Drawing.Printing.PaperKind.Statement
            Case Drawing.Printing.PaperKind.Executive
            Case Drawing.Printing.PaperKind.B4
            Case Drawing.Printing.PaperKind.Folio
            Case Drawing.Printing.PaperKind.Quarto
            Case Drawing.Printing.PaperKind.Standard10x14
            Case Drawing.Printing.PaperKind.TabloidExtra
            Case Drawing.Printing.PaperKind.APlus
            Case Drawing.Printing.PaperKind.BPlus
            Case Drawing.Printing.PaperKind.JapaneseDoublePostcard
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber2
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber3
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case Drawing.Printing.PaperKind.B4JisRotated
            Case Drawing.Printing.PaperKind.JapanesePostcardRotated
            Case Drawing.Printing.PaperKind.JapaneseDoublePostcardRotated
            Case Else
        End Select

        Dim visina As Unit
        Dim sirina As Unit
        ' GetPageSize fills sirina and visina from the chosen format. These become the explicit
        ' page height and width, whatever the orientation.
        PageSetup.GetPageSize(dokument.DefaultPageSetup.PageFormat, sirina, visina)
        dokument.DefaultPageSetup.PageHeight = visina
        dokument.DefaultPageSetup.PageWidth = sirina

        ' Each template font becomes a MigraDoc Font: V for the header, M for the content, F for
        ' the footer. The colour is rebuilt from its alpha, red, green and blue components.
        Dim style_header As New Font(bPredlozakPonuda.PonudaFontV.Name, CType(bPredlozakPonuda.PonudaFontV.Size, Unit))
        style_header.Bold = bPredlozakPonuda.PonudaFontV.Bold
        style_header.Underline = bPredlozakPonuda.PonudaFontV.Underline
        style_header.Italic = bPredlozakPonuda.PonudaFontV.Italic
        style_header.Color = New Color(bPredlozakPonuda.PonudaBojaHeader.A, bPredlozakPonuda.PonudaBojaHeader.R, bPredlozakPonuda.PonudaBojaHeader.G, bPredlozakPonuda.PonudaBojaHeader.B)

        Dim style_content As New Font(bPredlozakPonuda.PonudaFontM.Name, CType(bPredlozakPonuda.PonudaFontM.Size, Unit))
        style_content.Bold = bPredlozakPonuda.PonudaFontM.Bold
        style_content.Underline = bPredlozakPonuda.PonudaFontM.Underline
        style_content.Italic = bPredlozakPonuda.PonudaFontM.Italic
        style_content.Color = New Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)
        ' Same as the content font but always bold, whatever the template says. It is used for the
        ' address, the date, the title, the table header and the totals.
        Dim style_content_bold As New Font(bPredlozakPonuda.PonudaFontM.Name, CType(bPredlozakPonuda.PonudaFontM.Size, Unit))
        style_content_bold.Bold = True
        style_content_bold.Underline = bPredlozakPonuda.PonudaFontM.Underline
        style_content_bold.Italic = bPredlozakPonuda.PonudaFontM.Italic
        style_content_bold.Color = New Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)
        Dim style_footer As New Font(bPredlozakPonuda.PonudaFontF.Name, CType(bPredlozakPonuda.PonudaFontF.Size, Unit))
        style_footer.Bold = bPredlozakPonuda.PonudaFontF.Bold
        style_footer.Underline = bPredlozakPonuda.PonudaFontF.Underline
        style_footer.Italic = bPredlozakPonuda.PonudaFontF.Italic
        style_footer.Color = New Color(bPredlozakPonuda.PonudaBojaFooter.A, bPredlozakPonuda.PonudaBojaFooter.R, bPredlozakPonuda.PonudaBojaFooter.G, bPredlozakPonuda.PonudaBojaFooter.B)

        ' masterW is the usable horizontal width in millimetres. In landscape the page height is
        ' taken as the horizontal extent. For example, with A4 at 210 by 297 mm and 20 mm left and
        ' right margins, portrait gives 170 and landscape gives 257.
        Dim masterW As Double
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            masterW = visina.Millimeter - (dokument.DefaultPageSetup.RightMargin.Millimeter + dokument.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            masterW = sirina.Millimeter - (dokument.DefaultPageSetup.RightMargin.Millimeter + dokument.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        ' Only the header, content and footer fonts are passed here; the bold variant is not.
        DefinirajStilove(dokument, _PostavkePrintera, style_header, style_content, style_footer)

        dokument.Info.Title = "Dostavnice dobavljača"
        dokument.Info.Subject = "Dostavnice dobavljača"
        dokument.Info.Author = "inFarkturiranje"

        '***************DEFINIRAMO VELIČINE POJEDINIH STUPACA U TABLICI******************'
        Dim TM As New TextMeasurement(style_content)
        ' The first column gets masterW/2.25 minus the width of nine A's in the content font. The
        ' second column gets exactly those nine A's, because masterW/2.25 minus the first width
        ' leaves only that measurement. The other seven share the rest equally. Example: masterW
        ' 180 and nine A's measuring 20 mm give 60, 20 and (180-80)/7 ≈ 14.29 each, summing back
        ' to 180.
        Dim ListaT_siriinaC2 As Double = (masterW / 2.25) - TM.MeasureString("AAAAAAAAA", UnitType.Millimeter).Width
        Dim ListaT_siriinaC3 As Double = (masterW / 2.25) - ListaT_siriinaC2
        Dim ListaT_sirina_Ostalo As Double = (masterW - (ListaT_siriinaC3 + ListaT_siriinaC2)) / 7
        '********************************************************************************

        For ii As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
            dtRow = kPrintanje.Tablica.Rows(ii)
            Dim section As Section = dokument.AddSection()
            ' TM must carry the header font while FakturaHeader runs. Its return value later
            ' becomes this section's top margin in millimetres. Clone gives TM its own Font
            ' object, so style_header is not shared with it.
            TM.Font = style_header.Clone
            Dim topH As Double
            topH = FakturaHeader(section, TM, masterW)
            ' From here TM measures with the bold content font, which is the font the address
            ' paragraph is printed in.
            TM.Font = style_content_bold.Clone
            Dim na_masterpage As New System.Text.StringBuilder
            ' kolikolinija_adr counts the lines appended to the address block, and that count
            ' sizes the date frame. Drzava joins the Mjesto line after a comma, so it adds no
            ' line.
            Dim kolikolinija_adr As Integer = 0
            If Not IsDBNull(dtRow("Partner")) Then
                na_masterpage.Append(dtRow("Partner").ToString())
                kolikolinija_adr = kolikolinija_adr + 1
            End If
            ' The extra partner text is printed only when the company option PartnerIspisDodatno
            ' is on and the value is not null.
            If bOpcijeTvrtka.PartnerIspisDodatno = True Then
                If dtRow("Dodatno").Equals(System.DBNull.Value) = False Then
                    na_masterpage.Append(vbNewLine + dtRow("Dodatno").ToString())
                    kolikolinija_adr = kolikolinija_adr + 1
                End If
            End If
            ' Adresa and Mjesto are skipped when null or only whitespace. Drzava is printed only
            ' when Mjesto was printed.
            If Not IsDBNull(dtRow("Adresa")) Then
                If dtRow("Adresa").ToString.Trim.Length > 0 Then
                    na_masterpage.Append(vbNewLine)
                    na_masterpage.Append(dtRow("Adresa").ToString())
                    kolikolinija_adr = kolikolinija_adr + 1
                End If
            End If

            If Not IsDBNull(dtRow("Mjesto")) Then
                If dtRow("Mjesto").ToString.Trim.Length > 0 Then
                    na_masterpage.Append(vbNewLine)
                    na_masterpage.Append(dtRow("Mjesto").ToString())
                    kolikolinija_adr = kolikolinija_adr + 1
                    If Not IsDBNull(dtRow("Drzava")) Then
                        If dtRow("Drzava").ToString.Length > 0 Then
                            na_masterpage.Append(", ")
                            na_masterpage.Append(dtRow("Drzava").ToString())
                        End If
                    End If
                End If
            End If

            ' PartnerIspisMBOIB equal to 0 prints Maticni with the MB label. Any other value
            ' prints OIB with its label instead, so at most one of the two appears.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If Not IsDBNull(dtRow("Maticni")) Then
                    If dtRow("Maticni").ToString.Length > 0 Then
                        na_masterpage.Append(vbNewLine)
                        na_masterpage.Append(bTrenutniJezik.MB + dtRow("Maticni").ToString())
                        kolikolinija_adr = kolikolinija_adr + 1
                    End If
                End If
            Else
                If Not IsDBNull(dtRow("OIB")) Then
                    If dtRow("OIB").ToString.Trim.Length > 0 Then
                        na_masterpage.Append(vbNewLine)
                        na_masterpage.Append(bTrenutniJezik.OIB_TEXT + dtRow("OIB").ToString())
                        kolikolinija_adr = kolikolinija_adr + 1
                    End If
                End If
            End If
            ' The top margin is the height returned by FakturaHeader, which keeps the body below
            ' the header area.
            section.PageSetup.TopMargin = Unit.FromMillimeter(topH)

            ' The address height is one measured line times the line count plus one. Example: with
            ' 4.5 mm per line and three address lines this gives 18 mm.
            Dim visina_adr As Double = TM.MeasureString("A", UnitType.Millimeter).Height * (kolikolinija_adr + 1)
            Dim par2 As Paragraph = section.AddParagraph(na_masterpage.ToString())
            par2.Format.Font = style_content_bold.Clone
            par2.Format.SpaceBefore = Unit.FromPoint(6)

            ' The date sits in a text frame placed against the right edge of the margin, 6 pt down
            ' to match the address paragraph's space before. WrapStyle.Through keeps the frame
            ' from pushing the address text, so both share the same band.
            Dim tf3 As TextFrame = section.AddTextFrame()
            Dim par3 As Paragraph = tf3.AddParagraph(Format(dtRow("Datum"), "dd.MM.yyyy"))
            tf3.RelativeVertical = RelativeVertical.Margin
            tf3.RelativeHorizontal = RelativeHorizontal.Margin
            par3.Format.Alignment = ParagraphAlignment.Center
            par3.Format.Font = style_content_bold.Clone
            tf3.Top = Unit.FromPoint(6)
            tf3.Left = ShapePosition.Right
            tf3.WrapFormat.Style = WrapStyle.Through
            ' The frame height is the address height plus one more line. In the 18 mm example that
            ' is 22.5 mm.
            tf3.Height = Unit.FromMillimeter(Unit.FromMillimeter(visina_adr).Millimeter + TM.MeasureString("A", UnitType.Millimeter).Height)

            ' Broj is padded to at least three digits and followed by a slash and the four-digit
            ' year of Datum. For example, Broj 7 becomes 007.
            Dim ispis As String = "DOSTAVNICA DOBAVLJAČA br." + Format(dtRow("Broj"), "000") + "/" + Format(dtRow("Datum"), "yyyy")
            Dim par As Paragraph = section.AddParagraph(ispis)
            ' The explicit font set two lines below overrides the Heading1 style's font for this
            ' paragraph. Alignment and spacing are also set directly.
            par.Style = "Heading1"
            par.Format.Alignment = ParagraphAlignment.Center
            par.Format.Font = style_content_bold.Clone
            par.Format.SpaceAfter = Unit.FromCentimeter(0.25)
            par.Format.SpaceBefore = Unit.FromCentimeter(0.25)

            ' The supplier's own delivery note number is printed only when PartnerBroj is not
            ' null.
            If Not IsDBNull(dtRow("PartnerBroj")) Then
                Dim par_ponuda As Paragraph = section.AddParagraph("DOBAVLJAČEV BROJ DOSTAVNICE : " + dtRow("PartnerBroj").ToString())
                par_ponuda.Format.Font = style_content_bold.Clone
            End If

            Dim table As Table = section.AddTable()

            TM.Font = style_content_bold.Clone()
            ' The total rows below index cells through elems_full.Count. With the nine columns
            ' added here, Count - 2 is 7 and Count - 3 is 6.
            Dim elems_full = table.Columns
            ' Columns in order: name, code, unit, quantity, price, discount, amount, tax and
            ' total. The first is left-aligned, the second centred, and the seven numeric columns
            ' right-aligned.
            Dim c1 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_siriinaC2))
            c1.Format.Alignment = ParagraphAlignment.Left
            Dim c2 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_siriinaC3))
            c2.Format.Alignment = ParagraphAlignment.Center
            Dim c3 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_sirina_Ostalo))
            c3.Format.Alignment = ParagraphAlignment.Right
            Dim c4 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_sirina_Ostalo))
            c4.Format.Alignment = ParagraphAlignment.Right
            Dim c5666 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_sirina_Ostalo))
            c5666.Format.Alignment = ParagraphAlignment.Right
            Dim c646 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_sirina_Ostalo))
            c646.Format.Alignment = ParagraphAlignment.Right
            Dim c54564 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_sirina_Ostalo))
            c54564.Format.Alignment = ParagraphAlignment.Right
            Dim c6 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_sirina_Ostalo))
            c6.Format.Alignment = ParagraphAlignment.Right
            Dim c7 As Column = table.AddColumn(Unit.FromMillimeter(ListaT_sirina_Ostalo))
            c7.Format.Alignment = ParagraphAlignment.Right

            Dim tableNewRow As Row
            Dim rows = table.Rows

            ' Selects this note's items by matching IDFakture to the note's ID, sorted by rbr. An
            ' empty result still produces the header row and the total rows.
            Dim results As DataRow() = kPrintanje.TablicaArtikli.Select("IDFakture = " + dtRow("ID").ToString, "rbr")
            Dim ColCounter As Integer = 0
            ' ColCounter walks the cells left to right, so each label lands in the column of the
            ' same position as its value in the item rows.
            tableNewRow = table.AddRow()
            tableNewRow.Format.Font = style_content_bold.Clone
            tableNewRow.Cells(ColCounter).AddParagraph("Naziv artikla")
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph(bTrenutniJezik.Sifra)
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph(bTrenutniJezik.MjernaJedinica)
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph(bTrenutniJezik.Kolicina)
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph(bTrenutniJezik.Cijena)
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph(bTrenutniJezik.RabatIznos)
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph(bTrenutniJezik.Iznos)
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph("Porez")
            ColCounter = ColCounter + 1
            tableNewRow.Cells(ColCounter).AddParagraph("Ukupno")

            ' A 1 pt bottom border separates the header from the items.
            tableNewRow.Borders.Bottom.Visible = True
            tableNewRow.Borders.Bottom.Width = 1

            For j As Integer = 0 To results.Length - 1
                ColCounter = 0
                tableNewRow = table.AddRow()
                tableNewRow.Cells(ColCounter).AddParagraph(results(j).Item("Naziv").ToString)
                ColCounter = ColCounter + 1
                tableNewRow.Cells(ColCounter).AddParagraph(results(j).Item("Sifra").ToString)
                ColCounter = ColCounter + 1
                tableNewRow.Cells(ColCounter).AddParagraph(results(j).Item("Mjera").ToString)
                ColCounter = ColCounter + 1
                ' Quantity is shown with three decimals and a thousands group, so 1234.5 prints as
                ' 1,234.500. The actual separators follow the current culture.
                tableNewRow.Cells(ColCounter).AddParagraph(Format(results(j).Item("Kolicina"), "#,##0.000"))
                ColCounter = ColCounter + 1
                tableNewRow.Cells(ColCounter).AddParagraph(FormatNumber(results(j).Item("Cijena"), 2))
                ColCounter = ColCounter + 1
                ' A null discount or tax leaves its cell empty. ColCounter still advances, so the
                ' later values stay in their own columns.
                If results(j).Item("Rabat").Equals(System.DBNull.Value) = False Then
                    tableNewRow.Cells(ColCounter).AddParagraph(FormatirajIznosValuta(results(j).Item("Rabat"), 2, dtRow("Datum")))
                End If
                ColCounter = ColCounter + 1
                ' Amounts pass through FormatirajIznosValuta with two decimals and the note's
                ' Datum.
                tableNewRow.Cells(ColCounter).AddParagraph(FormatirajIznosValuta(results(j).Item("Iznos"), 2, dtRow("Datum")))
                ColCounter = ColCounter + 1
                If results(j).Item("Porez").Equals(System.DBNull.Value) = False Then
                    tableNewRow.Cells(ColCounter).AddParagraph(FormatirajIznosValuta(results(j).Item("Porez"), 2, dtRow("Datum")))
                End If
                ColCounter = ColCounter + 1
                tableNewRow.Cells(ColCounter).AddParagraph(FormatirajIznosValuta(results(j).Item("Ukupno"), 2, dtRow("Datum")))

                tableNewRow.Borders.Bottom.Visible = True
            Next

            ' Net total row. Cell 7 merges right by 1 to hold the amount across the last two
            ' columns. Cell 0 merges right by 6 to carry the right-aligned label across columns 0
            ' to 6.
            tableNewRow = table.AddRow()
            tableNewRow.Cells(elems_full.Count - 2).MergeRight = 1
            tableNewRow.Cells(elems_full.Count - 2).AddParagraph(FormatirajIznosValuta(dtRow("Iznos"), 2, dtRow("Datum"))).Format.Font = style_content_bold.Clone
            tableNewRow.Cells(0).MergeRight = elems_full.Count - 3
            Dim par_ponuda3 As Paragraph = tableNewRow.Cells(0).AddParagraph("UKUPNO :")
            par_ponuda3.Format.Font = style_content_bold.Clone
            par_ponuda3.Format.Alignment = ParagraphAlignment.Right

            ' Tax total row. A null tax still gets an empty paragraph, so the merged cell exists
            ' with no text.
            tableNewRow = table.AddRow()
            tableNewRow.Cells(elems_full.Count - 2).MergeRight = 1
            If dtRow("Porez").Equals(System.DBNull.Value) = False Then
                tableNewRow.Cells(elems_full.Count - 2).AddParagraph(FormatirajIznosValuta(dtRow("Porez"), 2, dtRow("Datum"))).Format.Font = style_content_bold.Clone
            Else
                tableNewRow.Cells(elems_full.Count - 2).AddParagraph()
            End If

            tableNewRow.Cells(0).MergeRight = elems_full.Count - 3
            Dim par_ponuda4 As Paragraph = tableNewRow.Cells(0).AddParagraph(bTrenutniJezik.PorezUkupno)
            par_ponuda4.Format.Font = style_content_bold.Clone
            par_ponuda4.Format.Alignment = ParagraphAlignment.Right

            ' No new row is added here. The grand total and its label become second paragraphs in
            ' the same merged cells as the tax total, stacked beneath them.
            tableNewRow.Cells(elems_full.Count - 2).MergeRight = 1
            tableNewRow.Cells(elems_full.Count - 2).AddParagraph(FormatirajIznosValuta(dtRow("Sveukupno"), 2, dtRow("Datum"))).Format.Font = style_content_bold.Clone
            tableNewRow.Cells(0).MergeRight = elems_full.Count - 3
            Dim par_ponuda5 As Paragraph = tableNewRow.Cells(0).AddParagraph("SVEUKUPNO :")
            par_ponuda5.Format.Font = style_content_bold.Clone
            par_ponuda5.Format.Alignment = ParagraphAlignment.Right
            ' The box spans all columns and rows.Count - 2 rows, which covers the header and the
            ' item rows but not the two total rows. Example: four items give seven rows, so the
            ' box covers five.
            table.SetEdge(0, 0, elems_full.Count, rows.Count - 2, [MigraDoc].DocumentObjectModel.Tables.Edge.Box, BorderStyle.Single, 1)
        Next

        ' Any failure from here on, whether deleting, rendering, saving or opening the file, is
        ' reported in a message box and turns into a False result.
        Try
            ' An existing file at the target path is deleted before rendering.
            If System.IO.File.Exists(_filename) Then
                System.IO.File.Delete(_filename)
            End If

            If file_format = 0 Then
                ' Passing True to PdfDocumentRenderer selects Unicode text encoding.
                ' RenderDocument must run before Save writes the file.
                Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True) With {
                        .Document = dokument
                    }
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                Dim rtfRenderer As New MigraDoc.RtfRendering.RtfDocumentRenderer
                rtfRenderer.Render(dokument, _filename, Nothing)
            End If
            ' The finished file is handed to OtvoriDatoteku, and True is returned after that call.
            OtvoriDatoteku(_filename)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, , )
            Return False
        End Try
        Return False
    End Function


#End Region
End Class
