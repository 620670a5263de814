' Builds a report of the purchase value of sold goods and saves it as a PDF or RTF file. The page
' orientation and size come from the printer settings. The fonts come from the invoice template
' and the operator options. The item rows are shown either as one table per document or as a
' single table for all documents. Each table ends with a total row, which is summed in the
' class-level accumulator decUkupnoNabava. Rendering runs last, inside a Try, so a failure to
' delete, render or open the file shows a message and returns False.
Imports System.IO
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True once the file is written and opened. _TablicaDokumenti is read only when
    ''' _Razvrstaj is set. _TablicaArtikli must provide the columns IDDokument, Sifra, Naziv,
    ''' Cijena, Kolicina and Ukupno. Exceptions raised while the content is built, before the Try
    ''' block, reach the caller instead of the message box.
    ''' </summary>
    Public Function ExportNabavaPoRacunima(ByVal _filename As String, ByVal file_format As Integer, ByVal _TablicaDokumenti As DataTable, ByVal _TablicaArtikli As DataTable,
                                  ByVal _VrstaDokumenta As Integer, ByVal _UkljuciPorez As Boolean, ByVal _Razvrstaj As Boolean, ByVal _DatumOd As Date, ByVal _DatumDo As Date,
                                  ByVal _Sustav As Integer, ByVal _PostavkePrintera As Printing.PrinterSettings) As Boolean

        Dim Dokument As New MigraDoc.DocumentObjectModel.Document
        ' Author is set again below, so the later assignment is the one that stays.
        Dokument.Info.Author = "inFarkturiranje"
        Dokument.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.product.example"
        ' The orientation follows the printer's default page settings, so the exported file
        ' matches what would be printed.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            Dokument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            Dokument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        ' Maps the printer paper kind to the closest MigraDoc page format. The kinds with empty
        ' cases, and any kind not listed, leave the format the document already has.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Printing.PaperKind.A4, Printing.PaperKind.A4Small, Printing.PaperKind.A4Extra, Printing.PaperKind.A4Transverse, Printing.PaperKind.A4Plus, Printing.PaperKind.A4Rotated
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4
            Case Printing.PaperKind.A2
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2
            Case Printing.PaperKind.A3, Printing.PaperKind.A3Extra, Printing.PaperKind.A3Transverse, Printing.PaperKind.A3ExtraTransverse, Printing.PaperKind.A3Rotated
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3
            Case Printing.PaperKind.A5, Printing.PaperKind.A5Transverse, Printing.PaperKind.A5Extra, Printing.PaperKind.A5Rotated
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5
            Case Printing.PaperKind.A6, Printing.PaperKind.A6Rotated
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6
            Case Printing.PaperKind.B5, Printing.PaperKind.B5Envelope, Printing.PaperKind.B5Transverse, Printing.PaperKind.B5Extra, Printing.PaperKind.B5JisRotated
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5    ''SAMO ZA RTF
            Case Printing.PaperKind.Ledger
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger
            Case Printing.PaperKind.Legal, Printing.PaperKind.LegalExtra
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal
            Case Printing.PaperKind.Letter, Printing.PaperKind.LetterSmall, Printing.PaperKind.LetterExtra, Printing.PaperKind.LetterTransverse, Printing.PaperKind.LetterExtraTransverse, Printing.PaperKind.LetterPlus, Printing.PaperKind.LetterRotated
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter
            Case Printing.PaperKind.Standard11x17
                Dokument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.P11x17
            Case Printing.PaperKind.Tabloid
            Case Printing.PaperKind.Statement
            Case Printing.PaperKind.Executive
            Case Printing.PaperKind.B4
            Case Printing.PaperKind.Folio
            Case Printing.PaperKind.Quarto
            Case Printing.PaperKind.Standard10x14
            Case Printing.PaperKind.TabloidExtra
            Case Printing.PaperKind.APlus
            Case Printing.PaperKind.BPlus
            Case Printing.PaperKind.JapaneseDoublePostcard
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber2
            Case Printing.PaperKind.JapaneseEnvelopeKakuNumber3
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber3
            Case Printing.PaperKind.JapaneseEnvelopeChouNumber4
            Case Printing.PaperKind.B4JisRotated
            Case Printing.PaperKind.JapanesePostcardRotated
            Case Printing.PaperKind.JapaneseDoublePostcardRotated
        End Select

        Dim velicinaWIDTH As Unit
        Dim velicinaHEIGHT As Unit
        ' GetPageSize returns the size of the chosen format. It is written back explicitly so that
        ' PageWidth and PageHeight match the PageFormat set above.
        PageSetup.GetPageSize(Dokument.DefaultPageSetup.PageFormat, velicinaWIDTH, velicinaHEIGHT)
        Dokument.DefaultPageSetup.PageHeight = velicinaHEIGHT
        Dokument.DefaultPageSetup.PageWidth = velicinaWIDTH

        ' The invoice template font carries the template's header colour; it is later used to
        ' measure the page header.
        Dim StandardFont As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        StandardFont.Bold = bPredlozakFaktura.FakturaFontV.Bold
        StandardFont.Underline = bPredlozakFaktura.FakturaFontV.Underline
        StandardFont.Italic = bPredlozakFaktura.FakturaFontV.Italic
        StandardFont.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        ' This is the report body font, forced to black whatever the operator's font colour is.
        Dim ReportFont As New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        ReportFont.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        ReportFont.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        ReportFont.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        ReportFont.Color = Colors.Black

        ' Bold here follows the operator option, so this font is not necessarily bold. It is used
        ' for the column headings and every item row.
        Dim ReportFontBold As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size) ' ** zadnji red
        ReportFontBold.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        ReportFontBold.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        ReportFontBold.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        ReportFontBold.Color = Colors.Black

        ' The total row uses this font, which is always bold and otherwise matches ReportFontBold.
        Dim _FontUkupno As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size) ' ** ukupno
        _FontUkupno.Bold = True
        _FontUkupno.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        _FontUkupno.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        _FontUkupno.Color = Colors.Black

        ' This font is used only to pass to DefinirajStilove, together with the template's footer
        ' colour.
        Dim StandardFonBozicno As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size) ' ** red naznake
        StandardFonBozicno.Bold = bPredlozakFaktura.FakturaFontF.Bold
        StandardFonBozicno.Underline = bPredlozakFaktura.FakturaFontF.Underline
        StandardFonBozicno.Italic = bPredlozakFaktura.FakturaFontF.Italic
        StandardFonBozicno.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)


        ' Runs before any section is added, so every paragraph and table created below is added
        ' after it.
        DefinirajStilove(Dokument, _PostavkePrintera, StandardFont, ReportFontBold, StandardFonBozicno)

        ' sirinaMM is the usable width in millimetres. For example, portrait A4 is 210 mm wide,
        ' and with 20 mm margins on each side it leaves 170 mm.
        Dim sirinaMM As Double
        ' In landscape the page height from GetPageSize becomes the span across the page, so the
        ' left and right margins are taken from the height instead of from the width.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            ' ** tijelo TABLE
            sirinaMM = velicinaHEIGHT.Millimeter - (Dokument.DefaultPageSetup.RightMargin.Millimeter + Dokument.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            sirinaMM = velicinaWIDTH.Millimeter - (Dokument.DefaultPageSetup.RightMargin.Millimeter + Dokument.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        Dokument.Info.Title = "Nabavna vrijednost prodane robe"
        Dokument.Info.Subject = "Nabavna vrijednost prodane robe"
        Dokument.Info.Author = "inFarkturiranje"
        Dim tekst01 As String

        Dim headerMjere As New TextMeasurement(ReportFontBold)
        Dim celija As Cell
        Dim redak As Row

        ' One sixth of the usable width. The five columns take 1, 2, 1, 1 and 1 sixths, which adds
        ' up to exactly the full width. With 170 mm, Naziv is about 56.7 mm and each other column
        ' is about 28.3 mm.
        Dim podrucjeNaziv As Double = (sirinaMM / 2) / 3
        ' The measurement object is created with ReportFontBold but then switched to a copy of the
        ' template font, so FakturaHeader measures with the template font.
        headerMjere.Font = StandardFont.Clone
        Dim tabla As MigraDoc.DocumentObjectModel.Tables.Table

        Dim odlomak As Paragraph
        Dim _pocetakSifra As Integer

        ' ************** INICIJALZIACIJA SEKCIJE *************
        Dim sekcija As MigraDoc.DocumentObjectModel.Section = Dokument.AddSection
        ' ************** HEADER *************
        Dim _margina_top As Double = FakturaHeader(sekcija, headerMjere, sirinaMM) '*** vraca napunjenost stranice

        ' The millimetre value returned by FakturaHeader becomes the section's top margin, so the
        ' body starts below the header content.
        sekcija.PageSetup.TopMargin = Unit.FromMillimeter(_margina_top)

        ' ** konkretan dokument
        Dim rowTabla As DataRow
        ' rowArtikl holds the item row currently being written in either branch.
        Dim rowArtikl As DataRow

        ' With sorting on, every document row produces its own title block and table, all added to
        ' the same section one after another.
        If _Razvrstaj Then

            For i As Integer = 0 To _TablicaDokumenti.Rows.Count - 1

                ' The accumulator is reset for each document, so each total covers only that
                ' document's items.
                decUkupnoNabava = 0

                rowTabla = _TablicaDokumenti.Rows(i)

                ' ****** NASLOV STRANICE
                tekst01 = "Nabavna vrijednost prodane robe po "
                ' _VrstaDokumenta 0 uses invoice wording; any other value uses delivery-note
                ' wording.
                If _VrstaDokumenta = 0 Then
                    tekst01 = tekst01 & "računu br."
                Else
                    tekst01 = tekst01 & "otpremnici br."
                End If
                odlomak = sekcija.AddParagraph(tekst01)
                With odlomak
                    ' The 2 cm of space before the title separates consecutive documents.
                    ' KeepWithNext keeps the title on the same page as what follows it.
                    .Format.SpaceBefore = Unit.FromCentimeter(2)
                    .Format.Font = ReportFont.Clone
                    .Format.Font.Color = Colors.Black
                    .Format.Font.Bold = True
                    .Format.KeepWithNext = True
                End With
                tekst01 = String.Empty
                ' A non-empty BrojFiskalizacija is used as it stands. Otherwise, invoices
                ' (_VrstaDokumenta 0) use the wholesale settings when _Sustav is 0 and the retail
                ' settings when it is not. With fiscal numbering on, the number is
                ' Broj/premises/device. In every other case it is Broj padded by "00#" plus the
                ' four-digit year of Datum, so Broj 7 gives "007/" followed by the year, while
                ' 1234 stays "1234".
                If rowTabla("BrojFiskalizacija").ToString.Length > 0 Then
                    tekst01 = tekst01 & rowTabla("BrojFiskalizacija").ToString
                ElseIf _VrstaDokumenta = 0 Then
                    If _Sustav = 0 Then
                        If bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            tekst01 = tekst01 & rowTabla("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja
                        Else
                            tekst01 = tekst01 & Format(rowTabla("Broj"), "00#") & "/" & Format(rowTabla("Datum"), "yyyy")
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            tekst01 = tekst01 & rowTabla("Broj").ToString & "/" & bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja & "/" & bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja
                        Else
                            tekst01 = tekst01 & Format(rowTabla("Broj"), "00#") & "/" & Format(rowTabla("Datum"), "yyyy")
                        End If
                    End If
                Else
                    tekst01 = tekst01 & Format(rowTabla("Broj"), "00#") & "/" & Format(rowTabla("Datum"), "yyyy")
                End If
                ' The number is appended to the title paragraph as formatted text, and the font
                ' applied next overrides whatever the "Heading" style gives it.
                Dim formatirano As FormattedText = odlomak.AddFormattedText(tekst01, "Heading")
                formatirano.Font = ReportFont.Clone
                formatirano.Font.Color = Colors.Black
                formatirano.Font.Bold = True
                ' ****** PODACI NA VRHU NAKON NASLOVA STRANICE
                tekst01 = String.Empty
                ' Each added line starts with a newline, so the date and the optional customer
                ' name appear below the title inside the same paragraph.
                tekst01 = tekst01 & vbNewLine & "Datum izrade : " & Format(rowTabla("Datum"), "dd.MM.yyyy")
                If rowTabla("Kupac").ToString.Length > 0 Then
                    tekst01 = tekst01 & vbNewLine & "Kupac : " & rowTabla("Kupac").ToString
                End If

                odlomak.AddText(tekst01)
                ' *** nakon punjena header, pocetak TABLE
                ' ****************************************************************************************************
                ' ********************* TABLE IZVJESTAJ **************************************************************
                ' ****************************************************************************************************

                ' ********* ODREDJIVANJE SADRZJAJA PO DOKUMENTU *****************
                Dim redoviArtikli As DataRow() = _TablicaArtikli.Select("IDDokument = " & rowTabla("ID").ToString, "Naziv")
                ' ****************************************************************************************************
                tabla = sekcija.AddTable
                ' The item rows chosen just above match IDDokument to this document's ID, inserted
                ' unquoted into the filter, and are sorted by Naziv. A document with no items
                ' still gets its heading row and a zero total.
                tabla.Style = "Table"
                ' KeepTogether asks the renderer not to split this document's table across pages.
                tabla.Format.KeepTogether = True ' *** ako je aktiviano node instrukciju
                Dim _kolone As Columns = tabla.Columns
                ' ** kljuc
                tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv))
                ' The Naziv column gets the double share of the width; see the width calculation
                ' above.
                tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv * 2))
                ' Right alignment is the default for the three numeric columns, and the heading
                ' cells override it with centring.
                tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv)).Format.Alignment = ParagraphAlignment.Right ' ** default format
                tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv)).Format.Alignment = ParagraphAlignment.Right
                tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv)).Format.Alignment = ParagraphAlignment.Right

                ' *** headers
                _pocetakSifra = 0
                ' The heading row is the first table row. _pocetakSifra walks the column indexes 0
                ' to 4 as each cell is filled.
                redak = tabla.AddRow
                redak.Format.Font = ReportFontBold.Clone
                redak.VerticalAlignment = VerticalAlignment.Center
                celija = redak.Cells(_pocetakSifra)
                odlomak = celija.AddParagraph("Šifra")
                odlomak.Format.Font.Bold = True
                celija.Borders.Left.Width = 1
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                odlomak = celija.AddParagraph("Naziv")
                odlomak.Format.Font.Bold = True
                celija.Borders.Left.Width = 1
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                ' The tax option changes only the heading text. The Cijena values are printed as
                ' the table supplies them.
                If _UkljuciPorez = True Then
                    odlomak = celija.AddParagraph("Nab.cij. + porez")
                Else
                    odlomak = celija.AddParagraph("Nabavna cijena")
                End If
                odlomak.Format.Font.Bold = True
                ' The heading is centred, overriding the column's default right alignment.
                odlomak.Format.Alignment = ParagraphAlignment.Center
                celija.Borders.Left.Width = 1
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                odlomak = celija.AddParagraph("Količina")
                odlomak.Format.Font.Bold = True
                odlomak.Format.Alignment = ParagraphAlignment.Center
                celija.Borders.Left.Width = 1
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                odlomak = celija.AddParagraph("Ukupno")
                odlomak.Format.Font.Bold = True
                odlomak.Format.Alignment = ParagraphAlignment.Center
                celija.Borders.Left.Width = 1
                ' *** tijelo tabele
                For y As Integer = 0 To redoviArtikli.Length - 1
                    ' Price and total are printed with 2 decimals and quantity with 3, using
                    ' FormatNumber's regional settings.
                    rowArtikl = redoviArtikli(y)
                    _pocetakSifra = 0
                    redak = tabla.AddRow
                    redak.Format.Font = ReportFontBold.Clone
                    celija = redak.Cells(_pocetakSifra)
                    celija.AddParagraph(rowArtikl("Sifra").ToString)
                    _pocetakSifra = _pocetakSifra + 1
                    celija = redak.Cells(_pocetakSifra)
                    celija.AddParagraph(rowArtikl("Naziv").ToString)
                    _pocetakSifra = _pocetakSifra + 1
                    celija = redak.Cells(_pocetakSifra)
                    celija.AddParagraph(FormatNumber(rowArtikl("Cijena"), 2))
                    _pocetakSifra = _pocetakSifra + 1
                    celija = redak.Cells(_pocetakSifra)
                    celija.AddParagraph(FormatNumber(rowArtikl("Kolicina"), 3))
                    _pocetakSifra = _pocetakSifra + 1
                    celija = redak.Cells(_pocetakSifra)
                    celija.AddParagraph(FormatNumber(rowArtikl("Ukupno"), 2))
                    ' The total is summed from the raw Ukupno values, not from the rounded text. A
                    ' value that CDec cannot convert, such as DBNull, throws here, outside the Try
                    ' block.
                    decUkupnoNabava += CDec(rowArtikl("Ukupno"))
                Next y

                ' ** TOTAL
                redak = tabla.AddRow
                ' The total row is added after all the item rows, so it is always the table's last
                ' row.
                redak.Format.Font = _FontUkupno.Clone
                _pocetakSifra = 0
                celija = redak.Cells(_pocetakSifra)
                celija.AddParagraph("UKUPNO")
                ' MergeRight 3 makes cell 0 span columns 0 to 3, so the right-aligned label sits
                ' next to the value in column 4.
                redak.Cells(0).MergeRight = 3
                redak.Cells(0).Format.Alignment = ParagraphAlignment.Right
                _pocetakSifra = 4
                celija = redak.Cells(_pocetakSifra)
                odlomak = celija.AddParagraph(FormatNumber(decUkupnoNabava, 2))

                ' ****** FRAME
                tabla.SetEdge(0, 0, tabla.Columns.Count, tabla.Rows.Count, Edge.Box, BorderStyle.Single, 1)
                ' The calls are ordered so that later edges override earlier ones. First a 1-point
                ' outer box, then 0.5-point inner lines, then 1-point lines under the heading row
                ' and above the total row.
                tabla.SetEdge(0, 0, tabla.Columns.Count, tabla.Rows.Count, Edge.Interior, BorderStyle.Single, 0.5)
                tabla.SetEdge(0, 0, tabla.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)
                tabla.SetEdge(0, tabla.Rows.Count - 1, tabla.Columns.Count, 1, Edge.Top, BorderStyle.Single, 1)

            Next i

        Else
            ' ***** nema razvrstavanja
            ' ****** NASLOV STRANICE
            tekst01 = "Nabavna vrijednost prodane robe po "
            ' Without sorting, one title and one table cover every item row in _TablicaArtikli.
            If _VrstaDokumenta = 0 Then
                tekst01 = tekst01 & "računima"
            Else
                tekst01 = tekst01 & "otpremnicama"
            End If
            ' The period dates are only printed here. The rows are not filtered by them in this
            ' method.
            tekst01 = tekst01 & vbNewLine & "Za period od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy")
            ' This title gets no explicit font, so it keeps the section's default paragraph
            ' formatting.
            odlomak = sekcija.AddParagraph(tekst01)


            ' ****************************************************************************************************
            ' ********************* TABLE IZVJESTAJ **************************************************************
            ' ****************************************************************************************************

            ' ********* ODREDJIVANJE SADRZJAJA PO DOKUMENTU *****************
            Dim redoviArtikli As DataRow() = _TablicaArtikli.Select(String.Empty, "Naziv")

            ' ****************************************************************************************************
            tabla = sekcija.AddTable
            ' Select with an empty filter returns every row, sorted by Naziv. KeepTogether is not
            ' set, so this table may run across pages.
            tabla.Style = "Table"
            Dim _kolone As Columns = tabla.Columns
            ' ** kljuc
            tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv))
            ' The layout is the same five columns as the per-document table: 1, 2, 1, 1 and 1
            ' sixths of the width.
            tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv * 2))
            tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv)).Format.Alignment = ParagraphAlignment.Right ' ** default format
            tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv)).Format.Alignment = ParagraphAlignment.Right
            tabla.AddColumn(Unit.FromMillimeter(podrucjeNaziv)).Format.Alignment = ParagraphAlignment.Right

            ' *** headers
            _pocetakSifra = 0
            ' The heading row has the same structure and labels as in the per-document branch.
            redak = tabla.AddRow
            redak.Format.Font = ReportFontBold.Clone
            redak.VerticalAlignment = VerticalAlignment.Center
            celija = redak.Cells(_pocetakSifra)
            odlomak = celija.AddParagraph("Šifra")
            odlomak.Format.Font.Bold = True
            celija.Borders.Left.Width = 1
            _pocetakSifra = _pocetakSifra + 1
            celija = redak.Cells(_pocetakSifra)
            odlomak = celija.AddParagraph("Naziv")
            odlomak.Format.Font.Bold = True
            celija.Borders.Left.Width = 1
            _pocetakSifra = _pocetakSifra + 1
            celija = redak.Cells(_pocetakSifra)
            ' As above, the tax flag changes only the heading label.
            If _UkljuciPorez = True Then
                odlomak = celija.AddParagraph("Nab.cij. + porez")
            Else
                odlomak = celija.AddParagraph("Nabavna cijena")
            End If
            odlomak.Format.Font.Bold = True
            odlomak.Format.Alignment = ParagraphAlignment.Center
            celija.Borders.Left.Width = 1
            _pocetakSifra = _pocetakSifra + 1
            celija = redak.Cells(_pocetakSifra)
            odlomak = celija.AddParagraph("Količina")
            odlomak.Format.Font.Bold = True
            odlomak.Format.Alignment = ParagraphAlignment.Center
            celija.Borders.Left.Width = 1
            _pocetakSifra = _pocetakSifra + 1
            celija = redak.Cells(_pocetakSifra)
            odlomak = celija.AddParagraph("Ukupno")
            odlomak.Format.Font.Bold = True
            odlomak.Format.Alignment = ParagraphAlignment.Center
            celija.Borders.Left.Width = 1
            ' *** tijelo tabele
            decUkupnoNabava = 0
            ' The accumulator was reset once before this loop, so the total covers all the item
            ' rows together.
            For y As Integer = 0 To redoviArtikli.Length - 1
                rowArtikl = redoviArtikli(y)
                _pocetakSifra = 0
                redak = tabla.AddRow
                redak.Format.Font = ReportFontBold.Clone
                celija = redak.Cells(_pocetakSifra)
                celija.AddParagraph(rowArtikl("Sifra").ToString)
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                celija.AddParagraph(rowArtikl("Naziv").ToString)
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                celija.AddParagraph(FormatNumber(rowArtikl("Cijena"), 2))
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                celija.AddParagraph(FormatNumber(rowArtikl("Kolicina"), 3))
                _pocetakSifra = _pocetakSifra + 1
                celija = redak.Cells(_pocetakSifra)
                celija.AddParagraph(FormatNumber(rowArtikl("Ukupno"), 2))
                ' Ukupno is summed unrounded, and a value that cannot be converted throws before
                ' the Try block.
                decUkupnoNabava += CDec(rowArtikl("Ukupno"))
            Next y

            ' ** TOTAL
            redak = tabla.AddRow
            redak.Format.Font = _FontUkupno.Clone
            _pocetakSifra = 0
            celija = redak.Cells(_pocetakSifra)
            celija.AddParagraph("UKUPNO")
            ' The label cell spans columns 0 to 3, and the grand total goes into column 4.
            redak.Cells(0).MergeRight = 3
            redak.Cells(0).Format.Alignment = ParagraphAlignment.Right
            _pocetakSifra = 4
            celija = redak.Cells(_pocetakSifra)
            odlomak = celija.AddParagraph(FormatNumber(decUkupnoNabava, 2))

            ' ****** FRAME
            tabla.SetEdge(0, 0, tabla.Columns.Count, tabla.Rows.Count, Edge.Box, BorderStyle.Single, 1)
            ' The border order matches the per-document table: box, interior lines, then heavier
            ' lines under the headings and above the total.
            tabla.SetEdge(0, 0, tabla.Columns.Count, tabla.Rows.Count, Edge.Interior, BorderStyle.Single, 0.5)
            tabla.SetEdge(0, 0, tabla.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)
            tabla.SetEdge(0, tabla.Rows.Count - 1, tabla.Columns.Count, 1, Edge.Top, BorderStyle.Single, 1)

        End If
        ' **** KRAJ RAZVRTAVANJA
        Try

            ' An existing file is deleted first. If the file is locked, the exception is caught
            ' below and the method returns False.
            If File.Exists(_filename) = True Then File.Delete(_filename)

            ' file_format 0 produces PDF; any other value produces RTF.
            If file_format = 0 Then
                ' The True argument makes the PDF renderer use Unicode encoding, so characters
                ' such as Š and č in the labels display correctly.
                Dim pdfRenderer As New MigraDoc.Rendering.PdfDocumentRenderer(True)
                pdfRenderer.Document = Dokument
                pdfRenderer.RenderDocument()
                pdfRenderer.Save(_filename)
            Else
                Dim rtfRenderer As New RtfDocumentRenderer()
                ' A Nothing working directory is passed, so the RTF renderer resolves any relative
                ' paths itself.
                rtfRenderer.Render(Dokument, _filename, Nothing)
            End If
            ' The file is opened only after rendering and saving have succeeded, and any exception
            ' from opening it is also caught.
            OtvoriDatoteku(_filename)
            Return True

        Catch ex As Exception
            ' Errors are reported to the user with a message box instead of being thrown, and the
            ' False result tells the caller the export failed.
            MsgBox(ex.Message)
            Return False
        End Try

    End Function
End Class
