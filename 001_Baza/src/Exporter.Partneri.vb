' Builds a partner list from the rows of kGlavna.TablaPartneri and saves it as a PDF or RTF file.
' Page format and orientation are taken from the printer settings passed in, and the usable page
' width is split into two text columns and two amount columns. Each partner becomes one table row:
' the name and address details, the contact details, then the Duguje and Potrazuje amounts. Once
' the file is written it is passed to OtvoriDatoteku, and the function returns True, or shows the
' error message and returns False if writing fails.
Imports System.IO
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.RtfRendering
Imports MigraDoc.Rendering

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' strSort is passed to DataTable.Select as the sort expression, and file_format 0 selects PDF
    ''' while any other value selects RTF. Exceptions raised while the document is being built are
    ''' not caught here; only the saving step is wrapped in Try.
    ''' </summary>
    Public Function ExportPartneri(_filename As String, file_format As Integer, strSort As String, _PostavkePrintera As System.Drawing.Printing.PrinterSettings) As Boolean
        Dim doc As New MigraDoc.DocumentObjectModel.Document()
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = "inFarkturiranje 1.0" & vbCrLf & "http://www.vendor.example"
        ' Orientation is copied from the printer, but the page size set further down comes from
        ' the paper format alone.
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            doc.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
        End If
        ' Several printer paper kinds map onto one MigraDoc format, so rotated, transverse, extra
        ' and small variants of A4, A3, A5, Letter and the others all get the base size.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case System.Drawing.Printing.PaperKind.A4, System.Drawing.Printing.PaperKind.A4Small, System.Drawing.Printing.PaperKind.A4Extra, System.Drawing.Printing.PaperKind.A4Transverse, System.Drawing.Printing.PaperKind.A4Plus, System.Drawing.Printing.PaperKind.A4Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A4
            Case System.Drawing.Printing.PaperKind.A2
                doc.DefaultPageSetup.PageFormat = PageFormat.A2
            Case System.Drawing.Printing.PaperKind.A3, System.Drawing.Printing.PaperKind.A3Extra, System.Drawing.Printing.PaperKind.A3Transverse, System.Drawing.Printing.PaperKind.A3ExtraTransverse, System.Drawing.Printing.PaperKind.A3Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A3
            Case System.Drawing.Printing.PaperKind.A5, System.Drawing.Printing.PaperKind.A5Transverse, System.Drawing.Printing.PaperKind.A5Extra, System.Drawing.Printing.PaperKind.A5Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A5
            Case System.Drawing.Printing.PaperKind.A6, System.Drawing.Printing.PaperKind.A6Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A6
            Case System.Drawing.Printing.PaperKind.B5, System.Drawing.Printing.PaperKind.B5Envelope, System.Drawing.Printing.PaperKind.B5Transverse, System.Drawing.Printing.PaperKind.B5Extra, System.Drawing.Printing.PaperKind.B5JisRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.B5
            Case System.Drawing.Printing.PaperKind.Ledger
                doc.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case System.Drawing.Printing.PaperKind.Legal, System.Drawing.Printing.PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case System.Drawing.Printing.PaperKind.Letter, System.Drawing.Printing.PaperKind.LetterSmall, System.Drawing.Printing.PaperKind.LetterExtra, System.Drawing.Printing.PaperKind.LetterTransverse, System.Drawing.Printing.PaperKind.LetterExtraTransverse, System.Drawing.Printing.PaperKind.LetterPlus, System.Drawing.Printing.PaperKind.LetterRotated
                doc.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case System.Drawing.Printing.PaperKind.Standard11x17
                doc.DefaultPageSetup.PageFormat = PageFormat.P11x17
            ' These kinds, and any kind not listed, leave PageFormat unchanged, so the document
            ' keeps its default format.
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
        Dim poz_x As MigraDoc.DocumentObjectModel.Unit, poz_y As MigraDoc.DocumentObjectModel.Unit
        ' GetPageSize returns the width and height of the chosen format through its ByRef
        ' arguments. They are then written to PageWidth and PageHeight so that the width
        ' calculation below and the renderer use the same values.
        PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, poz_x, poz_y)
        doc.DefaultPageSetup.PageHeight = poz_y
        doc.DefaultPageSetup.PageWidth = poz_x
        ' Header text uses the operator's large report font in bold. Table text uses the small
        ' font, and the bold copy of it is used for partner names.
        Dim font_header As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        font_header.Bold = True
        Dim font_tabela As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        font_tabela.Bold = False
        Dim font_podvuceno As New MigraDoc.DocumentObjectModel.Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        font_podvuceno.Bold = True

        Dim uk_sirina As Double
        If _PostavkePrintera.DefaultPageSettings.Landscape Then
            ' In landscape the long side, the page height, runs across, so the usable width is
            ' that side minus the left and right margins.
            uk_sirina = poz_y.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        Else
            uk_sirina = poz_x.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)
        End If
        doc.Info.Title = "Popis partnera"
        doc.Info.Subject = "Popis partnera"
        doc.Info.Author = "inFarkturiranje"
        ' Both amount columns are sized to the measured width of the longer header word plus three
        ' spaces, so the headers and typical amounts fit.
        Dim mDu As New MigraDoc.DocumentObjectModel.TextMeasurement(font_tabela)
        Dim maxDuguje As Double = mDu.MeasureString("POTRAŽUJE   ", UnitType.Millimeter).Width
        Dim maxPotrazuje As Double = mDu.MeasureString("POTRAŽUJE   ", UnitType.Millimeter).Width
        ' The two text columns share whatever width is left, half each. For example, a usable
        ' width of 170 mm with amount columns of 25 mm each leaves (170 - 50) / 2 = 60 mm for each
        ' text column.
        Dim maxContact As Double = (uk_sirina - (maxPotrazuje + maxDuguje)) / 2

        ' An empty filter returns every row of the table, ordered by strSort.
        Dim rAdd() As DataRow = kGlavna.TablaPartneri.Select(String.Empty, strSort)

        Dim s As Section = doc.AddSection()

        Dim par As Paragraph = s.AddParagraph("Popis partnera")
        ' Clone gives each paragraph and row its own font object instead of sharing one instance.
        par.Format.Font = font_header.Clone
        par.Format.Alignment = ParagraphAlignment.Center
        par.Format.SpaceBefore = Unit.FromPoint(6)
        par.Format.SpaceAfter = Unit.FromPoint(6)

        Dim t As MigraDoc.DocumentObjectModel.Tables.Table = s.AddTable()

        Dim column As MigraDoc.DocumentObjectModel.Tables.Columns = t.Columns

        t.AddColumn(Unit.FromMillimeter(maxContact))
        t.AddColumn(Unit.FromMillimeter(maxContact))
        ' The amount columns are right-aligned so that decimal figures line up.
        t.AddColumn(Unit.FromMillimeter(maxPotrazuje)).Format.Alignment = ParagraphAlignment.Right
        t.AddColumn(Unit.FromMillimeter(maxDuguje)).Format.Alignment = ParagraphAlignment.Right

        Dim row As MigraDoc.DocumentObjectModel.Tables.Row = t.AddRow()
        row.Format.Font = font_tabela.Clone

        ' int is the running cell index within a row. It is reset for each data row so the four
        ' cells are filled left to right.
        Dim int As Integer = 0
        row.Cells(int).AddParagraph("Partner")
        int += 1 : row.Cells(int).AddParagraph("Kontakt")
        int += 1 : row.Cells(int).AddParagraph("Duguje")
        int += 1 : row.Cells(int).AddParagraph("Potražuje")

        Dim adresa_postoji As Boolean = False
        Dim voditica_adresa As Boolean
        Dim voditica_posta As Boolean

        ' At this point the table holds only the header row, so this draws a line under the
        ' headers alone.
        t.SetEdge(0, 0, t.Columns.Count, t.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(1))
        For n = 0 To rAdd.Length - 1
            int = 0
            Dim stradd As String = String.Empty

            ' The address line is built from Adresa, Posta and Mjesto, skipping any DBNull field.
            ' Adresa is followed by ", " and Posta by a space, so "Ilica 1", "10000" and "Zagreb"
            ' give "Ilica 1, 10000 Zagreb".
            If (IsDBNull(rAdd(n)("Adresa")) = False) Then
                adresa_postoji = True
                voditica_adresa = True
                stradd = rAdd(n)("Adresa").ToString
            Else
                voditica_adresa = False
            End If
            If (IsDBNull(rAdd(n)("Posta")) = False) Then
                voditica_posta = True
                If adresa_postoji = True Then
                    If voditica_adresa = True Then
                        stradd += ", " + rAdd(n)("Posta").ToString
                    Else
                        stradd += rAdd(n)("Posta").ToString
                    End If
                Else
                    stradd = rAdd(n)("Posta").ToString
                    adresa_postoji = True
                End If
            Else
                voditica_posta = False
            End If
            If (IsDBNull(rAdd(n)("Mjesto")) = False) Then
                If adresa_postoji = True Then
                    If voditica_posta = True Then
                        stradd += " " + rAdd(n)("Mjesto").ToString
                    Else
                        If voditica_adresa = True Then
                            stradd += ", " + rAdd(n)("Mjesto").ToString
                        Else
                            stradd += rAdd(n)("Mjesto").ToString
                        End If
                    End If
                Else
                    stradd = rAdd(n)("Mjesto").ToString
                    adresa_postoji = True
                End If
            End If


            ' The line break after the address is added only when some address text exists, so a
            ' partner with no address has no empty line.
            If stradd.Length > 0 Then stradd += vbCrLf

            ' Each identifier line after the address ends with its own line break, except the
            ' Rabat line, which is last.
            If (IsDBNull(rAdd(n)("Ziro")) = False) Then
                stradd += "Žiro račun : " + rAdd(n)("Ziro").ToString + vbCrLf
            End If

            ' PartnerIspisMBOIB chooses between the two identifiers: 0 prints MB with a fixed
            ' label, and any other value prints OIB with the label from bTrenutniJezik.
            If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                If (IsDBNull(rAdd(n)("MB")) = False) Then
                    stradd += "MB : " + rAdd(n)("MB").ToString + vbCrLf
                End If
            Else
                If (IsDBNull(rAdd(n)("OIB")) = False) Then
                    stradd += bTrenutniJezik.OIB_TEXT + rAdd(n)("OIB").ToString + vbCrLf
                End If
            End If

            If (IsDBNull(rAdd(n)("Rabat")) = False) Then
                ' Rabat is formatted to two decimals using the regional default settings for
                ' leading zero, parentheses and digit grouping.
                stradd += "Rabat : " + FormatNumber(rAdd(n)("Rabat").ToString, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
            End If

            ' The second cell holds contact details, one per line. The phone line ends without a
            ' line break because nothing follows it.
            Dim straddkon As String = String.Empty
            If (IsDBNull(rAdd(n)("Kontakt")) = False) Then
                straddkon += "Kontakt : " + rAdd(n)("Kontakt").ToString + vbCrLf
            End If
            If (IsDBNull(rAdd(n)("Mail")) = False) Then
                straddkon += "Mail : " + rAdd(n)("Mail").ToString + vbCrLf
            End If
            ' The phone line is written when either number is present; the second number follows a
            ' comma when the first number is present.
            If (IsDBNull(rAdd(n)("Telefon")) = False Or (IsDBNull(rAdd(n)("Telefon1")) = False)) Then
                straddkon += "Telefon : "
                If (IsDBNull(rAdd(n)("Telefon")) = False) Then straddkon += rAdd(n)("Telefon").ToString
                If (IsDBNull(rAdd(n)("Telefon1")) = False) Then straddkon += If(IsDBNull(rAdd(n)("Telefon")), "", ", ") + rAdd(n)("Telefon1").ToString
            End If


            Dim rowx As MigraDoc.DocumentObjectModel.Tables.Row = t.AddRow()
            rowx.Format.Font = font_tabela.Clone

            ' The first cell shows the name in the bold font, a line break, then the address and
            ' identifier block in the row's normal font.
            Dim pp As Paragraph = rowx.Cells(int).AddParagraph
            pp.AddFormattedText(rAdd(n)("Naziv").ToString).Font = font_podvuceno.Clone
            pp.AddLineBreak()
            pp.AddText(stradd)

            int += 1 : rowx.Cells(int).AddParagraph(straddkon)
            ' Duguje and Potrazuje are shown with two decimals.
            int += 1 : rowx.Cells(int).AddParagraph(FormatNumber(rAdd(n)("Duguje"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            int += 1 : rowx.Cells(int).AddParagraph(FormatNumber(rAdd(n)("Potrazuje"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
            ' The bottom border on each data row separates one partner from the next.
            rowx.Borders.Bottom.Visible = True
        Next

        ' Now that every row exists, the box edge wraps the whole table, header included.
        t.SetEdge(0, 0, t.Columns.Count, t.Rows.Count, MigraDoc.DocumentObjectModel.Tables.Edge.Box, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(1))
        Try
            ' Any existing file at the target path is deleted first, so the renderer writes to a
            ' fresh file.
            If File.Exists(_filename) Then
                File.Delete(_filename)
            End If

            If file_format = 0 Then  ' PDF

                ' The True argument asks the PDF renderer for Unicode text, so characters such as
                ' Ž and č in the data come out correctly.
                Dim renderer As New MigraDoc.Rendering.PdfDocumentRenderer(True)
                renderer.Document = doc
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else

                Dim rtfrender As New MigraDoc.RtfRendering.RtfDocumentRenderer
                ' Nothing is passed as the working directory because the document refers to no
                ' external images.
                rtfrender.Render(doc, _filename, Nothing)

            End If

            ' The file is opened only after it has been saved successfully; an exception on any
            ' earlier line skips straight to the Catch block.
            OtvoriDatoteku(_filename)
            Return True

        Catch ex As Exception
            ' Any failure while deleting, rendering, saving or opening is reported to the user as
            ' its message text, and the caller sees False.
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

End Class
