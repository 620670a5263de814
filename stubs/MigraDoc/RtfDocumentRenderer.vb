' Stand-in for MigraDoc's RtfDocumentRenderer. MigraDocCore has no RTF renderer, so this is a plain writer
' of its own: it walks the MigraDocCore document behind the stand-in Document and writes each
' section's page size, its headers, footers, paragraphs (bold, italic, underline, size, alignment,
' tabs, line breaks, page fields) and tables (column widths, merged cells) as RTF text. Images and
' charts are left out.
Imports System.Text
Imports M = MigraDocCore.DocumentObjectModel
Imports MT = MigraDocCore.DocumentObjectModel.Tables
Imports MSh = MigraDocCore.DocumentObjectModel.Shapes

Namespace MigraDoc.RtfRendering

    Public Class RtfDocumentRenderer

        ''' <summary>
        ''' workingDirectory is ignored here, while MigraDoc's RTF renderer uses it to find image
        ''' files.
        ''' </summary>
        Public Sub Render(document As DocumentObjectModel.Document, file As String, workingDirectory As String)
            Dim rtf As New StringBuilder()
            Dim normal = document.Core.Styles.Normal.Font
            ' The font table holds only the Normal style's font, and no colour table is written,
            ' whereas MigraDoc's renderer lists the fonts and colours the document uses.
            rtf.Append("{\rtf1\ansi\deff0{\fonttbl{\f0 ").Append(Escape(If(String.IsNullOrEmpty(normal.Name), "Arial", normal.Name))).Append(";}}").AppendLine()
            Dim info = document.Core.Info
            rtf.Append("{\info{\title ").Append(Escape(info.Title)).Append("}{\author ").Append(Escape(info.Author)).Append("}}").AppendLine()
            Dim defaults = document.Core.DefaultPageSetup
            For i = 0 To document.Core.Sections.Count - 1
                Dim section = document.Core.Sections(i)
                If i > 0 Then rtf.Append("\sect").AppendLine()
                rtf.Append("\sectd")
                Dim textWidth = WriteSectionSetup(rtf, section.PageSetup, defaults)
                rtf.AppendLine()
                If section.Headers.Primary IsNot Nothing AndAlso section.Headers.Primary.Elements.Count > 0 Then
                    rtf.Append("{\header ")
                    WriteElements(rtf, section.Headers.Primary.Elements, textWidth, False)
                    rtf.Append("}").AppendLine()
                End If
                If section.Footers.Primary IsNot Nothing AndAlso section.Footers.Primary.Elements.Count > 0 Then
                    rtf.Append("{\footer ")
                    WriteElements(rtf, section.Footers.Primary.Elements, textWidth, False)
                    rtf.Append("}").AppendLine()
                End If
                WriteElements(rtf, section.Elements, textWidth, False)
            Next
            rtf.Append("}")
            IO.File.WriteAllText(file, rtf.ToString(), Encoding.ASCII)
        End Sub

        ' Writes the page size and margins in twips; returns the text width in twips.
        Private Function WriteSectionSetup(rtf As StringBuilder, setup As M.PageSetup, defaults As M.PageSetup) As Integer
            Dim format = If(setup.IsNull("PageFormat"), defaults.PageFormat, setup.PageFormat)
            Dim w As M.Unit, h As M.Unit
            M.PageSetup.GetPageSize(format, w, h)
            If Not setup.IsNull("PageWidth") Then w = setup.PageWidth Else If Not defaults.PageWidth.IsEmpty Then w = defaults.PageWidth
            If Not setup.IsNull("PageHeight") Then h = setup.PageHeight Else If Not defaults.PageHeight.IsEmpty Then h = defaults.PageHeight
            Dim landscape = If(setup.IsNull("Orientation"), defaults.Orientation, setup.Orientation) = M.Orientation.Landscape
            Dim width = Twips(w), height = Twips(h)
            If landscape AndAlso width < height Then
                Dim t = width : width = height : height = t
            End If
            Dim left = Twips(Pick(setup, defaults, "LeftMargin"))
            Dim right = Twips(Pick(setup, defaults, "RightMargin"))
            rtf.Append("\pgwsxn").Append(width).Append("\pghsxn").Append(height)
            If landscape Then rtf.Append("\lndscpsxn")
            rtf.Append("\marglsxn").Append(left).Append("\margrsxn").Append(right)
            rtf.Append("\margtsxn").Append(Twips(Pick(setup, defaults, "TopMargin"))).Append("\margbsxn").Append(Twips(Pick(setup, defaults, "BottomMargin")))
            Return Math.Max(width - left - right, 1440)
        End Function

        Private Shared Function Pick(setup As M.PageSetup, defaults As M.PageSetup, name As String) As M.Unit
            Return DirectCast(If(setup.IsNull(name), defaults.GetValue(name), setup.GetValue(name)), M.Unit)
        End Function

        Private Shared Function Twips(u As M.Unit) As Integer
            If u.IsEmpty Then Return 0
            Return CInt(Math.Round(u.Point * 20))
        End Function

        Private Sub WriteElements(rtf As StringBuilder, elements As M.DocumentElements, width As Integer, inTable As Boolean)
            For i = 0 To elements.Count - 1
                Dim element = elements(i)
                If TypeOf element Is M.Paragraph Then
                    WriteParagraph(rtf, DirectCast(element, M.Paragraph), inTable)
                ElseIf TypeOf element Is MT.Table Then
                    WriteTable(rtf, DirectCast(element, MT.Table), width)
                ElseIf TypeOf element Is MSh.TextFrame Then
                    ' A text frame's contents are written inline in the text flow without its
                    ' position or size, while MigraDoc's renderer places it as a shape.
                    WriteElements(rtf, DirectCast(element, MSh.TextFrame).Elements, width, inTable)
                End If
            Next
        End Sub

        Private Sub WriteParagraph(rtf As StringBuilder, paragraph As M.Paragraph, inTable As Boolean)
            rtf.Append("\pard")
            If inTable Then rtf.Append("\intbl")
            If Not paragraph.Format.IsNull("Alignment") Then
                Select Case paragraph.Format.Alignment
                    Case M.ParagraphAlignment.Center : rtf.Append("\qc")
                    Case M.ParagraphAlignment.Right : rtf.Append("\qr")
                    Case M.ParagraphAlignment.Justify : rtf.Append("\qj")
                End Select
            End If
            rtf.Append("{")
            WriteFont(rtf, paragraph.Format.Font)
            rtf.Append(" ")
            WriteInline(rtf, paragraph.Elements)
            rtf.Append("}")
            If Not inTable Then rtf.Append("\par").AppendLine()
        End Sub

        ''' <summary>
        ''' Only bold, italic, underline, size and superscript set directly on the text are written;
        ''' styles, font names, colours, borders, indents, spacing and tab stops, which MigraDoc's
        ''' renderer keeps, are dropped.
        ''' </summary>
        Private Sub WriteFont(rtf As StringBuilder, font As M.Font)
            If font Is Nothing Then Return
            If Not font.IsNull("Bold") Then rtf.Append(If(font.Bold, "\b", "\b0"))
            If Not font.IsNull("Italic") Then rtf.Append(If(font.Italic, "\i", "\i0"))
            If Not font.IsNull("Underline") Then rtf.Append(If(font.Underline = M.Underline.None, "\ul0", "\ul"))
            If Not font.IsNull("Size") AndAlso Not font.Size.IsEmpty Then rtf.Append("\fs").Append(CInt(Math.Round(font.Size.Point * 2)))
            If Not font.IsNull("Superscript") AndAlso font.Superscript Then rtf.Append("\super")
        End Sub

        Private Sub WriteInline(rtf As StringBuilder, elements As M.ParagraphElements)
            If elements Is Nothing Then Return
            For i = 0 To elements.Count - 1
                Dim element = elements(i)
                If TypeOf element Is M.Text Then
                    rtf.Append(Escape(DirectCast(element, M.Text).Content))
                ElseIf TypeOf element Is M.FormattedText Then
                    Dim ft = DirectCast(element, M.FormattedText)
                    rtf.Append("{")
                    WriteFont(rtf, ft.Font)
                    rtf.Append(" ")
                    WriteInline(rtf, ft.Elements)
                    rtf.Append("}")
                ElseIf TypeOf element Is M.Hyperlink Then
                    ' A hyperlink becomes its plain text, without the link field that MigraDoc's
                    ' renderer writes.
                    WriteInline(rtf, DirectCast(element, M.Hyperlink).Elements)
                ElseIf TypeOf element Is M.Character Then
                    ' The program's text gives tabs and line breaks only (AddText, AddTab, AddLineBreak).
                    rtf.Append(If(DirectCast(element, M.Character).SymbolName = M.SymbolName.Tab, "\tab ", "\line "))
                ElseIf TypeOf element Is M.Fields.PageField Then
                    rtf.Append("{\field{\*\fldinst PAGE}{\fldrslt 1}}")
                ElseIf TypeOf element Is M.Fields.SectionPagesField Then
                    rtf.Append("{\field{\*\fldinst SECTIONPAGES}{\fldrslt 1}}")
                End If
            Next
        End Sub

        Private Sub WriteTable(rtf As StringBuilder, table As MT.Table, width As Integer)
            Dim edges As New List(Of Integer)
            Dim x = 0
            For c = 0 To table.Columns.Count - 1
                Dim w = table.Columns(c).Width
                x += If(w.IsEmpty, width \ Math.Max(table.Columns.Count, 1), Twips(w))
                edges.Add(x)
            Next
            For r = 0 To table.Rows.Count - 1
                Dim row = table.Rows(r)
                ' Rows carry only cell edges and a fixed gap, so borders, shading, row heights and
                ' vertical alignment, which MigraDoc's renderer writes, are left out.
                rtf.Append("\trowd\trgaph70")
                Dim c = 0
                While c < row.Cells.Count
                    Dim last = Math.Min(c + Math.Max(row.Cells(c).MergeRight, 0), edges.Count - 1)
                    rtf.Append("\cellx").Append(edges(last))
                    c = last + 1
                End While
                rtf.AppendLine()
                c = 0
                While c < row.Cells.Count
                    Dim cell = row.Cells(c)
                    If cell.Elements.Count = 0 Then rtf.Append("\pard\intbl")
                    WriteElements(rtf, cell.Elements, width, True)
                    rtf.Append("\cell").AppendLine()
                    c += Math.Max(cell.MergeRight, 0) + 1
                End While
                rtf.Append("\row").AppendLine()
            Next
            rtf.Append("\pard").AppendLine()
        End Sub

        ' RTF text: backslash and braces escaped, line ends as \line, letters beyond ASCII as \uN?.
        Private Shared Function Escape(text As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Dim sb As New StringBuilder()
            For Each ch In text
                Select Case ch
                    Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(ch)
                    Case ChrW(10) : sb.Append("\line ")
                    Case ChrW(13)
                    Case ChrW(9) : sb.Append("\tab ")
                    Case Else
                        If AscW(ch) < 128 AndAlso AscW(ch) >= 32 Then
                            sb.Append(ch)
                        ElseIf AscW(ch) >= 128 Then
                            sb.Append("\u").Append(CShort(If(AscW(ch) > 32767, AscW(ch) - 65536, AscW(ch)))).Append("?")
                        End If
                End Select
            Next
            Return sb.ToString()
        End Function
    End Class

End Namespace
