' Builds a printable list of every row in the services table as a six-column MigraDoc table, then
' writes it to the given path as PDF or RTF and opens the result. The paper format and orientation
' come from the printer settings. Column widths are worked out from the printable width and the
' measured width of sample text. Each service row is completed by looking up the names of its tax
' rate, unit and group by their IDs. The function returns True once the file is written and
' opened, or False after showing the error message.
Option Strict Off
Option Explicit On

Imports System.IO
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Styles
Imports System.Drawing.Printing
Imports System.Windows.Forms


Partial Public Class Exporter : Implements IDisposable

#Region "Eksport usluga"
  Public Function ExportUsluge(_filename As String, file_format As Integer, strSort As String, _PostavkePrintera As PrinterSettings) As Boolean

    Dim i As Integer
    Dim ipk As Integer

    Dim oDocument As New Document()
    oDocument.Info.Author = "inFarkturiranje"
    oDocument.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.software.example"

    If _PostavkePrintera.DefaultPageSettings.Landscape Then
      oDocument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
    Else
      oDocument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
    End If

    Dim fvelicina_A4_w As Unit
    Dim fvelicina_A4_h As Unit

    ' Paper kinds with an empty case, and any kind not listed, leave the page format as the
    ' document's default page setup already has it.
    Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
      Case PaperKind.A4, PaperKind.A4Extra, PaperKind.A4Plus, PaperKind.A4Rotated, _
        PaperKind.A4Small, PaperKind.A4Transverse
        oDocument.DefaultPageSetup.PageFormat = PageFormat.A4
      Case PaperKind.A2 : oDocument.DefaultPageSetup.PageFormat = PageFormat.A2
      Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3ExtraTransverse, _
        PaperKind.A3Rotated, PaperKind.A3Transverse
        oDocument.DefaultPageSetup.PageFormat = PageFormat.A3
      Case PaperKind.A5, PaperKind.A5Extra, PaperKind.A5Rotated, PaperKind.A5Transverse
        oDocument.DefaultPageSetup.PageFormat = PageFormat.A5
      Case PaperKind.A6, PaperKind.A6Rotated
        oDocument.DefaultPageSetup.PageFormat = PageFormat.A6
      Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Extra, PaperKind.B5JisRotated, PaperKind.B5Transverse
        oDocument.DefaultPageSetup.PageFormat = PageFormat.B5
      Case PaperKind.Ledger : oDocument.DefaultPageSetup.PageFormat = PageFormat.Ledger
      Case PaperKind.Legal, PaperKind.LegalExtra : oDocument.DefaultPageSetup.PageFormat = PageFormat.Legal
      Case PaperKind.Letter, PaperKind.LetterExtra, PaperKind.LetterExtraTransverse, _
        PaperKind.LetterPlus, PaperKind.LetterRotated, PaperKind.LetterSmall, PaperKind.LetterTransverse
        oDocument.DefaultPageSetup.PageFormat = PageFormat.Letter
      Case PaperKind.Standard11x17 : oDocument.DefaultPageSetup.PageFormat = PageFormat.P11x17

      Case PaperKind.Tabloid, PaperKind.Standard10x14

      Case PaperKind.B4, PaperKind.B4JisRotated

      Case PaperKind.APlus, PaperKind.BPlus

      Case PaperKind.Executive

      Case PaperKind.Folio

      Case PaperKind.JapaneseDoublePostcard, PaperKind.JapaneseDoublePostcardRotated, PaperKind.JapaneseEnvelopeChouNumber3, _
        PaperKind.JapaneseEnvelopeChouNumber4, PaperKind.JapaneseEnvelopeKakuNumber2, PaperKind.JapaneseEnvelopeKakuNumber3, PaperKind.JapanesePostcardRotated
        'u slučaju japanskih formata pustit da radi sa A4
      Case PaperKind.Quarto

      Case PaperKind.Statement

      Case PaperKind.TabloidExtra

    End Select

    ' Both sizes are set explicitly from the chosen format, and the width calculation below
    ' depends on them.
    PageSetup.GetPageSize(oDocument.DefaultPageSetup.PageFormat, fvelicina_A4_w, fvelicina_A4_h)

    oDocument.DefaultPageSetup.PageHeight = fvelicina_A4_h
    oDocument.DefaultPageSetup.PageWidth = fvelicina_A4_w

    Dim fontFakturaGlava As New MigraDoc.DocumentObjectModel.Font("Tahoma", 14)
    fontFakturaGlava.Bold = True

    ' The table font copies the name and size of bPredlozakFaktura.FakturaFontM but is always
    ' non-bold.
    Dim fontTabela As New MigraDoc.DocumentObjectModel.Font(Module1.bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
    fontTabela.Bold = False

    ' Styles are defined before any section or content is added to the document.
    DefinirajStiloveOstalo(oDocument, _PostavkePrintera, fontTabela)

    Dim fsirina_papira_mm As Double
    If _PostavkePrintera.DefaultPageSettings.Landscape Then
      ' In landscape the printable width is taken from the page height minus the left and right
      ' margins, because the size read above is used as the portrait size.
      fsirina_papira_mm = fvelicina_A4_h.Millimeter - (oDocument.DefaultPageSetup.RightMargin.Millimeter + oDocument.DefaultPageSetup.LeftMargin.Millimeter)
    Else
      fsirina_papira_mm = fvelicina_A4_w.Millimeter - (oDocument.DefaultPageSetup.RightMargin.Millimeter + oDocument.DefaultPageSetup.LeftMargin.Millimeter)
    End If

    'tekst za SAMO POPIS usluga----------------------------------------------------------

    oDocument.Info.Title = "Popis usluga"
    oDocument.Info.Subject = "Popis artikala"
    oDocument.Info.Author = "inFarkturiranje"

    Dim tmNaziv As New TextMeasurement(fontTabela)

    Dim fsirinaNaziv_mm As Double = 0
    ' The first column is as wide as a sample of 13 capital letters in the table font, so its
    ' width follows the font size.
    fsirinaNaziv_mm += tmNaziv.MeasureString("AAAAAAAAAAAAA", UnitType.Millimeter).Width

    ' Example: with a printable width of 180 mm and a 30 mm sample, the second column is 180/2 -
    ' 30 = 60 mm. The four remaining columns share 180 - 90 = 90 mm, giving 22.5 mm each, so all
    ' six columns add up to the printable width.
    Dim f_sirina_cijena_mm As Double = fsirina_papira_mm / 2 - fsirinaNaziv_mm

    Dim fsirinaPotrosnji_mm As Double = (fsirina_papira_mm - (fsirinaNaziv_mm + f_sirina_cijena_mm)) / 4

    Dim dsUsluge() As DataRow
    ' An empty filter selects every row, and strSort gives their order as a DataTable sort
    ' expression.
    dsUsluge = Module1.kGlavna.TablaUsluge.Select(String.Empty, strSort)

    ' Da i nova sekcija koja dodaje novu stranicu
    Dim oSection As Section = oDocument.AddSection()
    Dim para_nasl4 As Paragraph = oSection.AddParagraph("Popis usluga")
    para_nasl4.Format.Font = fontFakturaGlava.Clone
    para_nasl4.Format.Alignment = ParagraphAlignment.Center
    para_nasl4.Format.SpaceBefore = Unit.FromPoint(6)
    para_nasl4.Format.SpaceAfter = Unit.FromPoint(6)

    Dim table As Table = oSection.AddTable()
    Dim numCols = table.Columns

    ' Before you can add a row, you must define the columns
    table.AddColumn(Unit.FromMillimeter(fsirinaNaziv_mm))
    table.AddColumn(Unit.FromMillimeter(f_sirina_cijena_mm))
    table.AddColumn(Unit.FromMillimeter(fsirinaPotrosnji_mm)).Format.Alignment = ParagraphAlignment.Center
    table.AddColumn(Unit.FromMillimeter(fsirinaPotrosnji_mm)).Format.Alignment = ParagraphAlignment.Center
    table.AddColumn(Unit.FromMillimeter(fsirinaPotrosnji_mm)).Format.Alignment = ParagraphAlignment.Center
    table.AddColumn(Unit.FromMillimeter(fsirinaPotrosnji_mm)).Format.Alignment = ParagraphAlignment.Right

    ' Add a row.
    Dim row As Row = table.AddRow()
    ' Each row gets its own copy of the font rather than sharing one font object.
    row.Format.Font = fontTabela.Clone

    ipk = 0
    row.Cells(ipk).AddParagraph(bTrenutniJezik.Sifra)

    ipk += 1
    row.Cells(ipk).AddParagraph("Naziv")

    ipk += 1
    row.Cells(ipk).AddParagraph("Porezna tarifa")

    ipk += 1
    row.Cells(ipk).AddParagraph("Mjerna jedinica")

    ipk += 1
    row.Cells(ipk).AddParagraph("Grupa")

    ipk += 1
    row.Cells(ipk).AddParagraph(bTrenutniJezik.Cijena)

    ' Only the header row exists at this point, so this rule separates the header from the data.
    table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1.0)

    Dim grupa As String
    Dim mjera As String
    Dim porez As String

    ' With no services, the table holds only the header row and the outer box.
    For i = 0 To dsUsluge.Length - 1

      ipk = 0

      Try
        ' If no group has that ID, indexing the empty result throws and the cell is left blank. A
        ' null IDGrupa gives an invalid filter ("ID = "), which is handled the same way.
        grupa = Module1.kGlavna.TablaGrupe.Select("ID = " & dsUsluge(i).Item("IDGrupa").ToString)(0).Item("Naziv").ToString
      Catch ex As Exception
        grupa = String.Empty
      End Try

      Try
        mjera = Module1.kGlavna.TablaMjere.Select("ID = " & dsUsluge(i).Item("IDMjera").ToString)(0).Item("Naziv").ToString
      Catch ex As Exception
        mjera = String.Empty
      End Try

      Try
        porez = Module1.kGlavna.TablaPorezi.Select("ID = " & dsUsluge(i).Item("IDPorez").ToString)(0).Item("Naziv").ToString
      Catch ex As Exception
        porez = String.Empty
      End Try

      row = table.AddRow()
      row.Format.Font = fontTabela.Clone

      row.Cells(ipk).AddParagraph(dsUsluge(i).Item("Sifra").ToString)

      ipk += 1
      row.Cells(ipk).AddParagraph(dsUsluge(i).Item("Naziv").ToString)

      ipk += 1
      row.Cells(ipk).AddParagraph(porez)

      ipk += 1
      row.Cells(ipk).AddParagraph(mjera)

      ipk += 1
      row.Cells(ipk).AddParagraph(grupa)

      ipk += 1
      ' The price is shown with two decimals using regional number formatting, so 12.5 becomes
      ' "12.50".
      row.Cells(ipk).AddParagraph(FormatNumber(dsUsluge(i).Item("Cijena"), 2))

      row.Borders.Bottom.Visible = True

    Next

    ' The box is drawn after all rows are added, so it encloses the whole table.
    table.SetEdge(0, 0, table.Columns.Count, table.Rows.Count, Edge.Box, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1.0)

    Try

      ' If the existing file cannot be deleted, for example because it is open elsewhere, the
      ' exception is caught below and the function returns False.
      If File.Exists(_filename) Then
        File.Delete(_filename)
      End If

      ' Only 0 selects PDF; any other value produces RTF.
      If file_format = 0 Then
        '  en: create a renderer and prepare (=layout) the document
        '  hr: kreiraj renderer i pripremi dokument
        Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True)
        renderer.Document = oDocument
        renderer.RenderDocument()

        renderer.Save(_filename)
      Else
        Dim rtf As RtfDocumentRenderer = New RtfDocumentRenderer()
        rtf.Render(oDocument, _filename, Nothing)

      End If

      ' The file is opened only after it has been written. If opening fails, the function still
      ' returns False even though the file exists.
      OtvoriDatoteku(_filename)
      Return True

    Catch ex As Exception
      MsgBox(ex.Message)
      Return False
    End Try

  End Function

 
#End Region

End Class
