' Builds a services turnover book from the Datum, Naziv, Brojevi, Kolicina, Cijena and Iznos rows
' of the TablicaArtikli table on the passed Printanje object, and writes it as a PDF or RTF file.
' Page size and orientation come from the printer settings, and fonts and colours come from
' bPredlozakFaktura and bOpcijeOperater. Styles, page header and footer text come from the calls
' DefinirajStilove, OstaloHeader and DajFooterStringFaktura. When a date range is chosen, the rows
' dated before it are summed into a carry-over line that starts the running total. The finished
' file replaces any file of the same name and is then passed to OtvoriDatoteku.
Imports Tipovi.Baza
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Data
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.RtfRendering
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.HSSF.Util
Imports NPOI.SS.Util

Partial Public Class Exporter : Implements IDisposable


    ''' <summary>
    ''' Returns True once the file is saved and passed to OtvoriDatoteku. It shows a message box and
    ''' returns False if deleting, rendering, saving or opening throws; exceptions raised while the
    ''' document is being built are not caught here. A file_format of 0 gives PDF and any other
    ''' value gives RTF. If _SviZapisi is True, every row is listed with no period line and no
    ''' carry-over; if False, the rows are limited to _DatumOd through _datumDo inclusive.
    ''' </summary>
    Public Function ExportUslugeKnjiga(ByVal file_format As Integer, ByVal _filename As String, ByVal _DatumOd As Date, _datumDo As Date, ByVal _SviZapisi As Boolean, ByVal _Veleprodaja As Boolean, _PostavkePrintera As PrinterSettings, ByVal kPrintanje As Printanje) As Boolean
        Dim mDocument As New Document
        Dim Wi As Double

        mDocument.Info.Author = "inFarkturiranje"
        mDocument.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.software.example"

        ' Only the orientation is taken from this flag. Width and height are set later from the
        ' paper format, and the width calculation further down checks the same flag to choose
        ' which side runs across the page.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            mDocument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            mDocument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        Dim PapManji As Unit
        Dim PapVeci As Unit

        'Pomak definiranja formata papira zbog toga što Standard11x17 format ima isti RawKind kao  Tabloid
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            ' Each variant of a size (small, extra, transverse, rotated) maps to the single
            ' MigraDoc format of that name, and Standard11x17 maps to Tabloid.
            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4
            Case PaperKind.A2
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5
            Case PaperKind.Ledger
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger
            Case PaperKind.Legal, PaperKind.LegalExtra
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter
            Case PaperKind.Standard11x17
                mDocument.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Tabloid
            ' Tabloid and the kinds after it, like any kind not listed, set nothing. PageFormat
            ' then keeps the value the new Document's DefaultPageSetup already had, and the sizes
            ' below come from that value.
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

        ' GetPageSize fills PapManji with the format's portrait width and PapVeci with its
        ' portrait height.
        PageSetup.GetPageSize(mDocument.DefaultPageSetup.PageFormat, PapManji, PapVeci)

        ' Height is always the long side and width the short side. Landscape output depends on the
        ' Orientation set above to turn the sheet, not on swapping these two values.
        mDocument.DefaultPageSetup.PageHeight = PapVeci
        mDocument.DefaultPageSetup.PageWidth = PapManji

        ' H is used for the header and for measuring the date column, M for body rows, MB (a bold
        ' copy of M) for titles, headings and the carry-over row, and F for the footer.
        Dim FontPaketH As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        FontPaketH.Bold = bPredlozakFaktura.FakturaFontV.Bold
        FontPaketH.Underline = bPredlozakFaktura.FakturaFontV.Underline
        FontPaketH.Italic = bPredlozakFaktura.FakturaFontV.Italic
        FontPaketH.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim FontPaketV As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        FontPaketV.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        FontPaketV.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        FontPaketV.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        FontPaketV.Color = Colors.Black

        Dim FontPaketM As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        FontPaketM.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        FontPaketM.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        FontPaketM.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        FontPaketM.Color = Colors.Black

        Dim FontPaketMB As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        FontPaketMB.Bold = True
        FontPaketMB.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        FontPaketMB.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        FontPaketMB.Color = Colors.Black

        Dim FontPaketF As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        FontPaketF.Bold = bPredlozakFaktura.FakturaFontF.Bold
        FontPaketF.Underline = bPredlozakFaktura.FakturaFontF.Underline
        FontPaketF.Italic = bPredlozakFaktura.FakturaFontF.Italic
        FontPaketF.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        Call DefinirajStilove(mDocument, _PostavkePrintera, FontPaketH, FontPaketM, FontPaketF)

        'kako bi se izbjegla greška nekompatibilnosti formata papira i orijentacije
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then
            ' In landscape the long side of the sheet becomes the table width, with the left and
            ' right margins taken off it.
            Wi = PapVeci.Millimeter - (mDocument.DefaultPageSetup.RightMargin.Millimeter + mDocument.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            ' In portrait, the short side minus both margins is the usable width. For example, an
            ' A4 sheet 210 mm wide with 20 mm margins on each side gives a Wi of 170 mm.
            Wi = PapManji.Millimeter - (mDocument.DefaultPageSetup.RightMargin.Millimeter + mDocument.DefaultPageSetup.LeftMargin.Millimeter)
        End If

        mDocument.Info.Title = "Knjiga prometa usluga"
        mDocument.Info.Subject = "Knjiga prometa usluga"
        mDocument.Info.Author = "inFarkturiranje"

        Dim k1 As Double
        Dim k2 As Double
        Dim k3 As Double
        Dim k4 As Double
        Dim k5 As Double
        Dim kk2 As Double

        Dim TXT As New MigraDoc.DocumentObjectModel.TextMeasurement(FontPaketH)
        ' The date column is as wide as today's date in dd.MM.yyyy, set in the header font, plus
        ' two A characters of padding. Dates in the same pattern fit in it.
        k1 = TXT.MeasureString(Format(Now, "dd.MM.yyyy") & "AA", MigraDoc.DocumentObjectModel.UnitType.Millimeter).Width

        ' The rest of the width is split into 14 equal units: 5 for the name, 3 for the invoice
        ' numbers, and 2 each for quantity, price and amount. The six columns therefore add up to
        ' exactly Wi.
        kk2 = (Wi - k1) / 14

        ' k2 to k5 are the running right edges of the columns. For example, a Wi of 170 and a k1
        ' of 22 give kk2 = 148 / 14 ≈ 10.57, so k2 ≈ 74.86, k3 ≈ 106.57, k4 ≈ 127.71 and k5 ≈
        ' 148.86. The last column reuses the width k5 - k4 and ends at 170.
        k2 = k1 + (kk2 * 5)
        k3 = k2 + (kk2 * 3)
        k4 = k3 + (kk2 * 2)
        k5 = k4 + (kk2 * 2)

        Dim Sek As Section

        Sek = mDocument.AddSection

        Dim DoPoz As Double

        ' OstaloHeader receives the section, the header-font measurer and the usable width. Its
        ' return value, taken as millimetres, becomes the section's top margin, which sets where
        ' the body begins on each page.
        DoPoz = OstaloHeader(Sek, TXT, Wi)
        Sek.PageSetup.TopMargin = Unit.FromMillimeter(DoPoz)

        With Sek.AddParagraph("KNJIGA PROMETA USLUGA")
            .Format.Font = FontPaketMB.Clone
            .Format.Alignment = ParagraphAlignment.Center
            .Format.SpaceBefore = Unit.FromPoint(6)
            .Format.SpaceAfter = Unit.FromPoint(6)


        End With

        ' The period line appears only in a date-limited book, under the same condition as the
        ' carry-over row added further down.
        If _SviZapisi = False Then
            Dim _kp As Paragraph = Sek.AddParagraph("Za period od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_datumDo, "dd.MM.yyyy"))

            _kp.Format.Font = FontPaketM.Clone
        End If

        If _Veleprodaja = True Then
            Sek.AddParagraph("Sustav : VELEPRODAJA")
        Else
            Sek.AddParagraph("Sustav : MALOPRODAJA")
        End If

        Dim jTable As MigraDoc.DocumentObjectModel.Tables.Table

        jTable = Sek.AddTable()

        Dim Koll As MigraDoc.DocumentObjectModel.Tables.Columns

        Koll = jTable.Columns

        ' The six columns are added in the order their cells are filled below. The last three are
        ' right-aligned for numbers, and the amount column reuses the width of the price column.
        jTable.AddColumn(Unit.FromMillimeter(k1))                       'Datum
        jTable.AddColumn(Unit.FromMillimeter(k2 - k1))                  'Naziv artikla/usluge
        jTable.AddColumn(Unit.FromMillimeter(k3 - k2))                  'Brojevi računa
        jTable.AddColumn(Unit.FromMillimeter(k4 - k3)).Format.Alignment = ParagraphAlignment.Right  'Količina
        jTable.AddColumn(Unit.FromMillimeter(k5 - k4)).Format.Alignment = ParagraphAlignment.Right   'Cijena
        jTable.AddColumn(Unit.FromMillimeter(k5 - k4)).Format.Alignment = ParagraphAlignment.Right   'Iznos

        ' _Jedn starts at 0, the Integer default, and steps through the header cells from left to
        ' right. The data loop resets it to 0 for each row.
        Dim _Jedn As Integer
        Dim R1 As Row = jTable.AddRow()
        R1.Format.Font = FontPaketMB.Clone

        R1.Cells(_Jedn).AddParagraph("Datum")
        _Jedn = _Jedn + 1
        R1.Cells(_Jedn).AddParagraph("Naziv usluge")
        _Jedn = _Jedn + 1
        R1.Cells(_Jedn).AddParagraph("Brojevi računa")
        _Jedn = _Jedn + 1
        R1.Cells(_Jedn).AddParagraph("Količina")
        _Jedn = _Jedn + 1
        R1.Cells(_Jedn).AddParagraph("Cijena")
        _Jedn = _Jedn + 1
        R1.Cells(_Jedn).AddParagraph("Iznos")

        ' The header row gets 1 pt lines above and below it. Data rows only get a bottom line,
        ' with no width set.
        R1.Borders.Top.Visible = True
        R1.Borders.Bottom.Visible = True
        R1.Borders.Bottom.Width = Unit.FromPoint(1)
        R1.Borders.Top.Width = Unit.FromPoint(1)

        Dim Zapisi() As DataRow
        Dim SumaI As Decimal

        If _SviZapisi = True Then
            ' With all records selected, every row is taken, sorted by Datum. SumaI stays at 0 and
            ' no carry-over row is added.
            Zapisi = kPrintanje.TablicaArtikli.Select("", "Datum")
        Else
            ' The period starts at 00:00 of the start day, where the carry-over ends, and the end
            ' limit is pushed out by one day. For example, 01.03 to 31.03 selects Datum from 01.03
            ' 00:00 and before 01.04.
            Zapisi = kPrintanje.TablicaArtikli.Select("Datum >= " & Vratidatum(_DatumOd, False, True) & " AND Datum < " & Vratidatum(_datumDo.AddDays(1), False, True), "Datum")

            Try
                ' The carry-over is the sum of Iznos over all rows dated before the start day. The
                ' date is rebuilt from its year, month and day, so any time part of _DatumOd is
                ' dropped.
                SumaI = CDec(kPrintanje.TablicaArtikli.Compute("SUM(Iznos)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day), False, True)))
            Catch ex As Exception
                ' Compute returns DBNull when no row matches, and CDec cannot convert DBNull. An
                ' empty earlier period therefore ends up here and gives a carry-over of 0.
                SumaI = 0
            End Try

            ' The carry-over row places the amount in cell 5, the amount column, and merges cells
            ' 0 to 4 into one label cell.
            Dim Rsd As Row = jTable.AddRow()
            Rsd.Format.Font = FontPaketMB.Clone()
            Rsd.Cells(5).AddParagraph(FormatNumber(SumaI, 2))
            Rsd.Cells(0).MergeRight = 4
            Rsd.Cells(0).AddParagraph("Donos iz prethodnog razdoblja")
            Rsd.Borders.Bottom.Visible = True

        End If

        ' Zapisi.Length is 0 when nothing matches. In that case the loop adds no rows and the
        ' total equals the carry-over.
        For i = 0 To Zapisi.Length - 1
            _Jedn = 0
            Dim R As Row = jTable.AddRow()
            R.Format.Font = FontPaketM.Clone
            R.Cells(_Jedn).AddParagraph(Format(Zapisi(i).Item("Datum"), "dd.MM.yyyy"))
            _Jedn = _Jedn + 1
            R.Cells(_Jedn).AddParagraph(Zapisi(i).Item("Naziv").ToString)
            _Jedn = _Jedn + 1
            R.Cells(_Jedn).AddParagraph(Zapisi(i).Item("Brojevi").ToString)
            _Jedn = _Jedn + 1
            R.Cells(_Jedn).AddParagraph(FormatNumber(Zapisi(i).Item("Kolicina"), 2))
            _Jedn = _Jedn + 1
            R.Cells(_Jedn).AddParagraph(FormatNumber(Zapisi(i).Item("Cijena"), 2))
            _Jedn = _Jedn + 1
            R.Cells(_Jedn).AddParagraph(FormatNumber(Zapisi(i).Item("Iznos"), 2))

            ' SumaI already holds the carry-over, so the final figure covers everything up to the
            ' end of the period. For example, a carry-over of 100.00 plus rows of 50.00 and 25.50
            ' gives 175.50.
            SumaI = SumaI + CDec(Zapisi(i).Item("Iznos"))

            R.Borders.Bottom.Visible = True
        Next

        ' The total row merges cells 4 and 5 for the amount and cells 0 to 3 for the UKUPNO label.
        ' As a result, the sum spans the price and amount columns.
        Dim R2 As Row = jTable.AddRow()
        Dim PP As Paragraph
        PP = R2.Cells(4).AddParagraph(FormatNumber(SumaI, 2))
        PP.Format.Alignment = ParagraphAlignment.Right
        PP.Format.Font.Bold = True

        PP = R2.Cells(0).AddParagraph("UKUPNO : ")
        PP.Format.Alignment = ParagraphAlignment.Right
        PP.Format.Font.Bold = True

        R2.Cells(4).MergeRight = 1
        R2.Cells(0).MergeRight = 3

        R2.Borders.Top.Visible = True
        R2.Borders.Bottom.Visible = True
        R2.Borders.Bottom.Width = Unit.FromPoint(1)
        R2.Borders.Top.Width = Unit.FromPoint(1)

        Dim pFooter As Paragraph

        ' The text is placed in the section's primary footer, so it repeats on every page. Its top
        ' border takes the footer font colour.
        pFooter = Sek.Footers.Primary.AddParagraph(DajFooterStringFaktura())
        pFooter.Format.Borders.Top.Color = FontPaketF.Color
        pFooter.Format.Alignment = ParagraphAlignment.Center
        pFooter.Format.Font = FontPaketF.Clone

        Try
            ' Any existing file of that name is deleted first, inside the Try. If that file is
            ' locked, the error shows in the message box and the function returns False.
            If System.IO.File.Exists(_filename) = True Then System.IO.File.Delete(_filename)


            If file_format = 0 Then
                ' Passing True makes the PDF renderer use Unicode encoding, so letters such as č
                ' and ć are kept in the output.
                Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True)
                renderer.Document = mDocument
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                Dim rtf_renderer As RtfDocumentRenderer = New RtfDocumentRenderer
                ' The RTF renderer writes directly to _filename; the Nothing argument is its
                ' working directory.
                rtf_renderer.Render(mDocument, _filename, Nothing)
            End If
            ' This call is reached only after a successful save. If it throws, the function
            ' returns False even though the file exists.
            OtvoriDatoteku(_filename)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try


    End Function


End Class
