' Builds a supplier-returns document with MigraDoc and writes it to _filename as PDF when
' file_format is 0, or as RTF for any other value. Page orientation and paper format come from the
' printer's default page settings, while fonts, colours, spacing and border choices come from the
' shared bPredlozakFaktura and bOpcijeTvrtka objects. Each row of kPrintanje.Tablica becomes its
' own section: header, recipient block, date frame, title, an items table filled from the
' TablicaArtikli rows with a matching IDFakture, a total row, signature frames and a footer. The
' usable line width ipw is computed once, before the loop, and sizes the table columns and frames.
' The file is rendered only after every section is built.
Imports Jezici.JeziciResursi
Imports Tipovi.MiscStvari
Imports Tipovi.Postavke
Imports MigraDoc
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.RtfRendering
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports System.Math
Imports System.Text
Imports System.IO
Imports System.Drawing.Printing

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True once the file has been written, and opens it when pokreni is True. Only
    ''' deleting and rendering the file are inside the Try, so an exception while building the
    ''' sections reaches the caller instead of returning False.
    ''' </summary>
    Public Function ExportPovratniceDobavljacu(_filename As String, file_format As Integer, _PostavkePrintera As PrinterSettings, kPrintanje As Baza.Printanje, Optional pokreni As Boolean = True) As Boolean

        ' Holds the returns row being printed and is reassigned on each pass of the loop below.
        Dim oRowKopija As DataRow = Nothing

        Dim doc As New Document

        'Set some document information
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = String.Concat("inFarkturiranje", " ", "1.0", vbNewLine, "http://www.software.example")

        'Po ovome djeluje print setup printera iz windows-a !!
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            doc.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        ' Maps groups of related paper kinds to one MigraDoc format. For example, A4Rotated and
        ' A4Small both give A4. A paper kind not listed here leaves PageFormat as the document
        ' already had it.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind

            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                'Samo na windows printere djeluje
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4

            Case PaperKind.A2
                'Samo na windows printere djeluje
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                'Samo na windows printere djeluje
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                'Samo na windows printere djeluje
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                'Samo na windows printere djeluje
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6

            Case PaperKind.B5, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5Envelope, PaperKind.B5JisRotated
                'Samo na windows printere djeluje
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5


            Case PaperKind.Ledger
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger

            Case PaperKind.Legal, PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal

            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterTransverse, PaperKind.LetterExtra, PaperKind.LetterPlus, PaperKind.LetterExtraTransverse, PaperKind.LetterRotated
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter

            Case PaperKind.Standard11x17
                doc.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.P11x17
        End Select

        Dim iPageWidth As Unit
        Dim iPageHeight As Unit

        'Po ovome se odredjuje velicina stranice za mjereje
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, iPageWidth, iPageHeight)
        ' Page height and width are set explicitly from the chosen format so that the margin and
        ' width arithmetic below works on real sizes.
        doc.DefaultPageSetup.PageHeight = iPageHeight
        doc.DefaultPageSetup.PageWidth = iPageWidth

        'Override stilove
        Dim oFont As Font = New Font(bPredlozakFaktura.FakturaFontV.Name, CType(bPredlozakFaktura.FakturaFontV.Size, Unit))
        oFont.Bold = bPredlozakFaktura.FakturaFontV.Bold
        oFont.Underline = CType(bPredlozakFaktura.FakturaFontV.Underline, Underline)
        oFont.Italic = bPredlozakFaktura.FakturaFontV.Italic
        oFont.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        ' The smaller content font uses the content colour; it is used for the director's
        ' signature text.
        Dim oFontManji As Font = New Font(bPredlozakFaktura.FakturaFontM.Name, CType(bPredlozakFaktura.FakturaFontM.Size, Unit))
        oFontManji.Bold = bPredlozakFaktura.FakturaFontM.Bold
        oFontManji.Underline = CType(bPredlozakFaktura.FakturaFontM.Underline, Underline)
        oFontManji.Italic = bPredlozakFaktura.FakturaFontM.Italic
        oFontManji.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        ' Same face, size and colour as oFontManji but always bold; used for the items table
        ' header row and the total row.
        Dim oFontManjiBold As Font = New Font(bPredlozakFaktura.FakturaFontM.Name, CType(bPredlozakFaktura.FakturaFontM.Size, Unit))
        oFontManjiBold.Bold = True
        oFontManjiBold.Underline = CType(bPredlozakFaktura.FakturaFontM.Underline, Underline)
        oFontManjiBold.Italic = bPredlozakFaktura.FakturaFontM.Italic
        oFontManjiBold.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)

        ' The title font is always bold. It is used for the recipient block, the date frame and
        ' the heading, so it must be the measuring font when the date frame is sized.
        Dim oFontNaslov As Font = New Font(bPredlozakFaktura.FakturaFontNaslov.Name, CType(bPredlozakFaktura.FakturaFontNaslov.Size, Unit))
        oFontNaslov.Bold = True
        oFontNaslov.Underline = CType(bPredlozakFaktura.FakturaFontNaslov.Underline, Underline)
        oFontNaslov.Italic = bPredlozakFaktura.FakturaFontNaslov.Italic
        oFontNaslov.Color = New Color(bPredlozakFaktura.FakturaBojaNaslov.A, bPredlozakFaktura.FakturaBojaNaslov.R, bPredlozakFaktura.FakturaBojaNaslov.G, bPredlozakFaktura.FakturaBojaNaslov.B)

        ' The footer font and its colour are reused for the footer paragraph's top border colour.
        Dim oFontFooter As Font = New Font(bPredlozakFaktura.FakturaFontF.Name, CType(bPredlozakFaktura.FakturaFontF.Size, Unit))
        oFontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        oFontFooter.Underline = CType(bPredlozakFaktura.FakturaFontF.Underline, Underline)
        oFontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        oFontFooter.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        'dohvat širine papira
        Dim ipw As Double

        ' ipw is the usable line width in millimetres. In landscape the long side of the page
        ' becomes the width, so the height minus the left and right margins is used. For example,
        ' a 210 mm wide page with 25 mm left and right margins gives 160 mm.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            ipw = iPageHeight.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            ipw = iPageWidth.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If


        'Definiranje stilova
        DefinirajStilove(doc, _PostavkePrintera, oFont, oFontManji, oFontFooter)

        'Set some document information
        doc.Info.Title = "Povratnice dobavljaču"
        doc.Info.Subject = "Povratnice dobavljaču"
        doc.Info.Author = "inFarkturiranje"

        ' oTM measures text in whatever font it currently holds, so its Font is swapped before
        ' each group of measurements.
        Dim oTM As New TextMeasurement(oFont)


        oTM.Font = oFontManjiBold.Clone

        ' Each returns row gets a new section, which carries its own top margin, frames and
        ' footer.
        For idxRowFaktura = 0 To kPrintanje.Tablica.Rows.Count - 1
            oRowKopija = kPrintanje.Tablica.Rows(idxRowFaktura)
            oTM.Font = oFont.Clone

            Dim section As Section = doc.AddSection()

            ' Receives the value returned by FakturaHeader, which is used below as the section's
            ' top margin in millimetres.
            Dim dHeaderHeight As Double

            'Dodavanje headera
            dHeaderHeight = FakturaHeader(section, oTM, ipw)

            oTM.Font = oFontNaslov.Clone


            ' sB collects the recipient lines; br_tx counts the lines added. The country is
            ' appended to the place line, so it adds no count. If Partner is DBNull, the block
            ' starts with an empty line, because every later part begins with vbNewLine.
            Dim sB As New StringBuilder
            Dim br_tx As Integer = 0

            With sB
                'Kupca nazivne retke
                If Not IsDBNull(oRowKopija.Item("Partner")) Then
                    .Append(oRowKopija.Item("Partner").ToString)
                    br_tx += 1
                End If


                ' The extra partner line prints only when the company option allows it. Unlike
                ' address and place, it is not checked for blank text, so an empty value still
                ' adds a line.
                If bOpcijeTvrtka.PartnerIspisDodatno AndAlso Not oRowKopija.Item("Dodatno").Equals(DBNull.Value) Then
                    .Append(vbNewLine & oRowKopija.Item("Dodatno").ToString)
                    br_tx += 1
                End If

                If Not IsDBNull(oRowKopija.Item("Adresa")) AndAlso oRowKopija.Item("Adresa").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(oRowKopija.Item("Adresa").ToString)
                    br_tx += 1
                End If

                If Not IsDBNull(oRowKopija.Item("Mjesto")) AndAlso oRowKopija.Item("Mjesto").ToString.Trim.Length > 0 Then
                    .Append(vbNewLine)
                    .Append(oRowKopija.Item("Mjesto").ToString)
                    br_tx += 1
                    If Not IsDBNull(oRowKopija.Item("Drzava")) AndAlso oRowKopija.Item("Drzava").ToString.Length > 0 Then
                        .Append(", ")
                        .Append(oRowKopija.Item("Drzava").ToString)
                    End If
                End If

                ' Exactly one identifier line is printed: the registration number with the MB
                ' label when PartnerIspisMBOIB is 0, otherwise the OIB with its label.
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then

                    If Not IsDBNull(oRowKopija.Item("Maticni")) AndAlso oRowKopija.Item("Maticni").ToString.Length > 0 Then
                        .Append(vbNewLine)
                        .Append(bTrenutniJezik.MB & oRowKopija.Item("Maticni").ToString)
                        br_tx += 1
                    End If
                Else

                    If Not IsDBNull(oRowKopija.Item("OIB")) AndAlso oRowKopija.Item("OIB").ToString.Trim.Length > 0 Then
                        .Append(vbNewLine)
                        .Append(bTrenutniJezik.OIB_TEXT & oRowKopija.Item("OIB").ToString)
                        br_tx += 1
                    End If
                End If

            End With


            ' Moves the body below the header. For example, a returned height of 45 gives a 45 mm
            ' top margin.
            section.PageSetup.TopMargin = Unit.FromMillimeter(dHeaderHeight)

            Dim IPP_br_tek_poc As Double
            Dim IPP_sir_tek_poc As Double

            IPP_br_tek_poc = oTM.MeasureString("A", UnitType.Millimeter).Height * br_tx
            IPP_sir_tek_poc = oTM.MeasureString(sB.ToString, UnitType.Millimeter).Width + oTM.MeasureString("A", UnitType.Millimeter).Width

            'Front matter, PROSIRIVANJE MJESTA
            'Lijevo gore
            Dim p As MigraDoc.DocumentObjectModel.Paragraph
            Dim tempString As String
            ' The date is formatted as dd.MM.yyyy. When SjedisteDatumRacun is on and a seat name
            ' exists, it is prefixed as "seat, date"; otherwise the date stands alone.
            If bPredlozakFaktura.SjedisteDatumRacun Then
                If bOpcijeTvrtka.Sjediste.Length > 0 Then
                    tempString = String.Concat(bOpcijeTvrtka.Sjediste, ", ", Format(oRowKopija.Item("Datum"), "dd.MM.yyyy"))
                Else
                    tempString = Format(oRowKopija.Item("Datum"), "dd.MM.yyyy")
                End If

            Else
                tempString = Format(oRowKopija.Item("Datum"), "dd.MM.yyyy")
            End If

            ' The recipient block flows at the left margin as the first paragraph of the section
            ' body.
            p = section.AddParagraph(sB.ToString)

            p.Format.Font = oFontNaslov.Clone

            ' The same template spacing, or 6 pt when it is not positive, is used for this
            ' paragraph's SpaceBefore and for the date frame's Top. Because the frame is measured
            ' from the margin, the date lines up with the first recipient line.
            If bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj > 0 Then
                p.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj)
            Else
                p.Format.SpaceBefore = Unit.FromPoint(6)
            End If

            ' The date sits in a text frame so it can share vertical space with the recipient
            ' block instead of following it.
            Dim oTextFrame As TextFrame = section.AddTextFrame()


            p = oTextFrame.AddParagraph(tempString)
            p.Format.SpaceAfter = Unit.FromCentimeter(1)

            oTextFrame.RelativeVertical = RelativeVertical.Margin
            oTextFrame.RelativeHorizontal = RelativeHorizontal.Margin

            ' FakturaNaslovValutaPlacanja only chooses left or centred alignment of the date
            ' inside its frame.
            If bPredlozakFaktura.FakturaNaslovValutaPlacanja Then
                p.Format.Alignment = ParagraphAlignment.Left
            Else
                p.Format.Alignment = ParagraphAlignment.Center
            End If

            p.Format.Font = oFontNaslov.Clone


            If bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj > 0 Then
                oTextFrame.Top = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakZaglavljePrimatelj)
            Else
                oTextFrame.Top = Unit.FromPoint(6)
            End If

            ' The frame is the date's measured width in the title font plus one "A" of padding, so
            ' it hugs the text; ShapePosition.Right then pushes it against the right margin.
            oTextFrame.Width = Unit.FromMillimeter(oTM.MeasureString(tempString, UnitType.Millimeter).Width + oTM.MeasureString("A", UnitType.Millimeter).Width)
            oTextFrame.Left = ShapePosition.Right


            ' The number is padded to three digits and followed by the year. For example, Broj 7
            ' gives "br.007/" and then the four-digit year.
            p = section.AddParagraph(String.Concat("POVRATNICA DOBAVLJAČU br.", Format(oRowKopija.Item("Broj"), "000"), "/", Format(oRowKopija.Item("Datum"), "yyyy")))
            p.Style = "Heading1"

            p.Format.Alignment = ParagraphAlignment.Center
            p.Format.Font = oFontNaslov.Clone

            ' A positive FakturaRazmakNaslov is applied in centimetres above and below the title;
            ' otherwise 0.25 cm is used on both sides.
            If bPredlozakFaktura.FakturaRazmakNaslov > 0 Then
                p.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakNaslov)
                p.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakFaktura.FakturaRazmakNaslov)
            Else
                p.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                p.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If


            Dim tableArtikli As Table = section.AddTable()

            oTM.Font = oFontManjiBold.Clone

            ' The column weights 2.5 + 1 + 1 + 1 + 1 + 2 add up to 8.5, so the table spans exactly
            ' ipw. For ipw 160 mm, size_col is about 18.82 mm, the name column about 47.06 mm and
            ' the amount column about 37.65 mm.
            Dim size_col As Double = ipw / 8.5

            'Ispis artikala
            'Set defaults
            With tableArtikli.Columns
                '1
                tableArtikli.AddColumn(Unit.FromMillimeter(size_col * 2.5))
                '2
                tableArtikli.AddColumn(Unit.FromMillimeter(size_col))
                '3
                tableArtikli.AddColumn(Unit.FromMillimeter(size_col)).Format.Alignment = ParagraphAlignment.Center
                '4
                tableArtikli.AddColumn(Unit.FromMillimeter(size_col)).Format.Alignment = ParagraphAlignment.Right
                '5
                tableArtikli.AddColumn(Unit.FromMillimeter(size_col)).Format.Alignment = ParagraphAlignment.Right
                '6
                tableArtikli.AddColumn(Unit.FromMillimeter(size_col * 2.0)).Format.Alignment = ParagraphAlignment.Right

            End With

            Dim nizRowsArtikli() As DataRow

            ' Takes the item rows whose IDFakture equals this row's ID, ordered by rbr. With no
            ' matches, the table holds only the header and total rows.
            nizRowsArtikli = kPrintanje.TablicaArtikli.Select("IDFakture = " & oRowKopija.Item("ID").ToString, "rbr")

            'definicija kolone
            Dim _wCells As Integer = 0

            ' Header row. The six cells must stay in the same order as the six columns, and
            ' _wCells advances once per cell.
            Dim r As Row = tableArtikli.AddRow

            r.Format.Font = oFontManjiBold.Clone

            r.Cells(_wCells).AddParagraph("Naziv")
            _wCells += 1
            r.Cells(_wCells).AddParagraph(bTrenutniJezik.Sifra)
            _wCells += 1
            r.Cells(_wCells).AddParagraph(bTrenutniJezik.MjernaJedinica)
            _wCells += 1
            r.Cells(_wCells).AddParagraph(bTrenutniJezik.Kolicina)
            _wCells += 1
            r.Cells(_wCells).AddParagraph("Nab.cijena")
            _wCells += 1
            r.Cells(_wCells).AddParagraph(bTrenutniJezik.Iznos)


            ' Quantities, prices and amounts are formatted with two decimals using the current
            ' culture's separators. For example, a quantity of 3 prints as 3.00 or 3,00.
            For idx As Integer = 0 To nizRowsArtikli.Length - 1
                _wCells = 0
                Dim rArtikl As Row = tableArtikli.AddRow
                rArtikl.HeightRule = RowHeightRule.Auto

                rArtikl.Cells(_wCells).AddParagraph(nizRowsArtikli(idx).Item("Naziv").ToString)
                _wCells += 1
                rArtikl.Cells(_wCells).AddParagraph(nizRowsArtikli(idx).Item("Sifra").ToString)
                _wCells += 1
                rArtikl.Cells(_wCells).AddParagraph(nizRowsArtikli(idx).Item("Mjera").ToString)
                _wCells += 1
                rArtikl.Cells(_wCells).AddParagraph(FormatNumber(nizRowsArtikli(idx).Item("Kolicina"), 2))
                _wCells += 1
                rArtikl.Cells(_wCells).AddParagraph(FormatNumber(nizRowsArtikli(idx).Item("Cijena"), 2))
                _wCells += 1
                rArtikl.Cells(_wCells).AddParagraph(FormatNumber(nizRowsArtikli(idx).Item("Iznos"), 2))

            Next


            ' The total row puts the formatted amount in the last column (index 5). MergeRight of
            ' Count - 2 = 4 spans cell 0 across columns 0 to 4, so the right-aligned label ends
            ' next to the total.
            Dim rUkupno As Row = tableArtikli.AddRow()


            Dim _cellsIznosi As Integer = tableArtikli.Columns.Count - 1


            p = rUkupno.Cells(_cellsIznosi).AddParagraph(FormatirajIznosValuta(oRowKopija.Item("Iznos"), 2, CDate(oRowKopija.Item("Datum"))))

            p.Format.Font = oFontManjiBold.Clone
            rUkupno.Cells(0).MergeRight = tableArtikli.Columns.Count - 2

            p = rUkupno.Cells(0).AddParagraph(bTrenutniJezik.IznosUkupno)
            p.Format.Font = oFontManjiBold.Clone
            p.Format.Alignment = ParagraphAlignment.Right

            ' Border widths are half the template value in points; a width of 2 gives 1 pt. This
            ' one draws the top edge of the header row across all columns.
            If bPredlozakFaktura.FakturaGraniceTop Then
                tableArtikli.SetEdge(0, 0, tableArtikli.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaVrhSirina / 2)), New Color(bPredlozakFaktura.IspisFakturaBojaVrh.A, bPredlozakFaktura.IspisFakturaBojaVrh.R, bPredlozakFaktura.IspisFakturaBojaVrh.G, bPredlozakFaktura.IspisFakturaBojaVrh.B))

            End If

            ' The top edge of row 1 is the line between the header and the first item, or the
            ' total row when there are no items.
            If bPredlozakFaktura.FakturaGraniceGore Then
                tableArtikli.SetEdge(0, 1, tableArtikli.Columns.Count, 1, Edge.Top, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaGornjaSirina / 2)), New Color(bPredlozakFaktura.FakturaBojaGore.A, bPredlozakFaktura.FakturaBojaGore.R, bPredlozakFaktura.FakturaBojaGore.G, bPredlozakFaktura.FakturaBojaGore.B))

            End If
            ' Rows.Count - 2 is the last row before the total. With 3 items there are 5 rows, so
            ' row 3 gets the bottom edge that separates the items from the total.
            If bPredlozakFaktura.FakturaGraniceDole Then
                tableArtikli.SetEdge(0, tableArtikli.Rows.Count - 2, tableArtikli.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaDonjaSirina / 2)), New Color(bPredlozakFaktura.IspisFakturaBojaDole.A, bPredlozakFaktura.IspisFakturaBojaDole.R, bPredlozakFaktura.IspisFakturaBojaDole.G, bPredlozakFaktura.IspisFakturaBojaDole.B))

            End If

            ' The side edges cover Rows.Count - 1 rows, which is every row except the total row.
            If bPredlozakFaktura.FakturaGraniceRubovi Then
                tableArtikli.SetEdge(0, 0, 1, tableArtikli.Rows.Count - 1, Edge.Left, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaRuboviSirina / 2)), New Color(bPredlozakFaktura.IspisFakturaBojaRubovi.A, bPredlozakFaktura.IspisFakturaBojaRubovi.R, bPredlozakFaktura.IspisFakturaBojaRubovi.G, bPredlozakFaktura.IspisFakturaBojaRubovi.B))

                tableArtikli.SetEdge(tableArtikli.Columns.Count - 1, 0, 1, tableArtikli.Rows.Count - 1, Edge.Right, BorderStyle.Single, Unit.FromPoint(CDbl(bPredlozakFaktura.FakturaRuboviSirina / 2)), New Color(bPredlozakFaktura.IspisFakturaBojaRubovi.A, bPredlozakFaktura.IspisFakturaBojaRubovi.R, bPredlozakFaktura.IspisFakturaBojaRubovi.G, bPredlozakFaktura.IspisFakturaBojaRubovi.B))

            End If

            ' An empty paragraph gives space and a line for the line-relative signature frame to
            ' anchor to.
            section.AddParagraph()


            ' The director's signature is added only when the template asks for it and the text is
            ' not empty. It is half the line width and sits at the right margin, level with the
            ' current line.
            If bPredlozakFaktura.FakturaPotpisDirektora AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                oTextFrame = section.AddTextFrame()

                p = oTextFrame.AddParagraph(bOpcijeTvrtka.PotpisDirektor)

                oTextFrame.RelativeVertical = RelativeVertical.Line
                oTextFrame.RelativeHorizontal = RelativeHorizontal.Margin

                p.Format.Font = oFontManji.Clone
                p.Format.Alignment = ParagraphAlignment.Center

                oTextFrame.Top = Shapes.ShapePosition.Top
                oTextFrame.Left = ShapePosition.Right
                oTextFrame.Width = Unit.FromMillimeter(ipw / 2)
            End If


            ' Another spacer line anchors the two handover frames, which are both placed at the
            ' top of this line.
            section.AddParagraph()

            ' The "handed over" frame takes the left half. WrapStyle.Through keeps it from pushing
            ' the right-hand frame down, so the two sit side by side.
            oTextFrame = section.AddTextFrame()
            oTextFrame.RelativeVertical = RelativeVertical.Line
            oTextFrame.RelativeHorizontal = RelativeHorizontal.Margin

            oTextFrame.Top = Shapes.ShapePosition.Top
            oTextFrame.Left = ShapePosition.Left
            oTextFrame.WrapFormat.Style = WrapStyle.Through
            oTextFrame.Width = Unit.FromMillimeter(ipw / 2)

            p = oTextFrame.AddParagraph("Robu predao :")

            p.AddLineBreak()
            p.AddLineBreak()
            p.AddText("_______________________________")


            ' The "received" frame mirrors the left one in the right half of the line.
            oTextFrame = section.AddTextFrame()
            oTextFrame.RelativeVertical = RelativeVertical.Line
            oTextFrame.RelativeHorizontal = RelativeHorizontal.Margin
            oTextFrame.Top = Shapes.ShapePosition.Top
            oTextFrame.Left = ShapePosition.Right
            oTextFrame.WrapFormat.Style = WrapStyle.Through
            oTextFrame.Width = Unit.FromMillimeter(ipw / 2)

            p = oTextFrame.AddParagraph(String.Concat("Robu preuzeo :", vbNewLine, vbNewLine, "_______________________________"))


            'Footer
            p = section.Footers.Primary.AddParagraph(DajFooterStringFaktura())
            ' The primary footer repeats on every page of this section, centred in the footer
            ' font.
            p.Format.Borders.Top.Color = oFontFooter.Color
            p.Format.Alignment = ParagraphAlignment.Center
            p.Format.Font = oFontFooter.Clone

        Next


        Try
            ' Any existing file is deleted first, so the renderer always writes a new file.
            If File.Exists(_filename) Then File.Delete(_filename)

            If file_format = 0 Then
                'Render the document
                Dim PDFrenderer As New PdfDocumentRenderer(True)
                PDFrenderer.Document = doc
                PDFrenderer.RenderDocument()

                'Save the document to disk
                PDFrenderer.Save(_filename)
            Else
                ' Any file_format other than 0 produces RTF.
                Dim RtfRend As New RtfDocumentRenderer
                RtfRend.Render(doc, _filename, Nothing)

            End If

            'Start the view 
            If pokreni Then OtvoriDatoteku(_filename)

            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

End Class
