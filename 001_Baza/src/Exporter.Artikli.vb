' Builds a printable list of every article held in kGlavna.TablaArtikli, writes it as a PDF or RTF
' file and then opens that file. The printer settings supply only the orientation and paper kind,
' which are mapped onto a MigraDoc page setup. Column widths are derived from the usable page
' width. Each article becomes one table row, and its group, unit and tax names are looked up by ID
' in three other kGlavna tables. Fonts come from bOpcijeOperater, and DefinirajStiloveOstalo is
' called with the document before any content is added.
Imports System.Data.SqlClient
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel.Tables

Partial Public Class Exporter
    Implements IDisposable
#Region "Artikli"
    ''' <summary>
    ''' _filename is replaced if it already exists. file_format 0 produces a PDF and any other value
    ''' produces RTF. strSort is used as the sort expression of DataTable.Select. The function
    ''' returns False only when an exception is raised while deleting, rendering, saving or opening
    ''' the file; exceptions raised while the document is being built propagate to the caller.
    ''' </summary>
    Public Function ExportArtikli(_filename As String, ByVal file_format As Integer, strSort As String, _PostavkePrintera As PrinterSettings) As Boolean
        Dim fajlIzlaz As New Document
        With fajlIzlaz.Info
            .Author = "inFarkturiranje"
            .Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.billing-software.example"
        End With
        ' Orientation is taken from the Landscape flag on its own, so rotated and transverse paper
        ' kinds below only choose the sheet size, not how it is turned.
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            fajlIzlaz.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            fajlIzlaz.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If

        ' Extra, Plus, Small, Rotated and Transverse variants all collapse onto their base
        ' MigraDoc format, for example A4Rotated becomes A4.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case Drawing.Printing.PaperKind.A4, Drawing.Printing.PaperKind.A4Extra, Drawing.Printing.PaperKind.A4Plus,
                 Drawing.Printing.PaperKind.A4Rotated, Drawing.Printing.PaperKind.A4Small, Drawing.Printing.PaperKind.A4Transverse
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A4


            Case Drawing.Printing.PaperKind.A3, Drawing.Printing.PaperKind.A3Extra, Drawing.Printing.PaperKind.A3ExtraTransverse,
                 Drawing.Printing.PaperKind.A3Rotated, Drawing.Printing.PaperKind.A3Transverse
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A3

            Case Drawing.Printing.PaperKind.A2
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A2


            Case Drawing.Printing.PaperKind.A5, Drawing.Printing.PaperKind.A5Extra, Drawing.Printing.PaperKind.A5Rotated,
                 Drawing.Printing.PaperKind.A5Transverse
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A5

            Case Drawing.Printing.PaperKind.A6, Drawing.Printing.PaperKind.A6Rotated
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.A6

            Case Drawing.Printing.PaperKind.B5, Drawing.Printing.PaperKind.B5Envelope, Drawing.Printing.PaperKind.B5Extra,
                 Drawing.Printing.PaperKind.B5JisRotated, Drawing.Printing.PaperKind.B5Transverse
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.B5


            Case Drawing.Printing.PaperKind.Ledger
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Ledger


            Case Drawing.Printing.PaperKind.Legal, Drawing.Printing.PaperKind.LegalExtra
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Legal


            Case Drawing.Printing.PaperKind.Letter, Drawing.Printing.PaperKind.LetterExtra, Drawing.Printing.PaperKind.LetterPlus,
                 Drawing.Printing.PaperKind.LetterRotated, Drawing.Printing.PaperKind.LetterSmall, Drawing.Printing.PaperKind.LetterTransverse,
                 Drawing.Printing.PaperKind.LetterExtraTransverse
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.Letter

            Case Drawing.Printing.PaperKind.Standard11x17
                fajlIzlaz.DefaultPageSetup.PageFormat = MigraDoc.DocumentObjectModel.PageFormat.P11x17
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

        Dim Sirina As MigraDoc.DocumentObjectModel.Unit
        Dim Visina As MigraDoc.DocumentObjectModel.Unit
        ' GetPageSize returns the portrait dimensions of the chosen format, for example 210 x 297
        ' mm for A4. They are written back explicitly so that the width calculation below uses
        ' them.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(fajlIzlaz.DefaultPageSetup.PageFormat, Sirina, Visina)
        fajlIzlaz.DefaultPageSetup.PageHeight = Visina
        fajlIzlaz.DefaultPageSetup.PageWidth = Sirina
        Dim FontNaslov As New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        FontNaslov.Bold = True
        Dim FontNormal As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        FontNormal.Bold = False
        DefinirajStiloveOstalo(fajlIzlaz, _PostavkePrintera, FontNormal)

        Dim SirinaPapira As Double
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            ' In landscape the page size keeps its portrait values, so the width across the sheet
            ' is the long side minus the left and right margins.
            SirinaPapira = Visina.Millimeter - (fajlIzlaz.DefaultPageSetup.RightMargin.Millimeter + fajlIzlaz.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            ' Worked example: A4 portrait with margins of 25 mm on each side gives 210 - 50 = 160
            ' mm of usable width.
            SirinaPapira = Sirina.Millimeter - (fajlIzlaz.DefaultPageSetup.RightMargin.Millimeter + fajlIzlaz.DefaultPageSetup.LeftMargin.Millimeter)
        End If
        fajlIzlaz.Info.Title = "Popis artikala"
        fajlIzlaz.Info.Subject = "Popis artikala"
        fajlIzlaz.Info.Author = "inFarkturiranje"
        Dim tm As New MigraDoc.DocumentObjectModel.TextMeasurement(FontNormal)
        ' The first column is as wide as thirteen capital A characters in the normal report font,
        ' so its width follows the user's chosen font rather than the page.
        Dim SirinaNaziv As Double = 0 + tm.MeasureString("AAAAAAAAAAAAA", UnitType.Millimeter).Width
        ' The first two columns together take 40% of the usable width (160 / 2.5 = 64 mm). If the
        ' first column measures 30 mm, the second gets 34 mm.
        Dim SirinaGrupa As Double = SirinaPapira / 2.5 - SirinaNaziv
        ' The remaining 60% is split equally over the six other columns: (160 - 64) / 6 = 16 mm
        ' each, which makes eight columns in total.
        Dim sirinaNum As Double = (SirinaPapira - (SirinaGrupa + SirinaNaziv)) / 6
        ' The empty filter selects every row, and strSort orders them. An invalid sort expression
        ' throws here, before the Try block, so it is not caught.
        Dim Artikli As DataRow() = kGlavna.TablaArtikli.Select(String.Empty, strSort)
        Dim gsec As Section = fajlIzlaz.AddSection()
        ' The text frame is anchored to the top of the page and wraps Through, so it overlays the
        ' body without pushing the title down. Its height is one line of the normal font.
        Dim Stranica1 As Shapes.TextFrame = gsec.AddTextFrame
        Stranica1.RelativeVertical = Shapes.RelativeVertical.Page
        Stranica1.RelativeHorizontal = Shapes.RelativeHorizontal.Page
        Stranica1.Top = Shapes.ShapePosition.Top
        Stranica1.WrapFormat.Style = Shapes.WrapStyle.Through
        Stranica1.Height = Unit.FromMillimeter(tm.MeasureString("A", UnitType.Millimeter).Height)
        Dim Par As Paragraph = Stranica1.AddParagraph
        Par.Format.Font.Color = Colors.LightGray
        Par.Format.Alignment = ParagraphAlignment.Right
        Dim hLink As Hyperlink = Par.AddHyperlink("http://www.billing-software.example", HyperlinkType.Web)
        hLink.AddText("www.billing-software.example")
        hLink.Font.Superscript = True

        ' The title uses a copy of the bold heading font and has 6 points of space above and below
        ' it.
        Dim naslov As Paragraph = gsec.AddParagraph("Popis artikala")
        naslov.Format.Font = FontNaslov.Clone
        naslov.Format.Alignment = ParagraphAlignment.Center
        naslov.Format.SpaceBefore = 6
        naslov.Format.SpaceAfter = 6

        'Ispis tabele 

        Dim Tabela As Table = gsec.AddTable()
        Tabela.Style = "Table"

        Dim kolone = Tabela.Columns
        ' Column order must match the cell indices used in the header and in each row: code, name,
        ' tax, unit, group, purchase price, sale price, quantity. Columns 2 to 4 are centred and
        ' the three numeric columns are right-aligned.
        Tabela.AddColumn(Unit.FromMillimeter(SirinaNaziv))
        Tabela.AddColumn(Unit.FromMillimeter(SirinaGrupa))
        Tabela.AddColumn(Unit.FromMillimeter(sirinaNum)).Format.Alignment = ParagraphAlignment.Center
        Tabela.AddColumn(Unit.FromMillimeter(sirinaNum)).Format.Alignment = ParagraphAlignment.Center
        Tabela.AddColumn(Unit.FromMillimeter(sirinaNum)).Format.Alignment = ParagraphAlignment.Center
        Tabela.AddColumn(Unit.FromMillimeter(sirinaNum)).Format.Alignment = ParagraphAlignment.Right
        Tabela.AddColumn(Unit.FromMillimeter(sirinaNum)).Format.Alignment = ParagraphAlignment.Right
        Tabela.AddColumn(Unit.FromMillimeter(sirinaNum)).Format.Alignment = ParagraphAlignment.Right
        Dim hdr As MigraDoc.DocumentObjectModel.Tables.Row = Tabela.AddRow
        hdr.Format.Font = FontNormal.Clone
        ' kolona is the running cell index. It is reset to 0 for every data row and advanced after
        ' each cell, so adding or removing a column means changing both the header and the row
        ' code.
        Dim kolona As Integer = 0
        hdr.Cells(kolona).AddParagraph(bTrenutniJezik.Sifra)
        kolona += 1
        hdr.Cells(kolona).AddParagraph("Naziv")
        kolona += 1
        hdr.Cells(kolona).AddParagraph("Porezna tarifa")
        kolona += 1
        hdr.Cells(kolona).AddParagraph("Mjerna jedinica")
        kolona += 1
        hdr.Cells(kolona).AddParagraph("Grupa")
        kolona += 1
        hdr.Cells(kolona).AddParagraph("Nabavna cijena")
        kolona += 1
        hdr.Cells(kolona).AddParagraph("Prodajna cijena")
        kolona += 1
        hdr.Cells(kolona).AddParagraph("Količina")
        ' At this point Rows.Count is 1, so this draws a single rule only under the header row.
        Tabela.SetEdge(0, 0, Tabela.Columns.Count, Tabela.Rows.Count, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
        Dim Grupa As String
        Dim Mjera As String
        Dim Porez As String
        For i As Integer = 0 To Artikli.Length - 1
            kolona = 0
            Try
                ' Each lookup takes the first row whose ID matches. If nothing matches, indexing
                ' (0) on the empty result throws. If the ID is empty, the filter "ID = " is
                ' invalid and throws. Either way the catch leaves that cell empty instead of
                ' stopping the export.
                Grupa = kGlavna.TablaGrupe.Select("ID = " & Artikli(i)("IDGrupa").ToString)(0)("Naziv").ToString
            Catch ex As Exception
                Grupa = String.Empty
            End Try
            Try
                Mjera = kGlavna.TablaMjere.Select("ID = " & Artikli(i)("IDMjera").ToString)(0)("Naziv").ToString
            Catch ex As Exception
                Mjera = String.Empty
            End Try
            Try
                Porez = kGlavna.TablaPorezi.Select("ID = " & Artikli(i)("IDPorez").ToString)(0)("Naziv").ToString
            Catch ex As Exception
                Porez = String.Empty
            End Try
            ' Every data row receives its own copy of the normal font, the same way the header row
            ' does.
            Dim red = Tabela.AddRow
            red.Format.Font = FontNormal.Clone
            red.Cells(kolona).AddParagraph(Artikli(i)("Sifra").ToString)
            kolona += 1
            red.Cells(kolona).AddParagraph(Artikli(i)("Naziv").ToString)
            kolona += 1
            red.Cells(kolona).AddParagraph(Porez)
            kolona += 1
            red.Cells(kolona).AddParagraph(Mjera)
            kolona += 1

            red.Cells(kolona).AddParagraph(Grupa)
            kolona += 1
            ' FormatNumber applies the current regional separators, with two decimals for both
            ' prices and three for quantity. For example, 1234.5 becomes 1,234.50 under an English
            ' culture.
            red.Cells(kolona).AddParagraph(FormatNumber(Artikli(i)("NabCijena"), 2))
            kolona += 1
            red.Cells(kolona).AddParagraph(FormatNumber(Artikli(i)("Cijena"), 2))
            kolona += 1
            red.Cells(kolona).AddParagraph(FormatNumber(Artikli(i)("Kolicina"), 3))
            red.Borders.Bottom.Visible = True

        Next
        ' Now that all rows exist, Rows.Count covers the whole table, so the box outlines the
        ' header and every data row.
        Tabela.SetEdge(0, 0, Tabela.Columns.Count, Tabela.Rows.Count, Edge.Box, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)

        Try
            ' The old file is removed first. If it is locked by another program, the exception
            ' falls to the catch below and the method returns False.
            If File.Exists(_filename) Then File.Delete(_filename)

            If file_format = 0 Then

                ' The True argument asks the PDF renderer for Unicode text, so letters such as č
                ' in the headers are kept.
                Dim renderer As New PdfDocumentRenderer(True) With {
        .Document = fajlIzlaz
    }

                renderer.RenderDocument()
                renderer.Save(_filename)

            Else

                ' The RTF renderer writes straight to the target path. Passing Nothing as the
                ' working directory leaves relative resources unresolved against any folder.
                Dim RTFrenderer = New RtfDocumentRenderer
                RTFrenderer.Render(fajlIzlaz, _filename, Nothing)
            End If

            ' OtvoriDatoteku is only reached after a successful write. Any exception it raises
            ' also ends in the message box and False.
            OtvoriDatoteku(_filename)
            Return True

        Catch ex As Exception
            ' The user sees only the exception message. No details are logged and nothing is
            ' rethrown.
            MsgBox(ex.Message)
            Return False
        End Try

    End Function


#End Region
End Class
