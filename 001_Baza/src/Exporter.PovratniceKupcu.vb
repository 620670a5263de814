' Builds one customer return note per row of kPrintanje.Tablica into a single MigraDoc document,
' then writes it to disk as PDF or RTF. The printer settings fix page orientation and format, and
' the invoice template settings in bPredlozakFaktura supply fonts, colours, spacing and table
' borders. Each note gets its own section with a header, a recipient block, a right-hand date
' frame, a title, an item table, a total row, signature frames and a footer. Item rows come from
' kPrintanje.TablicaArtikli, matched to the note through IDFakture. The file is written only after
' every section has been built.
Imports Serilog
Imports System.IO
Imports System.IO.File
Imports System.Net.Mail
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.RtfRendering
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Shapes.Charts

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True once the file has been written, and opened if pokreni is set. Returns False
    ''' after showing a message box when deleting, rendering or saving throws. Exceptions raised
    ''' while the document is being built are outside the Try and reach the caller. file_format 0
    ''' selects PDF and any other value selects RTF. boolNabCijena changes only the price column
    ''' heading.
    ''' </summary>
    Public Function ExportPovratniceKupcu(_filename As String, file_format As Integer, _PostavkePrintera As Drawing.Printing.PrinterSettings, kPrintanje As Printanje, Optional boolNabCijena As Boolean = False, Optional pokreni As Boolean = True) As Boolean
        ' Holds the note row currently being rendered; each pass of the section loop reassigns it.
        Dim dr As DataRow = Nothing
        Dim document As MigraDoc.DocumentObjectModel.Document = New Document()
        document.Info.Author = "inFarkturiranje"
        document.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.program.example"

        ' Orientation comes only from the Landscape flag, not from the paper kind, which is why
        ' rotated and transverse kinds below map to the same base format.
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            document.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            document.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Maps the printer's paper kind onto a MigraDoc PageFormat; for example A4Rotated still
        ' becomes A4.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4,
            Drawing.Printing.PaperKind.A4Extra,
            Drawing.Printing.PaperKind.A4Plus,
            Drawing.Printing.PaperKind.A4Rotated,
            Drawing.Printing.PaperKind.A4Small,
            Drawing.Printing.PaperKind.A4Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.A4
            Case Drawing.Printing.PaperKind.A2
                document.DefaultPageSetup.PageFormat = PageFormat.A2
            Case Drawing.Printing.PaperKind.A3,
            Drawing.Printing.PaperKind.A3Extra,
            Drawing.Printing.PaperKind.A3ExtraTransverse,
            Drawing.Printing.PaperKind.A3Rotated,
            Drawing.Printing.PaperKind.A3Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.A3
            Case Drawing.Printing.PaperKind.A5,
            Drawing.Printing.PaperKind.A5Extra,
            Drawing.Printing.PaperKind.A5Rotated,
            Drawing.Printing.PaperKind.A5Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.A5
            Case Drawing.Printing.PaperKind.A6,
            Drawing.Printing.PaperKind.A6Rotated
                document.DefaultPageSetup.PageFormat = PageFormat.A6
            Case Drawing.Printing.PaperKind.B5,
            Drawing.Printing.PaperKind.B5Envelope,
            Drawing.Printing.PaperKind.B5Extra,
            Drawing.Printing.PaperKind.B5JisRotated,
            Drawing.Printing.PaperKind.B5Transverse
                document.DefaultPageSetup.PageFormat = PageFormat.B5
            Case Drawing.Printing.PaperKind.Ledger
                document.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case Drawing.Printing.PaperKind.Legal,
            Drawing.Printing.PaperKind.LegalExtra
                document.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case Drawing.Printing.PaperKind.Letter,
            Drawing.Printing.PaperKind.LetterExtra,
            Drawing.Printing.PaperKind.LetterExtraTransverse,
            Drawing.Printing.PaperKind.LetterPlus,
            Drawing.Printing.PaperKind.LetterRotated,
            Drawing.Printing.PaperKind.LetterSmall,
            Drawing.Printing.PaperKind.LetterTransverse
                document.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case Drawing.Printing.PaperKind.Standard11x17
                document.DefaultPageSetup.PageFormat = PageFormat.P11x17
            ' The kinds from here to the end of the Select have empty branches, so the page format
            ' keeps whatever the new Document's page setup already had.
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
        End Select

        Dim _StranicaSirina As Unit, _StranicaDuzina As Unit
        ' GetPageSize returns the width and height for the chosen format; writing them back
        ' explicitly fixes the page size to the selected format.
        PageSetup.GetPageSize(document.DefaultPageSetup.PageFormat, _StranicaSirina, _StranicaDuzina)
        document.DefaultPageSetup.PageHeight = _StranicaDuzina
        document.DefaultPageSetup.PageWidth = _StranicaSirina

        ' Each font copies name, size and style from a template font but takes its colour from a
        ' separate template colour; Font_Normal uses the header colour.
        Dim Font_Normal As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        Font_Normal.Bold = bPredlozakFaktura.FakturaFontV.Bold
        Font_Normal.Underline = bPredlozakFaktura.FakturaFontV.Underline
        Font_Normal.Italic = bPredlozakFaktura.FakturaFontV.Italic
        Font_Normal.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim Font_Mali As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        Font_Mali.Bold = bPredlozakFaktura.FakturaFontM.Bold
        Font_Mali.Underline = bPredlozakFaktura.FakturaFontM.Underline
        Font_Mali.Italic = bPredlozakFaktura.FakturaFontM.Italic
        Font_Mali.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        ' Font_Bold reuses the small template font with Bold forced on, and is used for the table
        ' header, the total row and the total label.
        Dim Font_Bold As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
        Font_Bold.Bold = True
        Font_Bold.Underline = bPredlozakFaktura.FakturaFontM.Underline
        Font_Bold.Italic = bPredlozakFaktura.FakturaFontM.Italic
        Font_Bold.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        ' The title font is always bold, whatever the template font's own Bold flag says.
        Dim Font_Naslov As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontNaslov.Name, bPredlozakFaktura.FakturaFontNaslov.Size)
        Font_Naslov.Bold = True
        Font_Naslov.Underline = bPredlozakFaktura.FakturaFontNaslov.Underline
        Font_Naslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        Font_Naslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        Dim Font_Footer As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        Font_Footer.Bold = bPredlozakFaktura.FakturaFontF.Bold
        Font_Footer.Underline = bPredlozakFaktura.FakturaFontF.Underline
        Font_Footer.Italic = bPredlozakFaktura.FakturaFontF.Italic
        Font_Footer.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        Dim _StranicaSirinaTekst As Double

        ' Page sizes come from GetPageSize in portrait terms, so in landscape the long side
        ' (_StranicaDuzina) runs across the page and the left and right margins are subtracted.
        ' For example, A4 with 20 mm margins gives 210 - 40 = 170 mm in portrait and 297 - 40 =
        ' 257 mm in landscape.
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            _StranicaSirinaTekst = _StranicaDuzina.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            _StranicaSirinaTekst = _StranicaSirina.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        ' Receives the normal, small and footer fonts; the bold and title fonts are applied
        ' directly to paragraphs further down.
        DefinirajStilove(document, _PostavkePrintera, Font_Normal, Font_Mali, Font_Footer)

        document.Info.Title = "Povratnice kupca"
        document.Info.Subject = "Povratnice kupca"
        document.Info.Author = "inFarkturiranje"
        ' Text is measured with whichever font is assigned at that moment, so the font is switched
        ' before each measurement step below.
        Dim Mjerenje As New MigraDoc.DocumentObjectModel.TextMeasurement(Font_Normal)
        Mjerenje.Font = Font_Bold.Clone
        ' Each note row gets its own Section, so each note starts on a new page with its own
        ' header and footer.
        For i = 0 To kPrintanje.Tablica.Rows.Count - 1
            dr = kPrintanje.Tablica.Rows(i)
            Mjerenje.Font = Font_Normal.Clone

            Dim DodajPosiljatelj As Section = document.AddSection
            ' The value returned here is later used as the section's top margin in millimetres.
            Dim HeaderVisina As Double = FakturaHeader(DodajPosiljatelj, Mjerenje, _StranicaSirinaTekst)

            Mjerenje.Font = Font_Naslov.Clone
            Dim tmpFrom As New System.Text.StringBuilder
            ' Counts only lines that start a new line; the country is appended to the place line
            ' and so adds no count.
            Dim i3 As Integer = 0 'broji linije za racunanje visine TextFrame Primatelj
            'Primatelj
            With tmpFrom
                ' The partner name is appended without a leading line break, and every later part
                ' adds its own vbNewLine before its text.
                If Not IsDBNull(dr("Partner")) Then
                    .Append(dr("Partner").ToString)
                    i3 = i3 + 1
                End If
                ' The extra partner line appears only when the company option PartnerIspisDodatno
                ' is on and the field is not DBNull.
                If bOpcijeTvrtka.PartnerIspisDodatno AndAlso Not dr("Dodatno").Equals(DBNull.Value) Then
                    .Append(vbNewLine & dr("Dodatno").ToString)
                    i3 = i3 + 1
                End If
                ' Address and place are skipped when they are DBNull or contain only whitespace;
                ' country and registration number are checked only for length.
                If Not IsDBNull(dr("Adresa")) AndAlso dr("Adresa").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(dr("Adresa").ToString)
                    i3 = i3 + 1
                End If
                If Not IsDBNull(dr("Mjesto")) AndAlso dr("Mjesto").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(dr("Mjesto").ToString)
                    i3 = i3 + 1
                    If Not IsDBNull(dr("Drzava")) AndAlso dr("Drzava").ToString.Length > 0 Then
                        .Append(", ")
                        .Append(dr("Drzava").ToString)
                    End If
                End If
                ' PartnerIspisMBOIB set to 0 prints the registration number with the MB label; any
                ' other value prints the OIB with its label instead.
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                    If Not IsDBNull(dr("Maticni")) AndAlso dr("Maticni").ToString.Length > 0 Then
                        .Append(vbNewLine)
                        .Append(bTrenutniJezik.MB & dr("Maticni").ToString)
                        i3 = i3 + 1
                    End If
                Else
                    If Not IsDBNull(dr("OIB")) AndAlso dr("OIB").ToString.Trim.Length > 0 Then
                        .Append(vbNewLine)
                        .Append(bTrenutniJezik.OIB_TEXT & dr("OIB").ToString)
                        i3 = i3 + 1
                    End If
                End If
            End With

            ' The body starts below the space the header reports it needs, so the recipient block
            ' does not overlap the header.
            DodajPosiljatelj.PageSetup.TopMargin = Unit.FromMillimeter(HeaderVisina)
            Dim PrimateljVisina As Double = Mjerenje.MeasureString("A", UnitType.Millimeter).Height * i3

            Dim PrimateljSirina As Double = Mjerenje.MeasureString(tmpFrom.ToString, UnitType.Millimeter).Width + Mjerenje.MeasureString("A", UnitType.Millimeter).Width
            Dim DatumFakture As String
            ' The date is prefixed with the company seat and a comma only when the template asks
            ' for it and the seat text is not empty; otherwise it is the bare dd.MM.yyyy date.
            If bPredlozakFaktura.SjedisteDatumRacun Then
                If bOpcijeTvrtka.Sjediste.Length > 0 Then
                    DatumFakture = bOpcijeTvrtka.Sjediste & ", " & Format(dr("Datum"), "dd.MM.yyyy")
                Else
                    DatumFakture = Format(dr("Datum"), "dd.MM.yyyy")
                End If
            Else
                DatumFakture = Format(dr("Datum"), "dd.MM.yyyy")
            End If
            Dim objParagraph As Paragraph = DodajPosiljatelj.AddParagraph(tmpFrom.ToString)
            objParagraph.Format.Font = Font_Naslov.Clone
            ' A positive template spacing is read as centimetres; zero or less falls back to 6
            ' points.
            If bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj > 0 Then
                objParagraph.Format.SpaceBefore = Unit.FromCentimeter(CDbl(bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj))
            Else
                objParagraph.Format.SpaceBefore = Unit.FromPoint(6)
            End If


            ' The date sits in a floating frame rather than in the text flow, so it can share
            ' vertical space with the recipient block.
            Dim DodajBrojFakture As TextFrame = DodajPosiljatelj.AddTextFrame()
            objParagraph = DodajBrojFakture.AddParagraph(DatumFakture)
            objParagraph.Format.SpaceAfter = Unit.FromCentimeter(1)
            DodajBrojFakture.RelativeVertical = RelativeVertical.Margin
            DodajBrojFakture.RelativeHorizontal = RelativeHorizontal.Margin
            ' The FakturaNaslovValutaPlacanja flag sets the alignment of the date inside its own
            ' frame: left when set, centred otherwise.
            If bPredlozakFaktura.FakturaNaslovValutaPlacanja Then
                objParagraph.Format.Alignment = ParagraphAlignment.Left
            Else
                objParagraph.Format.Alignment = ParagraphAlignment.Center
            End If
            objParagraph.Format.Font = Font_Naslov.Clone
            ' The frame's Top uses the same spacing value as the recipient paragraph's
            ' SpaceBefore, measured from the top margin.
            If bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj > 0 Then
                DodajBrojFakture.Top = Unit.FromCentimeter(CDbl(bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj))
            Else
                DodajBrojFakture.Top = Unit.FromPoint(6)
            End If
            ' Frame width is the date's width in the title font plus one "A" as padding, and Left
            ' = Right pushes the frame against the right margin.
            DodajBrojFakture.Width = Unit.FromMillimeter(Mjerenje.MeasureString(DatumFakture, UnitType.Millimeter).Width + Mjerenje.MeasureString("A", UnitType.Millimeter).Width)
            DodajBrojFakture.Left = ShapePosition.Right

            ' The number is padded to three digits, so Broj 7 gives "007", followed by a slash and
            ' the four-digit year of Datum.
            objParagraph = DodajPosiljatelj.AddParagraph("POVRATNICA KUPCA br." & Format(dr("Broj"), "000") & "/" & Format(dr("Datum"), "yyyy"))
            ' Heading1 is assigned first and the explicit font afterwards, so the template title
            ' font overrides the style's font.
            objParagraph.Style = "Heading1"
            objParagraph.Format.Alignment = ParagraphAlignment.Center
            objParagraph.Format.Font = Font_Naslov.Clone

            ' One template value sets the space both above and below the title; when it is not
            ' positive, 0.25 cm is used on each side.
            If bPredlozakFaktura.FakturaRazmakNaslov > 0 Then
                objParagraph.Format.SpaceAfter = Unit.FromCentimeter(CDbl(bPredlozakFaktura.FakturaRazmakNaslov))
                objParagraph.Format.SpaceBefore = Unit.FromCentimeter(CDbl(bPredlozakFaktura.FakturaRazmakNaslov))
            Else
                objParagraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                objParagraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If

            ' TABELA ARTIKLI
            Dim Tabela As Table = DodajPosiljatelj.AddTable()
            Mjerenje.Font = Font_Bold.Clone

            ' The six columns share 2.5 + 1 + 1 + 1 + 1 + 2 = 8.5 units, so their widths add up to
            ' the text width. For example, 170 mm gives a 20 mm unit: description 50, four columns
            ' of 20, and amount 40.
            Dim StupacPostotak = _StranicaSirinaTekst / 8.5
            'stupac 2.5* široki
            Dim TabelaKolone As Columns = Tabela.Columns
            Tabela.AddColumn(Unit.FromMillimeter(StupacPostotak * 2.5))  'opis
            Tabela.AddColumn(Unit.FromMillimeter(StupacPostotak))
            Tabela.AddColumn(Unit.FromMillimeter(StupacPostotak)).Format.Alignment = ParagraphAlignment.Center
            Tabela.AddColumn(Unit.FromMillimeter(StupacPostotak)).Format.Alignment = ParagraphAlignment.Right
            Tabela.AddColumn(Unit.FromMillimeter(StupacPostotak)).Format.Alignment = ParagraphAlignment.Right  'cijena
            Tabela.AddColumn(Unit.FromMillimeter(StupacPostotak * 2)).Format.Alignment = ParagraphAlignment.Right  'ukupno
            ' Items are picked by concatenating the note ID into a DataTable filter expression and
            ' are sorted by rbr. With no matches the table holds only the header and total rows.
            Dim drArtikli() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & dr("ID").ToString, "rbr")
            ' s walks the cell index across each row in the same order as the columns added above,
            ' so cells and columns must be kept in step.
            Dim s As Integer = 0
            'Zaglavlje
            Dim DodajRedak As Row = Tabela.AddRow
            DodajRedak.Format.Font = Font_Bold.Clone
            Dim celija As Cell = DodajRedak.Cells(s)
            celija.AddParagraph("Naziv")
            s = s + 1
            celija = DodajRedak.Cells(s)
            celija.AddParagraph(bTrenutniJezik.Sifra)
            s = s + 1
            celija = DodajRedak.Cells(s)
            celija.AddParagraph(bTrenutniJezik.MjernaJedinica)
            s = s + 1
            celija = DodajRedak.Cells(s)
            celija.AddParagraph(bTrenutniJezik.Kolicina)
            s = s + 1
            celija = DodajRedak.Cells(s)
            ' boolNabCijena changes only this header text; the item rows below read the Cijena
            ' field in both cases.
            If boolNabCijena = False Then
                celija.AddParagraph(bTrenutniJezik.Cijena)
            Else
                celija.AddParagraph("Nab.cijena")
            End If
            s = s + 1
            celija = DodajRedak.Cells(s)
            celija.AddParagraph(bTrenutniJezik.Iznos)

            ' Quantity, price and amount are formatted with two decimals using FormatNumber, which
            ' follows the current culture.
            For a = 0 To drArtikli.Length - 1
                s = 0
                Dim NoviRed As Row = Tabela.AddRow
                NoviRed.HeightRule = RowHeightRule.Auto

                celija = NoviRed.Cells(s)
                celija.AddParagraph(drArtikli(a)("Naziv").ToString)
                s = s + 1
                celija = NoviRed.Cells(s)
                celija.AddParagraph(drArtikli(a)("Sifra").ToString)
                s = s + 1
                celija = NoviRed.Cells(s)
                celija.AddParagraph(drArtikli(a)("Mjera").ToString)
                s = s + 1
                celija = NoviRed.Cells(s)
                celija.AddParagraph(FormatNumber(drArtikli(a)("Kolicina"), 2))
                s = s + 1
                celija = NoviRed.Cells(s)
                celija.AddParagraph(FormatNumber(drArtikli(a)("Cijena"), 2))
                s = s + 1
                celija = NoviRed.Cells(s)
                celija.AddParagraph(FormatNumber(drArtikli(a)("Iznos"), 2))
            Next

            Dim DodajRedakZadnji As Row = Tabela.AddRow
            ' With six columns the amount goes in cell 5, and MergeRight = 4 makes cell 0 span
            ' columns 0 to 4 for the label.
            Dim IndexUkupnoBroj As Integer = Tabela.Columns.Count - 1
            ' The note total comes from the note row's Iznos, not from the item rows, and is
            ' formatted by FormatirajIznosValuta together with the note's date.
            objParagraph = DodajRedakZadnji.Cells(IndexUkupnoBroj).AddParagraph(FormatirajIznosValuta(dr("Iznos"), 2, CDate(dr("Datum"))))
            objParagraph.Format.Font = Font_Bold.Clone

            DodajRedakZadnji.Cells(0).MergeRight = Tabela.Columns.Count - 2
            objParagraph = DodajRedakZadnji.Cells(0).AddParagraph("UKUPNO :")
            objParagraph.Format.Font = Font_Bold.Clone
            objParagraph.Format.Alignment = ParagraphAlignment.Right
            'granice boje i ostalo
            If bPredlozakFaktura.FakturaGraniceTop Then
                ' Each SetEdge call takes a start column, start row, column count and row count.
                ' This one draws the top edge of the header row. Every configured width is halved,
                ' so 2 gives a 1 point line.
                Tabela.SetEdge(0, 0, Tabela.Columns.Count, 1, Edge.Top, BorderStyle.Single,
                               Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaVrhSirina / 2)),
                               New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaVrh.A, bPredlozakFaktura.IspisFakturaBojaVrh.R, bPredlozakFaktura.IspisFakturaBojaVrh.G, bPredlozakFaktura.IspisFakturaBojaVrh.B))
            End If

            If bPredlozakFaktura.FakturaGraniceGore Then
                ' Row index 1 is the first item row, so its top edge is the line under the header;
                ' with no items, index 1 is the total row.
                Tabela.SetEdge(0, 1, Tabela.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaGornjaSirina / 2)),
                               New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaGore.A, bPredlozakFaktura.FakturaBojaGore.R, bPredlozakFaktura.FakturaBojaGore.G, bPredlozakFaktura.FakturaBojaGore.B))
            End If

            If bPredlozakFaktura.FakturaGraniceDole Then
                ' Rows.Count - 2 is the row just above the total row: the last item row, or the
                ' header row when there are no items.
                Tabela.SetEdge(0, Tabela.Rows.Count - 2, Tabela.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaDonjaSirina / 2)),
                               New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaDole.A, bPredlozakFaktura.IspisFakturaBojaDole.R, bPredlozakFaktura.IspisFakturaBojaDole.G, bPredlozakFaktura.IspisFakturaBojaDole.B))
            End If

            ' The side edges cover Rows.Count - 1 rows from row 0, which leaves out the total row.
            ' For example, 3 items give 5 rows, and the edges cover the header plus the 3 items.
            If bPredlozakFaktura.FakturaGraniceRubovi Then
                'ljeva
                Tabela.SetEdge(0, 0, 1, Tabela.Rows.Count - 1, Edge.Left, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaRuboviSirina / 2)),
                               New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaRubovi.A, bPredlozakFaktura.IspisFakturaBojaRubovi.R, bPredlozakFaktura.IspisFakturaBojaRubovi.G, bPredlozakFaktura.IspisFakturaBojaRubovi.B))
                'desna
                Tabela.SetEdge(Tabela.Columns.Count - 1, 0, 1, Tabela.Rows.Count - 1, Edge.Right, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaRuboviSirina / 2)),
                               New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.IspisFakturaBojaRubovi.A, bPredlozakFaktura.IspisFakturaBojaRubovi.R, bPredlozakFaktura.IspisFakturaBojaRubovi.G, bPredlozakFaktura.IspisFakturaBojaRubovi.B))
            End If

            ' The empty paragraph leaves a blank line after the table before the signature area.
            DodajPosiljatelj.AddParagraph()
            ' The signature frame is added only when the template enables it and the company has
            ' signature text. It is anchored to the current line on the right half of the text
            ' width.
            If bPredlozakFaktura.FakturaPotpisDirektora Then
                If bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                    DodajBrojFakture = DodajPosiljatelj.AddTextFrame()
                    objParagraph = DodajBrojFakture.AddParagraph(bOpcijeTvrtka.PotpisDirektor)
                    DodajBrojFakture.RelativeVertical = RelativeVertical.Line
                    DodajBrojFakture.RelativeHorizontal = RelativeHorizontal.Margin
                    objParagraph.Format.Font = Font_Mali.Clone
                    objParagraph.Format.Alignment = ParagraphAlignment.Center
                    DodajBrojFakture.Top = ShapePosition.Top
                    DodajBrojFakture.Left = ShapePosition.Right
                    DodajBrojFakture.Width = Unit.FromMillimeter(_StranicaSirinaTekst / 2)
                End If
            End If
            DodajPosiljatelj.AddParagraph()

            ' The delivery and receipt frames both use Line-relative placement with Top = Top, so
            ' they start at the same height, one on the left and one on the right, each half the
            ' text width. WrapStyle.Through keeps them from pushing the following content aside.
            Dim objFrame2 As TextFrame = DodajPosiljatelj.AddTextFrame()
            objFrame2.RelativeVertical = RelativeVertical.Line
            objFrame2.RelativeHorizontal = RelativeHorizontal.Margin
            objFrame2.Top = ShapePosition.Top
            objFrame2.Left = ShapePosition.Left
            objFrame2.WrapFormat.Style = WrapStyle.Through
            objFrame2.Width = Unit.FromMillimeter(_StranicaSirinaTekst / 2)
            objParagraph = objFrame2.AddParagraph("Robu predao :")
            objParagraph.AddLineBreak()
            objParagraph.AddLineBreak()
            objParagraph.AddText("_______________________________")

            Dim objFrame As TextFrame = DodajPosiljatelj.AddTextFrame()
            objFrame.RelativeVertical = RelativeVertical.Line
            objFrame.RelativeHorizontal = RelativeHorizontal.Margin
            objFrame.Top = ShapePosition.Top
            objFrame.Left = ShapePosition.Right
            objFrame.WrapFormat.Style = WrapStyle.Through
            objFrame.Width = Unit.FromMillimeter(_StranicaSirinaTekst / 2)
            objParagraph = objFrame.AddParagraph("Robu preuzeo :" & vbNewLine & vbNewLine & "_______________________________")

            ' The footer is added per section, because each note has its own section.
            objParagraph = DodajPosiljatelj.Footers.Primary.AddParagraph(DajFooterStringFaktura)
            objParagraph.Format.Borders.Top.Color = Font_Footer.Color
            objParagraph.Format.Alignment = ParagraphAlignment.Center
            objParagraph.Format.Font = Font_Footer.Clone
        Next

        Try
            ' An existing file is deleted first. If it is locked, the exception lands in the Catch
            ' and nothing is rendered.
            If System.IO.File.Exists(_filename) = True Then
                System.IO.File.Delete(_filename)
            End If
            If file_format = 0 Then
                ' The True argument makes the PDF renderer use Unicode text encoding.
                Dim Renderer2 As New PdfDocumentRenderer(True)
                Renderer2.Document = document
                Renderer2.RenderDocument()
                Renderer2.Save(_filename)
            Else
                Dim rtf As New RtfDocumentRenderer
                rtf.Render(document, _filename, Nothing)
            End If
            ' The file is opened only after it has been saved; a failure while opening it also
            ' lands in the Catch and makes the method return False.
            If pokreni Then
                OtvoriDatoteku(_filename)
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function


End Class
