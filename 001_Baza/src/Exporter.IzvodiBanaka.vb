' Builds a bank-statement report as a MigraDoc document and saves it as PDF or RTF. Page
' orientation and size come from the printer settings, fonts come from the invoice template and
' the operator options, and styles come from DefinirajStilove. The rows of kPrintanje.Tablica are
' the statements. The rows of kPrintanje.TablicaArtikli are their transaction lines, linked by
' IDIzvod. Each statement becomes one four-column bordered table: a three-row heading block, four
' rows per transaction and two total rows. The file is rendered last and opened with
' OtvoriDatoteku.
Imports System.IO
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Shapes.Charts


Partial Public Class Exporter
    Implements IDisposable

#Region "Izvodi"
    ''' <summary>
    ''' file_format 0 renders PDF and any other value renders RTF. When _SveNaJednu is True, all
    ''' statements share one section and one header, otherwise each statement starts its own section
    ''' with its own header. Returns True after the file is saved and opened, or False after any
    ''' error has been shown to the user.
    ''' </summary>
    Public Function ExportIzvodiBanaka(ByVal _filename As String, ByVal file_format As Integer, ByVal _SveNaJednu As Boolean, ByVal _PostavkePrintera As PrinterSettings, kPrintanje As Printanje) As Boolean
        Dim doc As New Document
        doc.Info.Author = "inFarkturiranje"
        doc.Info.Comment = "inFarkturiranje 1.0" & vbNewLine & "http://www.invoicing-app.example"

        ' Orientation is taken straight from the printer, so the paper-kind mapping below only has
        ' to pick the base format.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then     'provjeri je li postavljen landscape
            doc.DefaultPageSetup.Orientation = Orientation.Landscape
        Else
            doc.DefaultPageSetup.Orientation = Orientation.Portrait
        End If

        ' Rotated, transverse and extra variants collapse onto their base MigraDoc format because
        ' orientation is set separately. A paper kind not listed here matches no case and leaves
        ' PageFormat unchanged.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case PaperKind.A4, PaperKind.A4Extra, PaperKind.A4Rotated, PaperKind.A4Small, PaperKind.A4Transverse, PaperKind.A4Plus
                doc.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2 : doc.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3Rotated, PaperKind.A3, PaperKind.A3Extra, PaperKind.A3ExtraTransverse, PaperKind.A3Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Rotated, PaperKind.A5Extra, PaperKind.A5Transverse
                doc.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                doc.DefaultPageSetup.PageFormat = PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Extra, PaperKind.B5JisRotated, PaperKind.B5Transverse, PaperKind.B5Envelope
                doc.DefaultPageSetup.PageFormat = PageFormat.B5
            Case PaperKind.Legal, PaperKind.LegalExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterPlus, PaperKind.LetterExtraTransverse, PaperKind.LetterRotated, PaperKind.LetterSmall, PaperKind.LetterTransverse, PaperKind.LetterExtra
                doc.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Standard11x17 : doc.DefaultPageSetup.PageFormat = PageFormat.P11x17
            Case PaperKind.Ledger : doc.DefaultPageSetup.PageFormat = PageFormat.Ledger

        End Select

        Dim _SirinaPapira As Unit, _VisinaPapira As Unit
        ' Width and height are read back for the chosen format so that the page size is set
        ' explicitly and can be used for the table width below.
        MigraDoc.DocumentObjectModel.PageSetup.GetPageSize(doc.DefaultPageSetup.PageFormat, _SirinaPapira, _VisinaPapira)       'dohvati visinu i sirinu odabranog papira

        doc.DefaultPageSetup.PageHeight = _VisinaPapira     'postavi visinu papira
        doc.DefaultPageSetup.PageWidth = _SirinaPapira      'postavi širinu papira
        '-----------------------------------------------------------------------------------------------

        Dim vFontHeader As New Font(bPredlozakFaktura.FakturaFontV.Name, bPredlozakFaktura.FakturaFontV.Size)
        ' The header font copies every style flag of the template header font, and its ARGB colour
        ' comes from the template header colour.
        vFontHeader.Bold = bPredlozakFaktura.FakturaFontV.Bold
        vFontHeader.Underline = bPredlozakFaktura.FakturaFontV.Underline
        vFontHeader.Italic = bPredlozakFaktura.FakturaFontV.Italic
        vFontHeader.Color = New Color(bPredlozakFaktura.FakturaBojaHeader.A, bPredlozakFaktura.FakturaBojaHeader.R, bPredlozakFaktura.FakturaBojaHeader.G, bPredlozakFaktura.FakturaBojaHeader.B)

        Dim vFontBody As New Font(bOpcijeOperater.IzvjestajFontV.Name, bOpcijeOperater.IzvjestajFontV.Size)
        vFontBody.Bold = bOpcijeOperater.IzvjestajFontV.Bold
        vFontBody.Underline = bOpcijeOperater.IzvjestajFontV.Underline
        vFontBody.Italic = bOpcijeOperater.IzvjestajFontV.Italic
        vFontBody.Color = Colors.Black

        ' The small body font is fixed at 8 points whatever size IzvjestajFontM has. Its bold
        ' variant on the next font keeps the configured size, so labels and values can differ in
        ' size.
        Dim vFontBodySitno As New Font(bOpcijeOperater.IzvjestajFontM.Name, 8)
        vFontBodySitno.Bold = bOpcijeOperater.IzvjestajFontM.Bold
        vFontBodySitno.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        vFontBodySitno.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        vFontBodySitno.Color = Colors.Black

        Dim vFontBodySitnoBold As New Font(bOpcijeOperater.IzvjestajFontM.Name, bOpcijeOperater.IzvjestajFontM.Size)
        vFontBodySitnoBold.Bold = True
        vFontBodySitnoBold.Underline = bOpcijeOperater.IzvjestajFontM.Underline
        vFontBodySitnoBold.Italic = bOpcijeOperater.IzvjestajFontM.Italic
        vFontBodySitnoBold.Color = Colors.Black

        ' The footer font follows the template footer font and colour, and it is only passed on to
        ' DefinirajStilove.
        Dim vFontFooter As New Font(bPredlozakFaktura.FakturaFontF.Name, bPredlozakFaktura.FakturaFontF.Size)
        vFontFooter.Bold = bPredlozakFaktura.FakturaFontF.Bold
        vFontFooter.Underline = bPredlozakFaktura.FakturaFontF.Underline
        vFontFooter.Italic = bPredlozakFaktura.FakturaFontF.Italic
        vFontFooter.Color = New Color(bPredlozakFaktura.FakturaBojaFooter.A, bPredlozakFaktura.FakturaBojaFooter.R, bPredlozakFaktura.FakturaBojaFooter.G, bPredlozakFaktura.FakturaBojaFooter.B)

        ' The styles referenced by name later ("Table", "Heading1") are looked up in the
        ' document's style collection, so this call must come before any table or paragraph is
        ' given a style.
        DefinirajStilove(doc, _PostavkePrintera, vFontHeader, vFontBodySitno, vFontFooter)      'dodaj stilove u document objekt

        '-----------------------------------------------------------------------------------------------
        Dim _SirinaTabele As Double     'ukupna širina stranice za tablu
        ' GetPageSize gives the format's portrait size, so in landscape the long side is
        ' _VisinaPapira. For example, A4 landscape gives 297 mm minus the left and right margins.
        If _PostavkePrintera.DefaultPageSettings.Landscape = True Then _SirinaTabele = _VisinaPapira.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter) Else _SirinaTabele = _SirinaPapira.Millimeter - (doc.DefaultPageSetup.RightMargin.Millimeter + doc.DefaultPageSetup.LeftMargin.Millimeter)

        doc.Info.Title = "Izvodi"
        doc.Info.Subject = "Izvodi"
        doc.Info.Author = "inFarkturiranje"
        '-----------------------------------------------------------------------------------------------
        Dim vTM As New TextMeasurement(vFontBodySitno)
        Dim _1 As Double = 0
        ' The first column is as wide as the label "Datum valute :" in the small font, with one
        ' letter of padding on each side. That label is the widest text in column 0, and its value
        ' is pushed to a new line, so only the label has to fit.
        _1 += vTM.MeasureString("A" & "Datum valute :" & "A", UnitType.Millimeter).Width

        ' The remaining width is split into four equal parts: column 1 gets two parts and columns
        ' 2 and 3 get one each. For example, a 170 mm table with a 30 mm first column gives t_3_5
        ' = 35, so the columns are 30, 70, 35 and 35 mm, which add up to 170.
        Dim t_3_5 As Double = (_SirinaTabele - _1) / 4

        ' The measurer is switched to the header font before FakturaHeader receives it, so the
        ' header text is measured in the font it is drawn with.
        vTM.Font = vFontHeader.Clone

        Dim vSection As Section = Nothing
        ' In single-section mode the header is added once. The section's top margin is set to the
        ' height FakturaHeader returns, in millimetres, so the body starts below the header.
        If _SveNaJednu = True Then
            vSection = doc.AddSection      'dodaj sekciju
            Dim _header As Double = FakturaHeader(vSection, vTM, _SirinaTabele)       'Header
            vSection.PageSetup.TopMargin = Unit.FromMillimeter(_header)

        End If


        'Stampanje u sekcijama
        Dim rows_izvod() As DataRow = kPrintanje.Tablica.Select()
        For i As Integer = 0 To rows_izvod.Length - 1
            ' In per-statement mode every statement opens a new section, which starts on a new
            ' page and repeats the header and margin calculation.
            If _SveNaJednu = False Then
                vSection = doc.AddSection      'dodaj sekciju
                Dim _header2 As Double = FakturaHeader(vSection, vTM, _SirinaTabele)       'Header
                vSection.PageSetup.TopMargin = Unit.FromMillimeter(_header2)
            End If

            ' Two empty paragraphs leave vertical space between the header or the previous table
            ' and this statement's table.
            Dim vParagraph As Paragraph = vSection.AddParagraph
            vParagraph = vSection.AddParagraph


            'izvodjenje reda sa opisom izvatka....

            Dim row_ind As DataRow = rows_izvod(i)

            ' Each statement gets its own table. vRadniTable is the index of the column currently
            ' being filled, and it is reset before each row.
            Dim vTable As Table = vSection.AddTable
            vTable.Style = "Table"

            Dim vRadniTable As Integer

            '-----------------------------------------------------------------------------------------------

            Dim v = vTable.Columns

            vTable.AddColumn(Unit.FromMillimeter(_1))
            vTable.AddColumn(Unit.FromMillimeter(t_3_5 * 2))
            vTable.AddColumn(Unit.FromMillimeter(t_3_5))
            vTable.AddColumn(Unit.FromMillimeter(t_3_5))

            vRadniTable = 0

            '*******  Red Izvodi **************************************************************************************************
            Dim vRow As Row = vTable.AddRow
            ' KeepWith 3 on the first row, 2 on the second and 1 on the third tie the statement's
            ' heading rows to each other and to the first row after them, so the heading block is
            ' never split across pages.
            vRow.Format.SpaceBefore = Unit.FromMillimeter(5)
            vRow.KeepWith = 3           'ne prekidaj red stranicom
            vRow.Format.Font = vFontBodySitno.Clone

            vRow.VerticalAlignment = VerticalAlignment.Center     'vertikalno poravnano
            '-----------------------------------------------------------------------------------------------
            Dim cell As Cell = vRow.Cells(vRadniTable)
            vParagraph = cell.AddParagraph("Izvadak broj : ")     'Upiši tekst
            vParagraph.AddFormattedText(row_ind("RedniBroj").ToString(), vFontBodySitnoBold.Clone)
            ' MergeRight 3 spans all four columns, so the statement number sits on a full-width
            ' line.
            cell.MergeRight = 3               'povezivanje ćelija
            vParagraph.Style = "Heading1"
            '-----------------------------------------------------------------------------------------------

            Dim vRow_2 As Row = vTable.AddRow()
            vRow_2.KeepWith = 2           'ne prekidaj red stranicom
            vRow_2.Format.Font = vFontBodySitno.Clone

            vRow_2.VerticalAlignment = VerticalAlignment.Center     'vertikalno poravnano
            '-----------------------------------------------------------------------------------------------

            cell = vRow_2.Cells(vRadniTable)
            vParagraph = cell.AddParagraph("Datum izvatka : ")     'Upiši tekst
            ' Dates are written as day.month.year with dots, and amounts with "N2" get two
            ' decimals and group separators of the current culture.
            vParagraph.AddFormattedText(Format(row_ind("DatumIzvadka"), "dd.MM.yyyy"), vFontBodySitnoBold.Clone)
            ' Each heading row is split into two halves: columns 0–1 hold the date or account, and
            ' columns 2–3 hold the opening or closing balance.
            cell.MergeRight = 1               'povezivanje ćelija

            cell = vRow_2.Cells(2)
            vParagraph = cell.AddParagraph("Početno stanje računa : ")     'Upiši tekst
            vParagraph.AddFormattedText(Format(row_ind("PocetnoStanje"), "N2"), vFontBodySitnoBold.Clone)
            cell.MergeRight = 1               'povezivanje ćelija

            '-----------------------------------------------------------------------------------------------
            Dim vRow_3 As Row = vTable.AddRow()
            vRow_3.KeepWith = 1           'ne prekidaj red stranicom
            vRow_3.Format.Font = vFontBodySitno.Clone

            vRow_3.VerticalAlignment = VerticalAlignment.Center     'vertikalno poravnano
            '-----------------------------------------------------------------------------------------------

            cell = vRow_3.Cells(vRadniTable)
            vParagraph = cell.AddParagraph("VBDI - broj računa : ")     'Upiši tekst
            vParagraph.AddFormattedText(row_ind("BrojRacun").ToString(), vFontBodySitnoBold.Clone)
            cell.MergeRight = 1               'povezivanje ćelija


            cell = vRow_3.Cells(2)
            vParagraph = cell.AddParagraph("Završno stanje računa : ")     'Upiši tekst
            vParagraph.AddFormattedText(Format(row_ind("ZavrsnoStanje"), "N2"), vFontBodySitnoBold.Clone)
            cell.MergeRight = 1               'povezivanje ćelija


            ' SpaceAfter on the last heading row separates the statement block from its
            ' transaction rows.
            vRow_3.Format.SpaceAfter = Unit.FromMillimeter(2)       'udaljenost između redova
            '------------------------------------------------------------------------------------------------------------------------

            '******************* Artikli *********************************************************************************
            Dim rowsIndArtikl() As DataRow = kPrintanje.TablicaArtikli.Select("IDIzvod = " & row_ind("ID").ToString(), "rbr ASC")
            For a As Integer = 0 To rowsIndArtikl.Length - 1
                Dim rowInd_Art As DataRow = rowsIndArtikl(a)

                vRadniTable = 0

                'dodavanje slijedećih redova
                Dim vRow_Art As Row = vTable.AddRow
                ' The first three rows of a transaction have KeepWith 1 and the fourth has none.
                ' The chain keeps the four rows of one transaction on the same page, while a page
                ' break may still fall between transactions.
                vRow_Art.KeepWith = 1           'ne prekidaj red stranicom
                vRow_Art.Format.Font = vFontBodySitno.Clone

                cell = vRow_Art.Cells(vRadniTable)
                vParagraph = cell.AddParagraph("Rbr : ")
                vParagraph.AddFormattedText(rowInd_Art("rbr").ToString(), vFontBodySitnoBold.Clone)

                vRadniTable += 1
                cell = vRow_Art.Cells(vRadniTable)
                cell.AddParagraph("Opis transakcije :")

                vRadniTable += 1
                cell = vRow_Art.Cells(vRadniTable)
                cell.AddParagraph("Uplatitelj/Primatelj :")
                ' The partner label covers columns 2–3, matching the merge of the partner value in
                ' the next row.
                cell.MergeRight = 1

                'dodavanje slijedećih redova
                vRadniTable = 0
                Dim vRow_Art2 As Row = vTable.AddRow
                vRow_Art2.KeepWith = 1           'ne prekidaj red stranicom
                vRow_Art2.Format.Font = vFontBodySitno.Clone

                cell = vRow_Art2.Cells(vRadniTable)
                vParagraph = cell.AddParagraph("Datum valute : ")
                ' The line break puts the value date under its label. This is why the width of
                ' column 0 was measured from the label alone.
                vParagraph.AddLineBreak()
                vParagraph.AddFormattedText(Format(rowInd_Art("DatumValute"), "dd.MM.yyyy"), vFontBodySitnoBold.Clone)
                vRadniTable += 1
                cell = vRow_Art2.Cells(vRadniTable)
                ' The transaction description sits in the wide column 1, and the partner text
                ' fills the merged columns 2–3 beside it.
                vParagraph = cell.AddParagraph(rowInd_Art("Opis").ToString())
                vParagraph.Format.Font = vFontBodySitnoBold.Clone


                vRadniTable += 1
                cell = vRow_Art2.Cells(vRadniTable)
                vParagraph = cell.AddParagraph(rowInd_Art("PartnerGenerirano").ToString())
                vParagraph.Format.Font = vFontBodySitnoBold.Clone

                cell.MergeRight = 1

                'dodavanje slijedećih redova
                vRadniTable = 0
                Dim vRow_Art3 As Row = vTable.AddRow
                vRow_Art3.KeepWith = 1           'ne prekidaj red stranicom
                vRow_Art3.Format.Font = vFontBodySitno.Clone

                cell = vRow_Art3.Cells(vRadniTable)
                vParagraph = cell.AddParagraph("Poz.na br. zaduženja : ")
                vParagraph.AddFormattedText(rowInd_Art("BrojZaduzenje").ToString(), vFontBodySitnoBold.Clone)

                cell.MergeRight = 1

                ' Column 0 was merged with column 1, so filling continues at index 2 for the debit
                ' and credit labels.
                vRadniTable = 2

                cell = vRow_Art3.Cells(vRadniTable)
                vParagraph = cell.AddParagraph("Duguje :")

                vRadniTable += 1
                cell = vRow_Art3.Cells(vRadniTable)
                vParagraph = cell.AddParagraph("Potražuje :")


                'dodavanje slijedećih redova
                vRadniTable = 0
                Dim vRow_Art4 As Row = vTable.AddRow
                vRow_Art4.Format.Font = vFontBodySitno.Clone

                cell = vRow_Art4.Cells(vRadniTable)
                vParagraph = cell.AddParagraph("Poz.na br. odobrenja : ")
                vParagraph.AddFormattedText(rowInd_Art("BrojOdobrenje").ToString(), vFontBodySitnoBold.Clone)

                cell.MergeRight = 1

                vRadniTable = 2

                cell = vRow_Art4.Cells(vRadniTable)
                ' A field converted to an empty string (for example a DBNull value) prints "---"
                ' instead of an amount. Isplata goes under the debit label in column 2 and Uplata
                ' under the credit label in column 3.
                If rowInd_Art("Isplata").ToString.Length > 0 Then
                    vParagraph = cell.AddParagraph(Format(rowInd_Art("Isplata"), "N2"))
                    vParagraph.Format.Font = vFontBodySitnoBold.Clone
                Else
                    vParagraph = cell.AddParagraph("---")
                End If

                vParagraph.Format.Alignment = ParagraphAlignment.Right

                vRadniTable += 1
                cell = vRow_Art4.Cells(vRadniTable)
                If rowInd_Art("Uplata").ToString.Length > 0 Then
                    vParagraph = cell.AddParagraph(Format(rowInd_Art("Uplata"), "N2"))
                    vParagraph.Format.Font = vFontBodySitnoBold.Clone
                Else
                    vParagraph = cell.AddParagraph("---")
                End If
                vParagraph.Format.Alignment = ParagraphAlignment.Right

                ' A thin bottom border on the last row of each transaction separates it from the
                ' next one.
                vRow_Art4.Borders.Bottom.Width = 0.5

                ' One millimetre of space after the border keeps the next transaction's first row
                ' off the line.
                vRow_Art4.Format.SpaceAfter = Unit.FromMillimeter(1)
            Next

            vRadniTable = 0
            'dodavanje slijedećih redova
            Dim vRow_UkupnoUplata As Row = vTable.AddRow
            ' KeepWith 1 keeps the payments total on the same page as the withdrawals total that
            ' follows.
            vRow_UkupnoUplata.KeepWith = 1           'ne prekidaj red stranicom
            vRow_UkupnoUplata.Format.Font = vFontBodySitnoBold.Clone

            cell = vRow_UkupnoUplata.Cells(vRadniTable)
            vParagraph = cell.AddParagraph("UKUPNO UPLATA :")
            ' The label spans columns 0–2 and is right-aligned, so it ends next to the amount in
            ' column 3.
            cell.MergeRight = 2
            vParagraph.Format.Alignment = ParagraphAlignment.Right

            vRadniTable = 3
            cell = vRow_UkupnoUplata.Cells(vRadniTable)
            vParagraph = cell.AddParagraph(Format(row_ind("UkupnoUplata"), "N2"))
            vParagraph.Format.Alignment = ParagraphAlignment.Right


            '-----------------------------------------------------------------------------------------------
            vRadniTable = 0
            'dodavanje slijedećih redova
            Dim vRow_UkupnoIsplata As Row = vTable.AddRow
            vRow_UkupnoIsplata.Format.Font = vFontBodySitnoBold.Clone

            cell = vRow_UkupnoIsplata.Cells(vRadniTable)
            vParagraph = cell.AddParagraph("UKUPNO ISPLATA :")
            cell.MergeRight = 2
            vParagraph.Format.Alignment = ParagraphAlignment.Right

            vRadniTable = 3
            cell = vRow_UkupnoIsplata.Cells(vRadniTable)
            vParagraph = cell.AddParagraph(Format(row_ind("UkupnoIsplata"), "N2"))
            vParagraph.Format.Alignment = ParagraphAlignment.Right
            '-----------------------------------------------------------------------------------------------

            vTable.SetEdge(0, 0, vTable.Columns.Count, 1, Edge.Top, BorderStyle.Single, 1.5)
            vTable.SetEdge(0, 2, vTable.Columns.Count, 1, Edge.Bottom, BorderStyle.Single, 1)
            ' Rows.Count - 2 is the first total row. For example, one transaction gives 3 + 4 + 2
            ' = 9 rows, so the line is drawn above row 7, and the side borders below cover the 7
            ' rows from 0 to 6 but leave out the two total rows.
            vTable.SetEdge(0, vTable.Rows.Count - 2, vTable.Columns.Count, 1, Edge.Top, BorderStyle.Single, 1)
            vTable.SetEdge(0, 0, vTable.Columns.Count, vTable.Rows.Count - 2, Edge.Left, BorderStyle.Single, 1.5)
            vTable.SetEdge(0, 0, vTable.Columns.Count, vTable.Rows.Count - 2, Edge.Right, BorderStyle.Single, 1.5)


            ' Two empty paragraphs after the table separate consecutive statements in
            ' single-section mode.
            vParagraph = vSection.AddParagraph
            vParagraph = vSection.AddParagraph

        Next

        Try
            ' Any existing file at the target path is deleted first. If the file is locked, the
            ' exception is caught below and the method returns False.
            If File.Exists(_filename) = True Then File.Delete(_filename)

            If file_format = 0 Then
                ' Passing True to PdfDocumentRenderer makes it embed text as Unicode, so non-ASCII
                ' letters in labels and data render correctly.
                Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True)
                renderer.Document = doc
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                Dim rtf As MigraDoc.RtfRendering.RtfDocumentRenderer = New MigraDoc.RtfRendering.RtfDocumentRenderer
                ' The RTF renderer writes the document straight to the file. Nothing is passed as
                ' the working directory.
                rtf.Render(doc, _filename, Nothing)
            End If

            ' The saved file is opened right after rendering, and True is returned only if both
            ' the save and the open succeed.
            OtvoriDatoteku(_filename)
            Return True
        Catch ex As Exception
            ' Every failure, from deleting the file to rendering or opening it, is reported
            ' through a message box rather than rethrown.
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
#End Region

End Class
