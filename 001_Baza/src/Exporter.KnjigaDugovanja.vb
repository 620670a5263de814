' Builds a debt ledger document with one section per partner row selected from kPrintanje.Tablica,
' renders it to PDF or RTF, and can open the result. Page orientation and size follow the given
' printer settings, fonts and colours follow the invoice template in bPredlozakFaktura, and each
' section's header and footer come from FakturaHeader and DajFooterStringFaktura. Each partner
' section holds an address block, a heading, optional text before and after the table with company
' and customer placeholders filled in, and a three-column table of invoices and their payments
' ending in totals. The running totals decIznosNabava and decIznosProdaja are not declared in the
' method, so they are reset for each partner before they accumulate.
Imports Baza.Tipovi

Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.Rendering

Partial Public Class Exporter : Implements IDisposable

  Public Function ExportKnjigaDugovanja(_filename As String,
                                    file_format As Integer,
                                    _PostavkePrintera As System.Drawing.Printing.PrinterSettings,
                                     kPrintanje As Printanje,
                                    Optional _pokreni As Boolean = True, Optional _Filter As String = "") As Boolean

    ' Document metadata is set here, and the title and subject are added once the line width is
    ' known. The document is built completely in memory before anything is written to _filename.
    Dim document As New Document
    document.Info.Author = "inFarkturiranje"
    document.Info.Comment = "inFarkturiranje 1.0" + vbNewLine + "http://www.example-software.example"
    ' Orientation is copied from the printer's default page settings. The same Landscape flag
    ' later decides which page dimension is used to compute the usable line width v.
    If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
      document.DefaultPageSetup.Orientation = Orientation.Landscape
    Else
      document.DefaultPageSetup.Orientation = Orientation.Portrait
    End If

    ' Maps the printer's paper kind onto a MigraDoc page format. Rotated, transverse, extra and
    ' small variants of a size all map to the same base format, so A4Rotated still yields A4.
    ' Orientation is handled separately above.
    Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
      Case System.Drawing.Printing.PaperKind.A4, System.Drawing.Printing.PaperKind.A4Extra, System.Drawing.Printing.PaperKind.A4Small, System.Drawing.Printing.PaperKind.A4Plus, System.Drawing.Printing.PaperKind.A4Rotated, System.Drawing.Printing.PaperKind.A4Transverse
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4
      Case System.Drawing.Printing.PaperKind.A2
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2
      Case System.Drawing.Printing.PaperKind.A3, System.Drawing.Printing.PaperKind.A3Extra, System.Drawing.Printing.PaperKind.A3Transverse, System.Drawing.Printing.PaperKind.A3Rotated, System.Drawing.Printing.PaperKind.A3ExtraTransverse
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3
      Case System.Drawing.Printing.PaperKind.A5, System.Drawing.Printing.PaperKind.A5Extra, System.Drawing.Printing.PaperKind.A5Rotated, System.Drawing.Printing.PaperKind.A5Transverse
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5
      Case System.Drawing.Printing.PaperKind.A6, System.Drawing.Printing.PaperKind.A6Rotated
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6
      Case System.Drawing.Printing.PaperKind.B5, System.Drawing.Printing.PaperKind.B5Envelope, System.Drawing.Printing.PaperKind.B5Extra, System.Drawing.Printing.PaperKind.B5JisRotated, System.Drawing.Printing.PaperKind.B5Transverse
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5
      Case System.Drawing.Printing.PaperKind.Ledger
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger
      Case System.Drawing.Printing.PaperKind.Legal, System.Drawing.Printing.PaperKind.LegalExtra
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal
      Case System.Drawing.Printing.PaperKind.Letter, System.Drawing.Printing.PaperKind.LetterExtra, System.Drawing.Printing.PaperKind.LetterExtraTransverse, System.Drawing.Printing.PaperKind.LetterPlus, System.Drawing.Printing.PaperKind.LetterRotated, System.Drawing.Printing.PaperKind.LetterSmall, System.Drawing.Printing.PaperKind.LetterTransverse
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter
      Case System.Drawing.Printing.PaperKind.Standard11x17
        document.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.P11x17
      Case System.Drawing.Printing.PaperKind.Tabloid
      Case System.Drawing.Printing.PaperKind.Statement
      Case System.Drawing.Printing.PaperKind.Executive
      Case System.Drawing.Printing.PaperKind.B4
      Case System.Drawing.Printing.PaperKind.Folio
      Case System.Drawing.Printing.PaperKind.Quarto
      Case System.Drawing.Printing.PaperKind.Standard10x14
      Case System.Drawing.Printing.PaperKind.TabloidExtra
      Case System.Drawing.Printing.PaperKind.APlus
      Case System.Drawing.Printing.PaperKind.BPlus
      Case System.Drawing.Printing.PaperKind.JapaneseDoublePostcard
      Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber2
      Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeKakuNumber3
      Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber3
      Case System.Drawing.Printing.PaperKind.JapaneseEnvelopeChouNumber4
      Case System.Drawing.Printing.PaperKind.B4JisRotated
      Case System.Drawing.Printing.PaperKind.JapanesePostcardRotated
      Case System.Drawing.Printing.PaperKind.JapaneseDoublePostcardRotated

    End Select
    ' GetPageSize fills bs and hs with the width and height of the chosen format. These values are
    ' set explicitly on the default page setup and are reused below to compute v.
    Dim bs As Unit, hs As Unit
    PageSetup.GetPageSize(document.DefaultPageSetup.PageFormat, bs, hs)
    document.DefaultPageSetup.PageHeight = hs
    document.DefaultPageSetup.PageWidth = bs
    ' _font7 is the header font, taken from FakturaFontV with the template's header colour. The
    ' template's boolean Underline becomes MigraDoc's Underline enum value 1 or 0.
    Dim _font7 As New Font(bPredlozakFaktura.FakturaFontV.Name, CType(bPredlozakFaktura.FakturaFontV.Size, Unit))
    _font7.Bold = bPredlozakFaktura.FakturaFontV.Bold
    _font7.Underline = CType(If(bPredlozakFaktura.FakturaFontV.Underline = True, 1, 0), Underline)
    _font7.Italic = bPredlozakFaktura.FakturaFontV.Italic
    _font7.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

    ' _font7t has the same face, size and style as _font7 but is always black. It is used for the
    ' address block and the heading in the body.
    Dim _font7t As New Font(bPredlozakFaktura.FakturaFontV.Name, CType(bPredlozakFaktura.FakturaFontV.Size, Unit))
    _font7t.Bold = bPredlozakFaktura.FakturaFontV.Bold
    _font7t.Underline = CType(If(bPredlozakFaktura.FakturaFontV.Underline = True, 1, 0), Underline)
    _font7t.Italic = bPredlozakFaktura.FakturaFontV.Italic
    _font7t.Color = Colors.Black

    Dim _font9 As New Font(bPredlozakFaktura.FakturaFontM.Name, CType(bPredlozakFaktura.FakturaFontM.Size, Unit))
    _font9.Bold = bPredlozakFaktura.FakturaFontM.Bold
    _font9.Underline = CType(If(bPredlozakFaktura.FakturaFontM.Underline = True, 1, 0), Underline)
    _font9.Italic = bPredlozakFaktura.FakturaFontM.Italic
    _font9.Color = Colors.Black

    ' _font9s is the body font FakturaFontM with bold forced on, whatever the template says. It is
    ' used for the three total rows.
    Dim _font9s As New Font(bPredlozakFaktura.FakturaFontM.Name, CType(bPredlozakFaktura.FakturaFontM.Size, Unit))
    _font9s.Bold = True
    _font9s.Underline = CType(If(bPredlozakFaktura.FakturaFontM.Underline = True, 1, 0), Underline)
    _font9s.Italic = bPredlozakFaktura.FakturaFontM.Italic
    _font9s.Color = Colors.Black

    ' _font6 is the footer font, coloured with the template's footer colour. Its colour is also
    ' reused for the footer's top border.
    Dim _font6 As New Font(bPredlozakFaktura.FakturaFontF.Name, CType(bPredlozakFaktura.FakturaFontF.Size, Unit))
    _font6.Bold = bPredlozakFaktura.FakturaFontF.Bold
    _font6.Underline = CType(If(bPredlozakFaktura.FakturaFontF.Underline = True, 1, 0), Underline)
    _font6.Italic = bPredlozakFaktura.FakturaFontF.Italic
    _font6.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)


    ' Styles are defined before any section or table is added, so the "Heading1" and "Table" style
    ' names used below must exist by the time paragraphs reference them.
    DefinirajStilove(document, _PostavkePrintera, _font7, _font9, _font6)
    Dim v As Double = 0

    ' v is the usable line width in mm. In landscape the page's long side runs across, so the
    ' height minus the left and right margins is used. In portrait it is the width minus the side
    ' margins. For example, 210 − (25 + 25) = 160.
    If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
      v = hs.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
    Else
      v = bs.Millimeter - (document.DefaultPageSetup.RightMargin.Millimeter + document.DefaultPageSetup.LeftMargin.Millimeter)
    End If

    document.Info.Title = "Knjiga dugovanja"
    document.Info.Subject = "Knjiga dugovanja"
    document.Info.Author = "inFarkturiranje"

    ' Measures text in the body font so that the date column is sized to the row content and not
    ' to the header font.
    Dim _mjerac As New TextMeasurement(_font9)
    Dim sirina_naziv As Double = 0.0, sirina_racun As Double, sirina_iznos As Double, sirina_artikl As Double
    ' The date column width is the measured width of today's date in dd.MM.yy form plus two extra
    ' characters as padding. Every date cell uses that same eight-character pattern, so the width
    ' holds for all invoice rows.
    sirina_racun = _mjerac.MeasureString(String.Format("{0}AA", Format(Now, "dd.MM.yy")), UnitType.Millimeter).Width
    sirina_naziv = 0.0
    ' The remaining width is split 3:2 between the description and amount columns. For example,
    ' with v = 160 mm and a date width of 20 mm, ostatak is 140, the description gets 84 and the
    ' amount gets 56.
    Dim ostatak As Double = (v - sirina_racun)
    sirina_artikl = (ostatak / 5.0) * 3.0
    sirina_iznos = (ostatak / 5.0) * 2.0

    _mjerac.Font = _font7.Clone

    Dim _RedKnjige As System.Data.DataRow

    ' Each selected row is one partner, and its ID is later matched against IDPartner, IDRacun
    ' lookups and TablaPartneri. DataTable.Select with an empty filter returns every row, so the
    ' default _Filter exports all partners.
    Dim artikli() As DataRow = kPrintanje.Tablica.Select(_Filter)
    For kk As Integer = 0 To artikli.Length - 1

      ' The measurer is reset to the header font before each header is built, so every partner's
      ' header starts measuring with the same font.
      _mjerac.Font = _font7.Clone

      Dim sekcija As Section
      ' One section per partner, so MigraDoc starts each partner on a new page and gives it its
      ' own header and footer.
      sekcija = document.AddSection
      ' FakturaHeader draws the header into the section and returns a vertical position in
      ' millimetres. That position becomes the top margin so the body text starts below the
      ' header.
      Dim _adresa_y As Double = FakturaHeader(sekcija, _mjerac, v)
      sekcija.PageSetup.TopMargin = Unit.FromMillimeter(_adresa_y)

      _RedKnjige = artikli(kk)

      ' Totals must be zeroed here, because they live outside this loop and would otherwise carry
      ' over from the previous partner.
      decIznosNabava = 0
      decIznosProdaja = 0

      ' Builds the partner's address block line by line, skipping DBNull fields. The postcode is
      ' prefixed to the place, and the country is appended after a comma only when it is
      ' non-empty.
      Dim strDop As New System.Text.StringBuilder
      If Not IsDBNull(_RedKnjige("Naziv")) Then
        strDop.Append(_RedKnjige("Naziv").ToString)
      End If
      If bOpcijeTvrtka.PartnerIspisDodatno = True Then 'dodana varijanta ispisa
        ' Only checked when the company option to print the additional name is on, so the Dodatno
        ' column is read only in that case.
        If Not _RedKnjige("Dodatno").Equals(System.DBNull.Value) Then
          strDop.Append(vbNewLine & _RedKnjige("Dodatno").ToString) 'dodatni naziv
        End If
      End If
      If Not IsDBNull(_RedKnjige("Adresa")) Then
        strDop.Append(vbNewLine)
        strDop.Append(_RedKnjige("Adresa").ToString)
      End If
      If Not IsDBNull(_RedKnjige("Mjesto")) Then
        strDop.Append(vbNewLine)

        If Not IsDBNull(_RedKnjige("Posta")) Then
          If _RedKnjige("Posta").ToString.Length > 0 Then
            strDop.Append(String.Format("{0} ", _RedKnjige("Posta").ToString))
          End If
        End If
        strDop.Append(_RedKnjige("Mjesto").ToString)

        If Not IsDBNull(_RedKnjige("Drzava")) Then
          If _RedKnjige("Drzava").ToString.Length > 0 Then
            strDop.Append(String.Format(", {0}", _RedKnjige("Drzava").ToString))
          End If
        End If
      End If

      ' When PartnerIspisMBOIB is 0, the MB line is used, and the line break is appended even if
      ' MB is empty. Any other value prints OIB, adding the line only when OIB has text.
      If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
        strDop.Append(vbNewLine)  'zadani ispis
        If Not IsDBNull(_RedKnjige("MB")) Then
          If _RedKnjige("MB").ToString.Length > 0 Then
            strDop.Append(String.Format("{0}{1}", bTrenutniJezik.MB, _RedKnjige("MB").ToString))
          End If
        End If
      Else 'OIB-ispis
        If Not IsDBNull(_RedKnjige("OIB")) Then
          If _RedKnjige("OIB").ToString.Length > 0 Then
            strDop.Append(vbNewLine)
            strDop.Append(String.Format("{0}{1}", bTrenutniJezik.OIB_TEXT, _RedKnjige("OIB").ToString))
          End If
        End If
      End If

      ' The address paragraph gets 1 cm of space above and below, which separates it from the
      ' header and from the heading.
      Dim _Paragraph As Paragraph = sekcija.AddParagraph(strDop.ToString)
      _Paragraph.Format.Font = _font7t.Clone
      _Paragraph.Format.SpaceBefore = Unit.FromCentimeter(1)
      _Paragraph.Format.SpaceAfter = Unit.FromCentimeter(1)
      ' An empty OpomenaNaslov falls back to a fixed heading followed by the partner's name. A
      ' non-empty one is printed as is for every partner.
      If Not bOpcijeTvrtka.OpomenaNaslov.Length > 0 Then
        _Paragraph = sekcija.AddParagraph("KNJIGA DUGOVANJA : " & _RedKnjige("Naziv").ToString)
      Else
        _Paragraph = sekcija.AddParagraph(bOpcijeTvrtka.OpomenaNaslov)
      End If
      _Paragraph.Style = "Heading1"
      _Paragraph.Format.SpaceAfter = Unit.FromCentimeter(1)
      ' A clone is assigned so that the colour and bold changes on the next lines act on this
      ' paragraph's own copy and not on the shared _font7t. KeepWithNext keeps the heading on the
      ' same page as what follows.
      _Paragraph.Format.Font = _font7t.Clone
      _Paragraph.Format.Font.Color = Colors.Black
      _Paragraph.Format.Font.Bold = True
      _Paragraph.Format.KeepWithNext = True
      _Paragraph.Format.Alignment = ParagraphAlignment.Center

      ' The text before the table is printed only when it is non-empty. Company placeholders are
      ' always replaced first, then customer placeholders are replaced from TablaPartneri.
      If bOpcijeTvrtka.OpomenaTekstPrije.ToString.Length > 0 Then
        Dim tekstic As String
        tekstic = bOpcijeTvrtka.OpomenaTekstPrije.Replace("<ZIRO>", bOpcijeTvrtka.Ziro)
        tekstic = tekstic.Replace("<BANKA>", bOpcijeTvrtka.Banka)
        tekstic = tekstic.Replace("<MATICNI>", bOpcijeTvrtka.MB)
        tekstic = tekstic.Replace("<NAZIV_TVRTKE>", bOpcijeTvrtka.NazivTvrtke)
        tekstic = tekstic.Replace("<ADRESA>", bOpcijeTvrtka.DajPunuAdresu)
        tekstic = tekstic.Replace("<WEB>", bOpcijeTvrtka.WEB)
        tekstic = tekstic.Replace("<EMAIL>", bOpcijeTvrtka.Mail)
        tekstic = tekstic.Replace("<FAX>", bOpcijeTvrtka.Fax)
        tekstic = tekstic.Replace("<TELEFON>", bOpcijeTvrtka.Telefon)
        tekstic = tekstic.Replace("<MOBITEL>", bOpcijeTvrtka.Mobitel)

        If tekstic.Contains("<KUPAC") = True Then
          ' Customer placeholders are filled only when exactly one partner row matches the ID.
          ' With zero or several matches, every <KUPAC_…> token stays in the text unchanged.
          Dim red_partnera() As DataRow = kGlavna.TablaPartneri.Select(String.Format("ID = {0}", _RedKnjige("ID").ToString))
          If red_partnera.Length = 1 Then
            If tekstic.Contains("<KUPAC_NAZIV>") Then
              tekstic = tekstic.Replace("<KUPAC_NAZIV>", red_partnera(0)("Naziv").ToString)
            Else
              tekstic = tekstic.Replace("<KUPAC_NAZIV>", String.Empty)
            End If
            If tekstic.Contains("<KUPAC_ADRESA>") Then
              If Not red_partnera(0)("Adresa").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_ADRESA>", red_partnera(0)("Adresa").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_ADRESA>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_SJEDISTE>") Then
              If Not red_partnera(0)("Sjediste").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_SJEDISTE>", red_partnera(0)("Sjediste").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_SJEDISTE>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_TELEFON>") Then
              If Not red_partnera(0)("Telefon").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_TELEFON>", red_partnera(0)("Telefon").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_TELEFON>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_FAX>") Then
              ' The <KUPAC_FAX> token is filled from the Telefon1 column. In every branch a DBNull
              ' field replaces its token with an empty string.
              If Not red_partnera(0)("Telefon1").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_FAX>", red_partnera(0)("Telefon1").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_FAX>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_MAIL>") Then
              If Not red_partnera(0)("Mail").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_MAIL>", red_partnera(0)("Mail").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_MAIL>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_ZIRO>") Then
              If Not red_partnera(0)("Ziro").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_ZIRO>", red_partnera(0)("Ziro").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_ZIRO>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_OIB>") Then
              If Not red_partnera(0)("OIB").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_OIB>", red_partnera(0)("OIB").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_OIB>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_MB>") Then
              If Not red_partnera(0)("MB").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_MB>", red_partnera(0)("MB").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_MB>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_KONTAKT>") Then
              If Not red_partnera(0)("Kontakt").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_KONTAKT>", red_partnera(0)("Kontakt").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_KONTAKT>", String.Empty)
              End If
            End If
          End If
        End If
        ' The filled text becomes a single paragraph with a small gap before the table.
        _Paragraph = sekcija.AddParagraph(tekstic)
        _Paragraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
      End If

      ' The three columns are date, description and amount, sized from the widths computed before
      ' the loop. They are added in that order, so cell indexes 0, 1 and 2 below refer to them.
      Dim _table As Table = sekcija.AddTable
      _table.Style = "Table"
      Dim _columns As Columns = _table.Columns
      _table.AddColumn(Unit.FromMillimeter(sirina_racun))
      _table.AddColumn(Unit.FromMillimeter(sirina_artikl))
      _table.AddColumn(Unit.FromMillimeter(sirina_iznos))

      Dim VPos As Integer = 0
      ' Header row in the body font. Each header cell gets a left border, and the table-wide edges
      ' are applied after all rows exist.
      Dim _Row As Tables.Row = _table.AddRow
      _Row.Format.Font = _font9.Clone
      _Row.VerticalAlignment = Tables.VerticalAlignment.Center
      Dim xCell As Cell = _Row.Cells(VPos)
      _Paragraph = xCell.AddParagraph("DATUM")
      _Paragraph.Format.Font.Bold = True
      xCell.Borders.Left.Width = 1

      VPos = 1
      xCell = _Row.Cells(VPos)
      _Paragraph = xCell.AddParagraph("RAČUN")
      _Paragraph.Format.Alignment = ParagraphAlignment.Center
      _Paragraph.Format.Font.Bold = True
      xCell.Borders.Left.Width = 1

      VPos = 2
      xCell = _Row.Cells(VPos)
      _Paragraph = xCell.AddParagraph("IZNOS")
      _Paragraph.Format.Font.Bold = True
      _Paragraph.Format.Alignment = ParagraphAlignment.Center
      xCell.Borders.Left.Width = 1

      ' The partner's invoices, oldest first. Each one adds a row and then one row per payment
      ' made against it.
      Dim Artikli_Racunu() As DataRow = kPrintanje.TablicaArtikli.Select(String.Format("IDPartner = {0}", _RedKnjige("ID").ToString), "Datum ASC")

      For j As Integer = 0 To Artikli_Racunu.Length - 1

        Dim _RedArtikla As System.Data.DataRow = Artikli_Racunu(j)

        Dim _ColoumnIndex As Integer
        _ColoumnIndex = 0

        Dim strOpis1 As String = String.Format("Račun br.{0}", _RedArtikla("Broj").ToString)
        ' A Sustav value above zero marks the invoice as retail in its description. CInt fails if
        ' the column is DBNull.
        If CInt(_RedArtikla("Sustav")) > 0 Then strOpis1 += " (maloprodaja)"

        _ColoumnIndex = 0
        _Row = _table.AddRow
        _Row.Cells(_ColoumnIndex).AddParagraph(Format(_RedArtikla("Datum"), "dd.MM.yy"))
        _ColoumnIndex = _ColoumnIndex + 1
        _Row.Cells(_ColoumnIndex).AddParagraph(strOpis1)
        _ColoumnIndex = _ColoumnIndex + 1
        _Paragraph = _Row.Cells(_ColoumnIndex).AddParagraph(FormatNumber(_RedArtikla("Sveukupno"), 2))
        _Paragraph.Format.Alignment = ParagraphAlignment.Right

        ' decIznosNabava sums invoice totals. It feeds both the first total row and the
        ' difference.
        decIznosNabava += CDec(_RedArtikla("Sveukupno"))

        ' Payments linked to this invoice by IDRacun, sorted by date. They are listed directly
        ' under the invoice row they belong to.
        Dim UplatePrijePredracuna() As DataRow = kPrintanje.TablicaArtikli1.Select(String.Format("IDRacun = {0}", _RedArtikla("ID").ToString), "Datum")

        If UplatePrijePredracuna.Length > 0 Then

          For up As Integer = 0 To UplatePrijePredracuna.Length - 1

            Dim _UplataPredracunu As System.Data.DataRow = UplatePrijePredracuna(up)

            ' A payment row leaves the date column empty and puts a right-aligned "UPLATA" label
            ' with a four-digit-year date in the description column.
            _Row = _table.AddRow
            _ColoumnIndex = 1
            _Paragraph = _Row.Cells(_ColoumnIndex).AddParagraph(String.Format("UPLATA {0}", Format(_UplataPredracunu("Datum"), "dd.MM.yyyy")))
            _Paragraph.Format.Alignment = ParagraphAlignment.Right
            _ColoumnIndex = _ColoumnIndex + 1
            ' The payment is shown as a negative amount so the rows read as reductions of the
            ' invoice. decIznosProdaja still adds the positive value, and that sum is printed as
            ' the payments total.
            _Paragraph = _Row.Cells(_ColoumnIndex).AddParagraph(FormatNumber(0 - CDec(_UplataPredracunu("Iznos")), 2))
            _Paragraph.Format.Alignment = ParagraphAlignment.Right
            decIznosProdaja += CDec(_UplataPredracunu("Iznos"))
          Next
        End If

        ' _Row is the last row added for this invoice, either the invoice row itself or its last
        ' payment. The bottom border therefore closes off each invoice together with its payments.
        _Row.Borders.Bottom.Visible = True 'sa ovim zaokruža priznanicu

      Next

      ' Three summary rows with bold labels in the description column and bold amounts in the
      ' amount column. Amounts are formatted by FormatirajIznosValuta with two decimals and
      ' today's date.
      For iz As Integer = 0 To 2
        _Row = _table.AddRow
        Select Case iz
          Case 0
            _Paragraph = _Row.Cells(1).AddParagraph("RAČUNI UKUPNO :")
          Case 1
            _Paragraph = _Row.Cells(1).AddParagraph("UPLATE UKUPNO :")
          Case 2
            _Paragraph = _Row.Cells(1).AddParagraph("RAZLIKA (DUGUJE) :")
        End Select
        _Paragraph.Format.Font = _font9s.Clone
        _Paragraph.Format.Alignment = ParagraphAlignment.Right
        Select Case iz
          Case 0
            _Paragraph = _Row.Cells(2).AddParagraph(FormatirajIznosValuta(decIznosNabava, 2, Now))
          Case 1
            _Paragraph = _Row.Cells(2).AddParagraph(FormatirajIznosValuta(decIznosProdaja, 2, Now))
          Case 2
            ' Difference is invoices minus payments. For example, invoices of 1000 and 500 with a
            ' payment of 600 give 1500 − 600 = 900, and overpayment yields a negative value.
            _Paragraph = _Row.Cells(2).AddParagraph(FormatirajIznosValuta(decIznosNabava - decIznosProdaja, 2, Now))
        End Select
        _Paragraph.Format.Font = _font9s.Clone
        _Paragraph.Format.Alignment = ParagraphAlignment.Right
      Next

      ' Edges are set after every row is added, so the box and vertical lines span the whole
      ' table. The box gets width 1 and the inner verticals 0.5.
      _table.SetEdge(0, 0, _table.Columns.Count, _table.Rows.Count, Edge.Box, BorderStyle.Single, 1)

      _table.SetEdge(0, 0, _table.Columns.Count, _table.Rows.Count, Edge.Vertical, BorderStyle.Single, 0.5)

      ' Only the first row, the column header, gets a heavier bottom line.
      _table.SetEdge(0, 0, _table.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)

      ' The text after the table uses the same placeholder replacement as the text before it, and
      ' it is printed only when non-empty.
      If bOpcijeTvrtka.OpomenaTekstPoslije.ToString.Length > 0 Then
        Dim tekstic As String
        tekstic = bOpcijeTvrtka.OpomenaTekstPoslije.Replace("<ZIRO>", bOpcijeTvrtka.Ziro)
        tekstic = tekstic.Replace("<BANKA>", bOpcijeTvrtka.Banka)
        tekstic = tekstic.Replace("<MATICNI>", bOpcijeTvrtka.MB)
        tekstic = tekstic.Replace("<NAZIV_TVRTKE>", bOpcijeTvrtka.NazivTvrtke)
        tekstic = tekstic.Replace("<ADRESA>", bOpcijeTvrtka.DajPunuAdresu)
        tekstic = tekstic.Replace("<WEB>", bOpcijeTvrtka.WEB)
        tekstic = tekstic.Replace("<EMAIL>", bOpcijeTvrtka.Mail)
        tekstic = tekstic.Replace("<FAX>", bOpcijeTvrtka.Fax)
        tekstic = tekstic.Replace("<TELEFON>", bOpcijeTvrtka.Telefon)
        tekstic = tekstic.Replace("<MOBITEL>", bOpcijeTvrtka.Mobitel)

        If tekstic.Contains("<KUPAC") = True Then
          Dim red_partnera() As DataRow = kGlavna.TablaPartneri.Select(String.Format("ID = {0}", _RedKnjige("ID").ToString))
          If red_partnera.Length = 1 Then
            If tekstic.Contains("<KUPAC_NAZIV>") Then
              tekstic = tekstic.Replace("<KUPAC_NAZIV>", red_partnera(0)("Naziv").ToString)
            Else
              tekstic = tekstic.Replace("<KUPAC_NAZIV>", String.Empty)
            End If
            If tekstic.Contains("<KUPAC_ADRESA>") Then
              If Not red_partnera(0)("Adresa").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_ADRESA>", red_partnera(0)("Adresa").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_ADRESA>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_SJEDISTE>") Then
              If Not red_partnera(0)("Sjediste").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_SJEDISTE>", red_partnera(0)("Sjediste").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_SJEDISTE>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_TELEFON>") Then
              If Not red_partnera(0)("Telefon").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_TELEFON>", red_partnera(0)("Telefon").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_TELEFON>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_FAX>") Then
              If Not red_partnera(0)("Telefon1").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_FAX>", red_partnera(0)("Telefon1").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_FAX>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_MAIL>") Then
              If Not red_partnera(0)("Mail").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_MAIL>", red_partnera(0)("Mail").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_MAIL>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_ZIRO>") Then
              If Not red_partnera(0)("Ziro").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_ZIRO>", red_partnera(0)("Ziro").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_ZIRO>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_OIB>") Then
              If Not red_partnera(0)("OIB").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_OIB>", red_partnera(0)("OIB").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_OIB>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_MB>") Then
              If Not red_partnera(0)("MB").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_MB>", red_partnera(0)("MB").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_MB>", String.Empty)
              End If
            End If
            If tekstic.Contains("<KUPAC_KONTAKT>") Then
              If Not red_partnera(0)("Kontakt").Equals(System.DBNull.Value) Then
                tekstic = tekstic.Replace("<KUPAC_KONTAKT>", red_partnera(0)("Kontakt").ToString)
              Else
                tekstic = tekstic.Replace("<KUPAC_KONTAKT>", String.Empty)
              End If
            End If
          End If
        End If
        ' The closing text is separated from the table by 0.25 cm of space above.
        _Paragraph = sekcija.AddParagraph(tekstic)
        _Paragraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)
      End If

      ' The signature text frame is added only when signing is enabled and the signature text is
      ' non-empty.
      If bOpcijeTvrtka.OpomenaPotpis = True AndAlso bOpcijeTvrtka.OpomenaTekstPotpis.Length > 0 Then
        Dim tf As TextFrame = sekcija.AddTextFrame()
        _Paragraph = tf.AddParagraph(bOpcijeTvrtka.OpomenaTekstPotpis)
        ' The frame is positioned vertically relative to the current paragraph and horizontally
        ' relative to the margins. Combined with the Center/Right positions below, this places it
        ' at the right side near the last content instead of at a fixed page position.
        tf.RelativeVertical = Shapes.RelativeVertical.Paragraph
        tf.RelativeHorizontal = Shapes.RelativeHorizontal.Margin
        _Paragraph.Format.Font = _font9.Clone
        _Paragraph.Format.Alignment = ParagraphAlignment.Center
        tf.Top = ShapePosition.Center
        tf.Left = ShapePosition.Right
        tf.WrapFormat.Style = Shapes.WrapStyle.None
        ' The frame takes half the usable line width. For example, v = 160 gives an 80 mm frame at
        ' the right margin, and WrapStyle.None lets body text ignore it.
        tf.Width = Unit.FromMillimeter(v / 2)
      End If

      Dim _footer As MigraDoc.DocumentObjectModel.Paragraph

      ' Each section gets its own primary footer, so the footer repeats on every page of every
      ' partner.
      _footer = sekcija.Footers.Primary.AddParagraph(DajFooterStringFaktura)
      _footer.Format.Borders.Top.Color = _font6.Color
      _footer.Format.Alignment = ParagraphAlignment.Center
      _footer.Format.Font = _font6.Clone
    Next

    ' Only file deletion, rendering and opening are inside the Try. Errors raised while building
    ' the document reach the caller instead of producing a False result.
    Try

      ' An existing file is deleted first. A locked file makes Delete throw, which is reported and
      ' returns False.
      If System.IO.File.Exists(_filename) = True Then
        System.IO.File.Delete(_filename)
      End If

      ' A file_format of 0 gives PDF, and any other value gives RTF.
      If file_format = 0 Then

        ' The PdfDocumentRenderer is created with Unicode output enabled so characters such as Č
        ' in the table headers render. RenderDocument must run before Save.
        Dim renderer As New PdfDocumentRenderer(True) With {
            .Document = document
        }
        renderer.RenderDocument()
        renderer.Save(_filename)
      Else
        Dim renderer As New RtfDocumentRenderer()
        renderer.Render(document, _filename, Nothing)
      End If

      ' Opening the file happens only after it was written successfully and only when _pokreni is
      ' True, which is the default.
      If _pokreni = True Then
        OtvoriDatoteku(_filename)
      End If

      Return True
    Catch ex As Exception
      MsgBox(ex.Message)
      Return False
    End Try
  End Function

End Class
