' Builds offer documents from the rows of a printing table, one MigraDoc section per offer, and
' writes them all to a single PDF or RTF file. Page format, orientation, fonts and the usable text
' width are worked out once and reused for every section. For each offer the loop picks the output
' language and currency, places the recipient and date blocks side by side, and adds the numbered
' title, an optional PDF417 barcode, the article table with optional converted-currency and note
' rows, totals, tax recap, stamp, signature and footer. Barcode images go to the temp folder and
' are deleted in the Finally block whether or not rendering succeeds. Option Compare Text makes
' string = comparisons and Select Case on strings in this file case-insensitive.
Option Compare Text

Imports System.Text
Imports System.Drawing.Printing
Imports MigraDoc.DocumentObjectModel
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports MigraDoc.Rendering
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.RtfRendering
Imports System.IO

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns True once the file is rendered and saved, and False after showing the exception
    ''' message. kPrintanje.Tablica gives one row per offer, TablicaArtikli the article lines and
    ''' TablicaArtikli1 the tax recap, all matched to the offer through IDFakture. file_format 0
    ''' selects PDF and any other value RTF. _IspisUOsnovnojValuti moves an export offer into its
    ''' own currency only when it equals 2. pokreni opens the finished file.
    ''' </summary>
    Public Function ExportPonude(ByVal _filename As String, file_format As Integer, _IspisUOsnovnomJeziku As Boolean, _IspisUOsnovnojValuti As Byte, _IspisPDF417 As Boolean, ByVal _PostavkePrintera As PrinterSettings, ByVal kPrintanje As Printanje, Optional pokreni As Boolean = True) As Boolean
        Dim RowFaktura As DataRow = Nothing
        ' Temp paths of the barcode images written during the loop. Images are added to the
        ' document by path and read only at render time, so the files must stay on disk until the
        ' Finally block at the end.
        Dim barkodPutanje As New System.Collections.Generic.List(Of String)
        Dim _Dokument As New Document()
        _Dokument.Info.Author = "inFarkturiranje"
        _Dokument.Info.Comment = "inFarkturiranje 1.0" & ControlChars.NewLine & "http://www.quotes-app.example"


        ' A template orientation greater than -1 overrides the printer. Otherwise the printer's
        ' Landscape flag decides. Orientation is settled first because in landscape the usable
        ' width below is taken along the page height.
        If CInt(bPredlozakPonuda.DocumentOrientation) > -1 Then
            _Dokument.DefaultPageSetup.Orientation = bPredlozakPonuda.DocumentOrientation
        Else
            ' The printer's DefaultPageSettings are consulted only when the template leaves
            ' orientation open.
            If _PostavkePrintera.DefaultPageSettings.Landscape Then
                _Dokument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
            Else
                _Dokument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
            End If
        End If

        ' Maps the printer's paper kind to a MigraDoc page format. Rotated, transverse, extra,
        ' small and plus variants collapse onto their base format, because orientation is set
        ' separately above.
        Select Case _PostavkePrintera.DefaultPageSettings.PaperSize.Kind
            Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A4
            Case PaperKind.A2
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A2
            Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A3
            Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A5
            Case PaperKind.A6, PaperKind.A6Rotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.A6
            Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.B5
            Case PaperKind.Ledger
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.Ledger
            Case PaperKind.Legal, PaperKind.LegalExtra
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.Legal
            Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.Letter
            Case PaperKind.Standard11x17
                _Dokument.DefaultPageSetup.PageFormat = PageFormat.P11x17
            ' For Tabloid, Statement, Executive, B4 and the kinds on the next Case no format is
            ' assigned. The document keeps the page format it already had, and GetPageSize below
            ' reads that one.
            Case PaperKind.Tabloid
            Case PaperKind.Statement
            Case PaperKind.Executive
            Case PaperKind.B4
            Case PaperKind.Folio, PaperKind.Quarto, PaperKind.Standard10x14, PaperKind.TabloidExtra, PaperKind.APlus, PaperKind.BPlus, PaperKind.JapaneseDoublePostcard, PaperKind.JapaneseEnvelopeKakuNumber2, PaperKind.JapaneseEnvelopeKakuNumber3, PaperKind.JapaneseEnvelopeChouNumber3, PaperKind.JapaneseEnvelopeChouNumber4, PaperKind.B4JisRotated, PaperKind.JapanesePostcardRotated, PaperKind.JapaneseDoublePostcardRotated
        End Select
        Dim width As Unit
        Dim height As Unit
        ' GetPageSize fills width and height for the chosen format. They become the default page
        ' size and are kept for the usable-width calculation further down.
        PageSetup.GetPageSize(_Dokument.DefaultPageSetup.PageFormat, width, height)
        _Dokument.DefaultPageSetup.PageHeight = height
        _Dokument.DefaultPageSetup.PageWidth = width

        ' Main text font: the template font plus the header colour. Each font below is built the
        ' same way, with the colour taken from the template's A, R, G and B parts in the order
        ' that MigraDoc's Color constructor expects them.
        Dim Font As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontV.Name, bPredlozakPonuda.PonudaFontV.Size)
        Font.Bold = bPredlozakPonuda.PonudaFontV.Bold
        Font.Underline = bPredlozakPonuda.PonudaFontV.Underline
        Font.Italic = bPredlozakPonuda.PonudaFontV.Italic
        Font.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaHeader.A, bPredlozakPonuda.PonudaBojaHeader.R, bPredlozakPonuda.PonudaBojaHeader.G, bPredlozakPonuda.PonudaBojaHeader.B)

        ' Article table font, coloured with the content colour and used for the cells and the
        ' recap rows.
        Dim FontTablica As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size)
        FontTablica.Bold = bPredlozakPonuda.PonudaFontM.Bold
        FontTablica.Underline = bPredlozakPonuda.PonudaFontM.Underline
        FontTablica.Italic = bPredlozakPonuda.PonudaFontM.Italic
        FontTablica.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)

        ' Smaller font used only for an article's note row.
        Dim FontTablicaMalo As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontDodatno.Name, bPredlozakPonuda.PonudaFontDodatno.Size)
        FontTablicaMalo.Bold = bPredlozakPonuda.PonudaFontDodatno.Bold
        FontTablicaMalo.Underline = bPredlozakPonuda.PonudaFontDodatno.Underline
        FontTablicaMalo.Italic = bPredlozakPonuda.PonudaFontDodatno.Italic
        FontTablicaMalo.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaFontDodatnoBoja.A, bPredlozakPonuda.PonudaFontDodatnoBoja.R, bPredlozakPonuda.PonudaFontDodatnoBoja.G, bPredlozakPonuda.PonudaFontDodatnoBoja.B)


        ' Column header font. It has the table font's face and size but is always bold, and it is
        ' used for the header row, the recap headings and as the seed of the totals font.
        Dim FontTablicaZaglavlje As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size)
        FontTablicaZaglavlje.Bold = True
        FontTablicaZaglavlje.Underline = bPredlozakPonuda.PonudaFontM.Underline
        FontTablicaZaglavlje.Italic = bPredlozakPonuda.PonudaFontM.Italic
        FontTablicaZaglavlje.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)

        ' Title font, always bold. It is also used for the recipient and date blocks, and it is
        ' the measuring font while their sizes are taken.
        Dim FontNaslov As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontNaslov.Name, bPredlozakPonuda.PonudaFontNaslov.Size)
        FontNaslov.Bold = True
        FontNaslov.Underline = bPredlozakPonuda.PonudaFontNaslov.Underline
        FontNaslov.Italic = bPredlozakPonuda.PonudaFontNaslov.Italic
        FontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaNaslov.A, bPredlozakPonuda.PonudaBojaNaslov.R, bPredlozakPonuda.PonudaBojaNaslov.G, bPredlozakPonuda.PonudaBojaNaslov.B)

        ' Footer font, passed on to DefinirajStilove and PonudaFooter.
        Dim FontFooter As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontF.Name, bPredlozakPonuda.PonudaFontF.Size)
        FontFooter.Bold = bPredlozakPonuda.PonudaFontF.Bold
        FontFooter.Underline = bPredlozakPonuda.PonudaFontF.Underline
        FontFooter.Italic = bPredlozakPonuda.PonudaFontF.Italic
        FontFooter.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaFooter.A, bPredlozakPonuda.PonudaBojaFooter.R, bPredlozakPonuda.PonudaBojaFooter.G, bPredlozakPonuda.PonudaBojaFooter.B)


        ' Totals font: a copy of the header font, so it keeps the table face and size, with bold
        ' removed unless the template asks for bold totals. The copy is needed so that turning
        ' bold off here does not change FontTablicaZaglavlje.
        Dim FontUkupnoVeliki As MigraDoc.DocumentObjectModel.Font = FontTablicaZaglavlje.Clone()
        If Not bPredlozakPonuda.PonudaUkupnoBold Then FontUkupnoVeliki.Bold = False

        ' The two fonts for values shown in the second currency, in article rows and in totals.
        ' Both take PonudaInoKombiniraniBoja, so they differ only in face, size and style.
        Dim FontInoKombinirani As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaInoKombiniraniFont.Name, bPredlozakPonuda.PonudaInoKombiniraniFont.Size)
        FontInoKombinirani.Bold = bPredlozakPonuda.PonudaInoKombiniraniFont.Bold
        FontInoKombinirani.Underline = bPredlozakPonuda.PonudaInoKombiniraniFont.Underline
        FontInoKombinirani.Italic = bPredlozakPonuda.PonudaInoKombiniraniFont.Italic
        FontInoKombinirani.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)

        Dim FontInoKombiniraniVeliki As MigraDoc.DocumentObjectModel.Font = New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaInoKombiniraniFontVeliki.Name, bPredlozakPonuda.PonudaInoKombiniraniFontVeliki.Size)
        FontInoKombiniraniVeliki.Bold = bPredlozakPonuda.PonudaInoKombiniraniFontVeliki.Bold
        FontInoKombiniraniVeliki.Underline = bPredlozakPonuda.PonudaInoKombiniraniFontVeliki.Underline
        FontInoKombiniraniVeliki.Italic = bPredlozakPonuda.PonudaInoKombiniraniFontVeliki.Italic
        FontInoKombiniraniVeliki.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)

        ' Document styles are defined from the main, table and footer fonts before any section is
        ' added, so every section inherits them.
        DefinirajStilove(_Dokument, _PostavkePrintera, Font, FontTablica, FontFooter)

        ' Page width depends on page orientation and margins.
        Dim PageWidth As Double
        ' PageWidth is the usable text width in millimetres. It drives image sizing, the recap
        ' columns and the stamp and signature positions in every section.
        If _Dokument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape Then
            ' With PonudaMargine set, the document's current default margins are kept. Otherwise
            ' the template's margins in centimetres are used.
            If bPredlozakPonuda.PonudaMargine Then
                ' GetPageSize returns the format's portrait width and height, so in landscape the
                ' usable width is taken along the height, less the left and right margins.
                PageWidth = height.Millimeter - (_Dokument.DefaultPageSetup.RightMargin.Millimeter + _Dokument.DefaultPageSetup.LeftMargin.Millimeter)
            Else
                ' The template's left and right margins, which each section gets below, are taken
                ' off.
                PageWidth = (height.Millimeter - (Unit.FromCentimeter(bPredlozakPonuda.PonudaMargineLijevo).Millimeter + Unit.FromCentimeter(bPredlozakPonuda.PonudaMargineDesno).Millimeter))
            End If
        Else
            If bPredlozakPonuda.PonudaMargine Then
                ' Portrait with PonudaMargine set: the page width minus the margins the document
                ' already has.
                PageWidth = (width.Millimeter - (_Dokument.DefaultPageSetup.RightMargin.Millimeter + _Dokument.DefaultPageSetup.LeftMargin.Millimeter))
            Else
                ' Portrait without PonudaMargine: the template margins become the document
                ' defaults before the width is taken. Example: a 210 mm page with a 2 cm left and
                ' 1.5 cm right margin leaves 210 - 35 = 175 mm.
                _Dokument.DefaultPageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakPonuda.PonudaMargineLijevo)
                _Dokument.DefaultPageSetup.RightMargin = Unit.FromCentimeter(bPredlozakPonuda.PonudaMargineDesno)
                PageWidth = (width.Millimeter - (_Dokument.DefaultPageSetup.RightMargin.Millimeter + _Dokument.DefaultPageSetup.LeftMargin.Millimeter))
            End If
        End If

        _Dokument.Info.Title = "Ponude"
        _Dokument.Info.Subject = "Ponude"
        _Dokument.Info.Author = "inFarkturiranje"

        ' One TextMeasurement serves every measuring step. Its Font is reassigned before each
        ' step, so any measurement reflects whichever font was set most recently; moving a
        ' measuring call means checking which font is active at that point.
        Dim measure As MigraDoc.DocumentObjectModel.TextMeasurement = New MigraDoc.DocumentObjectModel.TextMeasurement(Font)
        measure.Font = FontNaslov.Clone()


        ' Each offer row becomes its own section, so each offer starts on a new page and carries
        ' its own margins, header and footer.
        For indexFaktura As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1
            RowFaktura = kPrintanje.Tablica.Rows(indexFaktura)

            ' IspisNaVeliko starts True and is changed only when a non-base language is loaded
            ' below. nId starts as the base currency Id for the offer date and is switched to the
            ' offer's currency when one applies; it later decides the currency of the amount in
            ' words.
            Dim IspisNaVeliko As Boolean = True
            Dim nId As Integer = CInt(kGlavna.DajParametarOsnovneValute("Id", CDate(RowFaktura("Datum"))))
            Dim IspisnOznaka As String
            Dim IspisnOznakaDodatno As String
            Dim IspisInoUValuti As Boolean
            Dim ValutaJeManjaOd As Boolean
            Dim ValutnoInozemni As Boolean = False


            Dim WidthKolone As Double
            If bPredlozakPonuda.PonudaArtikliSlika AndAlso RowFaktura("ImaSlike").ToString.Length > 0 AndAlso RowFaktura("ImaSlike").ToString <> "0" Then
                If bPredlozakPonuda.ArtikliKolonaVidljiva("RedniBroj") Then
                    Dim widthRbr As SizeF = measure.MeasureString("Rbr.AA", MigraDoc.DocumentObjectModel.UnitType.Millimeter)
                    Dim SizeRbr As Double = widthRbr.Width
                    SizeRbr += SizeRbr / 10 * 2.25
                    WidthKolone = (PageWidth - SizeRbr - Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliSlikaVisina).Millimeter + 2) / bPredlozakPonuda.BrojVidljivihKolona
                Else
                    WidthKolone = (PageWidth - Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliSlikaVisina).Millimeter + 2) / bPredlozakPonuda.BrojVidljivihKolona
                End If
            ElseIf bPredlozakPonuda.ArtikliKolonaVidljiva("RedniBroj") Then
                Dim widthRbr As SizeF = measure.MeasureString("Rbr.AA", MigraDoc.DocumentObjectModel.UnitType.Millimeter)
                Dim SizeRbr As Double = widthRbr.Width
                SizeRbr += SizeRbr / 10 * 2.25
                WidthKolone = (PageWidth - SizeRbr) / bPredlozakPonuda.BrojVidljivihKolona
            Else
                WidthKolone = PageWidth / bPredlozakPonuda.BrojVidljivihKolona
            End If

            ' An empty or "0" IspisJezik, a forced base-language export, or a negative language id
            ' all load the base language.
            If RowFaktura("IspisJezik").ToString.Length > 0 AndAlso RowFaktura("IspisJezik").ToString <> "0" Then
                If Not _IspisUOsnovnomJeziku Then
                    ' For a non-negative language id the language is loaded only when
                    ' bTrenutniJezik holds a different one. IspisNaVeliko becomes whether the id
                    ' text equals the Id that DajParametarOsnovneValute returns for the offer
                    ' date.
                    If CInt(RowFaktura("IspisJezik")) > -1 Then
                        IspisNaVeliko = (RowFaktura("IspisJezik").ToString = kGlavna.DajParametarOsnovneValute("Id", CDate(RowFaktura("Datum"))))
                        If bTrenutniJezik.IDJezik <> CInt(RowFaktura("IspisJezik")) Then bTrenutniJezik.UcitajJezik(CInt(RowFaktura("IspisJezik")))
                    Else
                        bTrenutniJezik.UcitajOsnovni()
                    End If
                Else
                    bTrenutniJezik.UcitajOsnovni()
                End If
            Else
                bTrenutniJezik.UcitajOsnovni()
            End If

            ' An export offer (Ino = "1") is printed in its own currency only when
            ' _IspisUOsnovnojValuti is 2 and IDValuta is not negative. Then IspisnOznaka is that
            ' currency's marker and ValutnoInozemni is True. Otherwise amounts carry the base
            ' currency marker for the offer date.
            If RowFaktura("Ino").ToString = "1" AndAlso _IspisUOsnovnojValuti = 2 Then
                If CInt(RowFaktura("IDValuta")) > -1 Then
                    IspisInoUValuti = True
                    IspisnOznaka = kGlavna.DajParametarValute("Id", RowFaktura("IDValuta").ToString, "Oznaka")
                    nId = CInt(RowFaktura("IDValuta"))
                    ValutnoInozemni = True
                Else
                    IspisInoUValuti = False
                    IspisnOznaka = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(RowFaktura("Datum")))
                End If
            Else
                IspisInoUValuti = False
                IspisnOznaka = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(RowFaktura("Datum")))
                ' In mode 3 of InozemniPitajValutaNacin, a non-empty IDValuta supplies a second
                ' marker, IspisnOznakaDodatno, for the converted rows. A negative id falls back to
                ' the base marker. The main amounts stay in the base currency either way.
                If RowFaktura("IDValuta").ToString.Length > 0 AndAlso bOpcijeOperater.InozemniPitajValutaNacin = 3 Then
                    If CInt(RowFaktura("IDValuta")) > -1 Then
                        IspisnOznakaDodatno = kGlavna.DajParametarValute("Id", RowFaktura("IDValuta").ToString, "Oznaka")
                        nId = CInt(RowFaktura("IDValuta"))
                        ValutnoInozemni = True
                    Else
                        IspisnOznakaDodatno = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(RowFaktura("Datum")))
                    End If
                End If

            End If

            ' ValutaJeManjaOd sets the direction of every conversion below. False divides a base
            ' amount by Tecaj / TecajJedinica, and True multiplies by it. It stays False when
            ' IDValuta is empty or "-1".
            If RowFaktura("IDValuta").ToString.Length > 0 AndAlso RowFaktura("IDValuta").ToString <> "-1" Then ValutaJeManjaOd = kGlavna.ValutaJeManjaOdOSnovne(CInt(RowFaktura("IDValuta")))


            Dim eSection As Section = _Dokument.AddSection


            ' PonudaHeader is measured with the main font. Its return value in millimetres becomes
            ' this section's top margin, so the body starts below the header. The measuring font
            ' then switches to the title font for the recipient and date blocks.
            measure.Font = Font.Clone
            Dim headerWidth As Double = PonudaHeader(eSection, measure, PageWidth)
            measure.Font = FontNaslov.Clone()
            ' The recipient block is built line by line. PartnerLine counts its lines so the date
            ' block beside it can be matched in height. Each optional line is added only when its
            ' field is neither DBNull nor empty.
            Dim PartnerAdresa As New StringBuilder
            Dim PartnerLine As Integer = 0
            With PartnerAdresa
                If Not IsDBNull(RowFaktura("Partner")) Then
                    .Append(RowFaktura("Partner").ToString)
                    PartnerLine += 1
                End If

                If bOpcijeTvrtka.PartnerIspisDodatno Then
                    ' The extra partner line appears only when the company options ask for it.
                    If Not RowFaktura("Dodatno").Equals(DBNull.Value) AndAlso RowFaktura("Dodatno").ToString.Length > 0 Then
                        .Append(ControlChars.NewLine & RowFaktura("Dodatno").ToString)
                        PartnerLine += 1
                    End If
                End If

                ' Address and town are checked after trimming, so a value of only spaces adds no
                ' line.
                If Not IsDBNull(RowFaktura("Adresa")) AndAlso RowFaktura("Adresa").ToString.Trim.Length > 0 Then
                    .Append(ControlChars.NewLine)
                    .Append(RowFaktura("Adresa").ToString)
                    PartnerLine += 1
                End If
                If Not IsDBNull(RowFaktura("Mjesto")) AndAlso RowFaktura("Mjesto").ToString.Trim.Length > 0 Then
                    .Append(ControlChars.NewLine)
                    .Append(RowFaktura("Mjesto").ToString)
                    PartnerLine += 1
                    ' The country joins the town on the same line after a comma, so it does not
                    ' raise PartnerLine.
                    If Not IsDBNull(RowFaktura("Drzava")) AndAlso RowFaktura("Drzava").ToString.Length > 0 Then
                        .Append(", ")
                        .Append(RowFaktura("Drzava").ToString)
                    End If
                End If

                ' PartnerIspisMBOIB 0 prints the registration number with the language's MB label.
                ' Any other value prints the OIB with its label instead, so at most one of the two
                ' appears.
                If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
                    If Not IsDBNull(RowFaktura("Maticni")) AndAlso RowFaktura("Maticni").ToString.Length > 0 Then
                        .Append(ControlChars.NewLine)
                        .Append(bTrenutniJezik.MB & RowFaktura("Maticni").ToString)
                        PartnerLine += 1
                    End If
                Else
                    If Not IsDBNull(RowFaktura("OIB")) AndAlso RowFaktura("OIB").ToString.Trim.Length > 0 Then
                        .Append(ControlChars.NewLine)
                        .Append(bTrenutniJezik.OIB_TEXT & RowFaktura("OIB").ToString)
                        PartnerLine += 1
                    End If
                End If
                ' The tax id line needs both the template switch and a non-empty PorezniBroj.
                If bPredlozakPonuda.PrimateljPDVID Then
                    If RowFaktura("PorezniBroj").ToString.Length > 0 Then
                        .Append(ControlChars.NewLine & bTrenutniJezik.PDV_ID & RowFaktura("PorezniBroj").ToString)
                        PartnerLine += 1
                    End If
                End If


            End With
            ' Each section carries its own PageSetup, so the template margins are set again here.
            ' In landscape this is the only place they are applied, because the defaults were
            ' changed only in the portrait branch.
            eSection.PageSetup.TopMargin = Unit.FromMillimeter(headerWidth)
            If Not bPredlozakPonuda.PonudaMargine Then
                eSection.PageSetup.LeftMargin = Unit.FromCentimeter(bPredlozakPonuda.PonudaMargineLijevo)
                eSection.PageSetup.RightMargin = Unit.FromCentimeter(bPredlozakPonuda.PonudaMargineDesno)
            End If

            ' HeaderLine counts the lines of the date block, starting at 1. Each extra line raises
            ' it, so the block can later be balanced against the recipient block.
            Dim HeaderLine As Integer = 1
            Dim IspistPonuda As String = String.Empty
            ' Optional template text sits above the date as its own line.
            If bPredlozakPonuda.PonudeTekstIznadDatuma AndAlso bPredlozakPonuda.PonudeTekstIznadDatumaTekst.Length > 0 Then
                IspistPonuda = bPredlozakPonuda.PonudeTekstIznadDatumaTekst & ControlChars.NewLine
                HeaderLine += 1
            End If
            ' With SjedisteDatumPonuda the line reads seat, a comma, an optional prefix and the
            ' date as dd.MM.yyyy. This line leaves HeaderLine unchanged, while the date-only
            ' branches below add one. Nothing is added here when the company seat is empty.
            If bPredlozakPonuda.SjedisteDatumPonuda Then
                If bOpcijeTvrtka.Sjediste.Length > 0 Then
                    If bPredlozakPonuda.PonudaTesktIspredDatumaBool Then
                        If bPredlozakPonuda.PonudaTesktIspredDatuma.Length > 0 Then
                            IspistPonuda &= bOpcijeTvrtka.Sjediste & ", " & bPredlozakPonuda.PonudaTesktIspredDatuma & Format(RowFaktura("Datum"), "dd.MM.yyyy")
                        Else
                            IspistPonuda &= bOpcijeTvrtka.Sjediste & ", " & Format(RowFaktura("Datum"), "dd.MM.yyyy")
                        End If
                    Else
                        IspistPonuda &= bOpcijeTvrtka.Sjediste & ", " & Format(RowFaktura("Datum"), "dd.MM.yyyy")
                    End If
                End If
            Else
                ' Without the seat, the date appears with its prefix only when the prefix has
                ' text. If the prefix switch is off, the date appears alone.
                If bPredlozakPonuda.PonudaTesktIspredDatumaBool Then
                    If bPredlozakPonuda.PonudaTesktIspredDatuma.Length > 0 Then
                        IspistPonuda &= bPredlozakPonuda.PonudaTesktIspredDatuma & Format(RowFaktura("Datum"), "dd.MM.yyyy")
                        HeaderLine += 1
                    End If
                Else
                    IspistPonuda &= Format(RowFaktura("Datum"), "dd.MM.yyyy")
                    HeaderLine += 1
                End If

            End If
            ' If no branch produced any text, the bare date is used so the block is never empty.
            If IspistPonuda.Length = 0 Then IspistPonuda = Format(RowFaktura("Datum"), "dd.MM.yyyy")

            ' Bank lines appear only for offers flagged ValutnoInozemni. Each one needs its own
            ' template switch and a filled company value.
            If ValutnoInozemni Then
                If bOpcijeTvrtka.SWIFT.Length > 0 AndAlso bPredlozakPonuda.PonudaInozemniSWIFT Then
                    IspistPonuda &= ControlChars.NewLine & bTrenutniJezik.SWIFT_TEXT & bOpcijeTvrtka.SWIFT
                    HeaderLine += 1
                End If
                If bOpcijeTvrtka.IBAN.Length > 0 AndAlso bPredlozakPonuda.PonudaInozemniIBAN Then
                    IspistPonuda &= ControlChars.NewLine & bTrenutniJezik.IBAN_TEXT & bOpcijeTvrtka.IBAN
                    HeaderLine += 1
                End If
                If bOpcijeTvrtka.DevizniRacun.Length > 0 AndAlso bPredlozakPonuda.PonudaInozemniDevizniRacun Then
                    If bTrenutniJezik.DevizniRacun.Length > 0 Then
                        IspistPonuda &= ControlChars.NewLine & bTrenutniJezik.DevizniRacun & bOpcijeTvrtka.DevizniRacun
                    Else
                        ' The foreign-account line uses a fixed label when the language gives
                        ' none.
                        IspistPonuda &= ControlChars.NewLine & "Dev.rčn. : " & bOpcijeTvrtka.DevizniRacun
                    End If
                    HeaderLine += 1
                End If

                ' The currency row is looked up in kGlavna.TablicaValute by IDValuta, and its
                ' Generirano1 value is printed. This needs a non-empty IDValuta and is skipped
                ' when no row matches.
                If bPredlozakPonuda.PonudaInozemniTecaj AndAlso RowFaktura("IDValuta").ToString.Length > 0 Then
                    Dim at() As DataRow = kGlavna.TablicaValute.Select(String.Concat("ID = ", RowFaktura("IDValuta").ToString))
                    If at.Length > 0 Then
                        IspistPonuda &= ControlChars.NewLine & bTrenutniJezik.VALUTA_TEXT & at(0)("Generirano1").ToString
                        HeaderLine += 1
                    End If
                    ' The rate, Tecaj with six decimals, goes either two spaces after the currency
                    ' on the same line, or on a new line that raises HeaderLine.
                    If bPredlozakPonuda.PonudaInozemniTecajIstiRed Then
                        IspistPonuda &= "  " & bTrenutniJezik.TECAJ_TEXT & FormatNumber(RowFaktura("Tecaj"), 6)
                    Else
                        IspistPonuda &= ControlChars.NewLine & bTrenutniJezik.TECAJ_TEXT & FormatNumber(RowFaktura("Tecaj"), 6)
                        HeaderLine += 1
                    End If

                End If
            End If
            ' The reference line (Model and PozivBroj) and the author line each need both the
            ' template switch and a non-empty language label.
            If bPredlozakPonuda.PonudeBrojOdobrenje AndAlso bTrenutniJezik.PozivNaBroj.Length > 0 Then
                IspistPonuda &= ControlChars.NewLine & bTrenutniJezik.PozivNaBroj & RowFaktura("Model").ToString & " " & RowFaktura("PozivBroj").ToString
                HeaderLine += 1
            End If
            If bPredlozakPonuda.PonudeIzradio AndAlso bTrenutniJezik.PonudeIzradioTekst.Length > 0 Then
                IspistPonuda &= ControlChars.NewLine & bTrenutniJezik.PonudeIzradioTekst & RowFaktura("Izradio").ToString
                HeaderLine += 1
            End If

            ' PartnerLineAdresa keeps the address block's own line count. PartnerLine is then
            ' raised to at least HeaderLine, so it holds the height, in lines, of the taller
            ' block.
            Dim PartnerLineAdresa As Integer = PartnerLine
            If PartnerLine < HeaderLine Then
                PartnerLine = HeaderLine
            End If
            Dim widthStringPrimatelj As SizeF = measure.MeasureString("A", MigraDoc.DocumentObjectModel.UnitType.Millimeter)
            Dim visinaPrimatelj As Double = widthStringPrimatelj.Height * PartnerLine


            widthStringPrimatelj = measure.MeasureString(PartnerAdresa.ToString, MigraDoc.DocumentObjectModel.UnitType.Millimeter)
            Dim SizeLjevo As Single = widthStringPrimatelj.Width
            widthStringPrimatelj = measure.MeasureString("A", MigraDoc.DocumentObjectModel.UnitType.Millimeter)
            Dim SizeDesno As Double = SizeLjevo + widthStringPrimatelj.Width

            Dim PrimateiString As String
            Dim DateNumberString As String

            ' PonudaPrimateljAlajn 0 puts the address in the flowing paragraph and the date block
            ' in the right-hand frame. Any other value swaps them. The flowing paragraph is padded
            ' with newlines so it reaches at least as far down as the frame, which keeps the title
            ' below both blocks.
            If bPredlozakPonuda.PonudaPrimateljAlajn = 0 Then
                PrimateiString = PartnerAdresa.ToString
                DateNumberString = IspistPonuda
                If HeaderLine > PartnerLineAdresa Then
                    ' The loop runs HeaderLine - PartnerLineAdresa + 1 times. For example, 5 date
                    ' lines against 3 address lines add 3 newlines.
                    For i As Integer = 0 To HeaderLine - PartnerLineAdresa
                        PrimateiString &= ControlChars.NewLine
                    Next
                    PartnerLine = HeaderLine
                Else
                    ' When the address block is taller, both counters end up equal to its height.
                    HeaderLine = PartnerLine
                End If
            Else
                PrimateiString = IspistPonuda
                DateNumberString = PartnerAdresa.ToString
                If HeaderLine > PartnerLine Then
                    PartnerLine = HeaderLine
                Else
                    ' Here the flowing text is the date block. It gets PartnerLine - HeaderLine +
                    ' 1 newlines, for example one newline when both blocks have 4 lines.
                    For i As Integer = 0 To PartnerLine - HeaderLine
                        PrimateiString &= ControlChars.NewLine
                    Next
                    HeaderLine = PartnerLine
                End If
            End If
            ' The flowing block's space before matches the frame's Top below, so both blocks start
            ' at the same height. A template gap of zero or less falls back to 6 points.
            Dim Paragraph As Paragraph = eSection.AddParagraph(PrimateiString)
            Paragraph.Format.Font = FontNaslov.Clone()
            If bPredlozakPonuda.PonudaRazmakZaglavljePrimatelj > 0 Then
                Paragraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakPonuda.PonudaRazmakZaglavljePrimatelj)
            Else
                Paragraph.Format.SpaceBefore = Unit.FromPoint(6)
            End If

            ' The frame holding the other block is positioned relative to the margins, so its Top
            ' and Left are measured from the text area and not from the paper edge.
            Dim HeaderText As TextFrame = eSection.AddTextFrame
            Paragraph = HeaderText.AddParagraph(DateNumberString)

            HeaderText.RelativeVertical = RelativeVertical.Margin
            HeaderText.RelativeHorizontal = RelativeHorizontal.Margin
            Paragraph.Format.Alignment = ParagraphAlignment.Left
            Paragraph.Format.Font = FontNaslov.Clone()
            If bPredlozakPonuda.PonudaRazmakZaglavljePrimatelj > 0 Then
                HeaderText.Top = Unit.FromCentimeter(bPredlozakPonuda.PonudaRazmakZaglavljePrimatelj)
            Else
                HeaderText.Top = Unit.FromPoint(6)
            End If


            ' The frame width is the measured text width plus the width of one letter a as slack.
            ' ShapePosition.Right then places the frame against the right margin.
            widthStringPrimatelj = measure.MeasureString(DateNumberString, MigraDoc.DocumentObjectModel.UnitType.Millimeter)
            Dim sizeDateNumber As Single = widthStringPrimatelj.Width
            widthStringPrimatelj = measure.MeasureString("a", MigraDoc.DocumentObjectModel.UnitType.Millimeter)
            HeaderText.Width = Unit.FromMillimeter(sizeDateNumber + widthStringPrimatelj.Width)
            HeaderText.Left = ShapePosition.Right

            ' A frame shorter than PartnerLine lines is stretched to that height. With 5 mm lines
            ' and 4 lines it becomes 20 mm tall.
            widthStringPrimatelj = measure.MeasureString("A", MigraDoc.DocumentObjectModel.UnitType.Millimeter)
            If HeaderText.Height.Millimeter < PartnerLine * widthStringPrimatelj.Height Then
                widthStringPrimatelj = measure.MeasureString("A", MigraDoc.DocumentObjectModel.UnitType.Millimeter)
                HeaderText.Height = Unit.FromMillimeter(PartnerLine * widthStringPrimatelj.Height)
            End If


            ' FileName holds the printed offer number and title, not a file path.
            ' NumeriranjeRacuna 0 gives the number padded to at least three digits, a slash and
            ' the year, so number 7 becomes 007 followed by the slash and year.
            Dim FileName As String = String.Empty
            Select Case bOpcijeTvrtka.NumeriranjeRacuna
                Case 0
                    FileName = Format(RowFaktura("Broj"), "00#") & "/" & Format(RowFaktura("Datum"), "yyyy")
                ' Option 1 gives the four-digit year, a dash, the two-digit month and the padded
                ' number, with no separator before the number.
                Case 1
                    FileName = Format(RowFaktura("Datum"), "yyyy") & "-" & Format(RowFaktura("Datum"), "MM") & Format(RowFaktura("Broj"), "00#")
                ' Option 2 fills a custom pattern. Tokens are bracketed, so <G> cannot match
                ' inside <GG>. G, M and D stand for year, month and day, and one to four letters
                ' pick the .NET format; the % forms make a single letter act as a custom format
                ' rather than a standard one.
                Case 2
                    If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                        Dim strNumber As String = bOpcijeTvrtka.NumeriranjeCustomString
                        strNumber = strNumber.Replace("<G>", Format(RowFaktura("Datum"), "%y"))
                        strNumber = strNumber.Replace("<GG>", Format(RowFaktura("Datum"), "yy"))
                        strNumber = strNumber.Replace("<GGG>", Format(RowFaktura("Datum"), "yyy"))
                        strNumber = strNumber.Replace("<GGGG>", Format(RowFaktura("Datum"), "yyyy"))

                        strNumber = strNumber.Replace("<M>", Format(RowFaktura("Datum"), "%M"))
                        strNumber = strNumber.Replace("<MM>", Format(RowFaktura("Datum"), "MM"))
                        strNumber = strNumber.Replace("<MMM>", Format(RowFaktura("Datum"), "MMM"))
                        strNumber = strNumber.Replace("<MMMM>", Format(RowFaktura("Datum"), "MMMM"))

                        strNumber = strNumber.Replace("<D>", Format(RowFaktura("Datum"), "%d"))
                        strNumber = strNumber.Replace("<DD>", Format(RowFaktura("Datum"), "dd"))
                        strNumber = strNumber.Replace("<DDD>", Format(RowFaktura("Datum"), "ddd"))
                        strNumber = strNumber.Replace("<DDDD>", Format(RowFaktura("Datum"), "dddd"))

                        ' <B> becomes the number with no padding.
                        strNumber = strNumber.Replace("<B>", RowFaktura("Broj").ToString)

                        ' Longer <BB…> tokens pad the number. For each i the token has i + 1
                        ' letters B and the mask has i zeros followed by #, so <BBB> turns number
                        ' 7 into 007. The limit is the current pattern length, which is enough for
                        ' any token that still fits in the string.
                        For i As Integer = 1 To strNumber.Length - 1
                            Dim strTest As String = "<"
                            For j As Integer = 0 To i
                                strTest &= "B"
                            Next
                            strTest &= ">"
                            Dim Maska As String = String.Empty
                            For k As Integer = 0 To i - 1
                                Maska &= "0"
                            Next
                            Maska &= "#"
                            strNumber = strNumber.Replace(strTest, Format(RowFaktura("Broj"), Maska))
                        Next
                        ' <DODATNO> takes BrojDodatno, or is removed when that field is DBNull.
                        If Not IsDBNull(RowFaktura("BrojDodatno")) Then
                            strNumber = strNumber.Replace("<DODATNO>", RowFaktura("BrojDodatno").ToString)
                        Else
                            strNumber = strNumber.Replace("<DODATNO>", String.Empty)
                        End If
                        FileName = strNumber
                    Else
                        ' An empty custom pattern falls back to the layout of option 0.
                        FileName = Format(RowFaktura("Broj"), "00#") & "/" & Format(RowFaktura("Datum"), "yyyy")
                    End If
            End Select

            ' For the title prefix, base-language exports use the template's title and other
            ' languages use the language's own label. Either falls back to PONUDA br. when empty.
            ' The prefix is joined directly to the number with no space added.
            If _IspisUOsnovnomJeziku Then
                If bPredlozakPonuda.NaslovPonuda.Length = 0 Then
                    FileName = "PONUDA br." & FileName
                Else
                    FileName = bPredlozakPonuda.NaslovPonuda & FileName
                End If
            Else
                If bTrenutniJezik.BrojPonude.Length = 0 Then
                    FileName = "PONUDA br." & FileName
                Else
                    FileName = bTrenutniJezik.BrojPonude & FileName
                End If
            End If

            ' A fresh GUID names each offer's barcode file, so offers in one run never overwrite
            ' each other's image.
            Dim barcodeGuid As String = Guid.NewGuid.ToString & ".bmp"
            'Generiram sliku barkoda na disk ako je PDF417
            Dim barcodeImage As MigraDoc.DocumentObjectModel.Shapes.Image = Nothing
            If _IspisPDF417 AndAlso bPredlozakPonuda.PDFBarcode Then
                ' DajPDF417 receives the partner and company address data, the company IBAN, the
                ' total, the model and reference, the offer number text and the base currency code
                ' for the date. The image is disposed right after it is saved as BMP in the temp
                ' folder.
                Using barkod As System.Drawing.Image = DajPDF417(RowFaktura("Adresa").ToString, bOpcijeTvrtka.Adresa, bOpcijeTvrtka.IBAN, CDec(RowFaktura("Ukupno")), RowFaktura("Model").ToString, RowFaktura("Partner").ToString, bOpcijeTvrtka.NazivTvrtke, FileName, RowFaktura("Mjesto").ToString, bOpcijeTvrtka.Posta & IIf(String.IsNullOrEmpty(bOpcijeTvrtka.Sjediste), "", " " & bOpcijeTvrtka.Sjediste), RowFaktura("PozivBroj").ToString, kGlavna.DajParametarOsnovneValute("Sifra", CDate(RowFaktura("Datum"))), bPredlozakPonuda.PDFBarcodeNEHRBool)
                    barkod.Save(String.Concat(System.IO.Path.GetTempPath, barcodeGuid), Imaging.ImageFormat.Bmp)
                End Using
                ' The path is queued for deletion only after the save, and the same file is reused
                ' by whichever placement below applies.
                barkodPutanje.Add(String.Concat(System.IO.Path.GetTempPath, barcodeGuid))
            End If

            ' PDFBarcodePozicija chooses where the image goes: 0 and 1 before the title, 2 and 3
            ' after it, and above 3 after the totals and recap. The values 1, 3 and 5 align it to
            ' the right margin.
            If _IspisPDF417 AndAlso bPredlozakPonuda.PDFBarcode AndAlso bPredlozakPonuda.PDFBarcodePozicija < 2 Then
                barcodeImage = eSection.AddImage(String.Concat(System.IO.Path.GetTempPath, barcodeGuid))
                ' Wrap distances are set only when positive, so zero keeps the image's default
                ' spacing.
                If bPredlozakPonuda.PDFBarcodeMarginTop > 0 Then barcodeImage.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakPonuda.PDFBarcodeMarginTop)
                If bPredlozakPonuda.PDFBarcodeMarginBottom > 0 Then barcodeImage.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakPonuda.PDFBarcodeMarginBottom)
                ' The image is placed horizontally against the margin and vertically against the
                ' surrounding paragraph, so it moves with the content around it.
                barcodeImage.RelativeHorizontal = RelativeHorizontal.Margin
                barcodeImage.RelativeVertical = RelativeVertical.Paragraph
                If bPredlozakPonuda.PDFBarcodePozicija = 1 Then barcodeImage.Left = ShapePosition.Right
            End If

            ' The title takes the Heading1 style and is then given the title font, centred, with
            ' equal space above and below. A template gap of zero or less gives 0.25 cm each.
            Paragraph = eSection.AddParagraph(FileName)
            Paragraph.Style = "Heading1"
            Paragraph.Format.Alignment = ParagraphAlignment.Center
            Paragraph.Format.Font = FontNaslov.Clone()
            If bPredlozakPonuda.PonudaRazmakNaslov > 0 Then
                Paragraph.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakPonuda.PonudaRazmakNaslov)
                Paragraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakPonuda.PonudaRazmakNaslov)
            Else
                Paragraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                Paragraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If

            If _IspisPDF417 AndAlso bPredlozakPonuda.PDFBarcode AndAlso bPredlozakPonuda.PDFBarcodePozicija > 1 AndAlso bPredlozakPonuda.PDFBarcodePozicija < 4 Then
                ' Positions 2 and 3 use the same placement rules, now after the title.
                barcodeImage = eSection.AddImage(String.Concat(System.IO.Path.GetTempPath, barcodeGuid))
                If bPredlozakPonuda.PDFBarcodeMarginTop > 0 Then barcodeImage.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakPonuda.PDFBarcodeMarginTop)
                If bPredlozakPonuda.PDFBarcodeMarginBottom > 0 Then barcodeImage.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakPonuda.PDFBarcodeMarginBottom)
                barcodeImage.RelativeHorizontal = RelativeHorizontal.Margin
                barcodeImage.RelativeVertical = RelativeVertical.Paragraph
                If bPredlozakPonuda.PDFBarcodePozicija = 3 Then barcodeImage.Left = ShapePosition.Right
            End If

            ' The text before the articles goes through DokumentDajKomentar together with the
            ' offer row and number text. The result is printed as its own paragraph with 0.25 cm
            ' around it.
            If bPredlozakPonuda.PonudaTekstPrijeArtikala.Length > 0 Then
                Dim IspistTekstPonuda As String = kGlavna.DokumentDajKomentar(bPredlozakPonuda.PonudaTekstPrijeArtikala, RowFaktura, FileName, Tipovi.Class1.ArtikalDodatnoParent.Ponude)
                Paragraph = eSection.AddParagraph(IspistTekstPonuda)
                Paragraph.Format.SpaceAfter = Unit.FromCentimeter(0.25)
                Paragraph.Format.SpaceBefore = Unit.FromCentimeter(0.25)
            End If

            Dim tblFaktura As Table
            tblFaktura = eSection.AddTable
            ' Column header widths and names are measured in the bold header font.
            measure.Font = FontTablicaZaglavlje.Clone()
            ' Kolone lists the visible columns ordered by RedniBroj. The article loop fills one
            ' cell per entry in this order, after the optional image cell.
            Dim Kolone = From k In bPredlozakPonuda.RedosljedKolona Where k.Vidljiva Order By k.RedniBroj Select k

            Dim visinaSlike As Single
            ' visinaSlike is one hundredth of the width left for data columns. With images, that
            ' is PageWidth minus the image column and 2 mm. Example: 180 mm wide with a 3 cm image
            ' gives (180 - 32) / 100 = 1.48.
            If bPredlozakPonuda.PonudaArtikliSlika Then
                visinaSlike = CType((PageWidth - (Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliSlikaVisina).Millimeter + 2)) / 100, Single)
            Else
                visinaSlike = CType(PageWidth / 100, Single)
            End If

            With tblFaktura


                Dim cColumn As Column

                ' Cell indexes of the money and rate columns. Each stays -1 until an article row
                ' writes that column. The converted-currency row uses them to know which cells to
                ' fill, so they must be set before that row is built.
                Dim cPriceIndex, cDiscIndex, cRPriIndex, cRdisIndex, cPdisIndex, cDiscountIndex As Integer
                cPriceIndex = -1 : cDiscIndex = -1 : cRPriIndex = -1 : cRdisIndex = -1 : cPdisIndex = -1 : cDiscountIndex = -1
                Dim cAmountIndex, cVatIndex, cVatAmountIndex, cVatPlusAmountIndex As Integer
                cAmountIndex = -1 : cVatIndex = -1 : cVatAmountIndex = -1 : cVatPlusAmountIndex = -1

                With .Columns
                    ' The image column is added only when the template shows images and this offer
                    ' has any. It is the image height plus 0.2 cm wide and always comes first.
                    If bPredlozakPonuda.PonudaArtikliSlika AndAlso RowFaktura("ImaSlike").ToString.Length > 0 AndAlso RowFaktura("ImaSlike").ToString <> "0" Then
                        cColumn = tblFaktura.AddColumn(Unit.FromCentimeter(CType(bPredlozakPonuda.PonudaArtikliSlikaVisina, Double) + 0.2))
                        cColumn.Format.Alignment = ParagraphAlignment.Left
                    End If

                    Dim kFill As Single = bPredlozakPonuda.KoloneFillUkupno
                    ' RedosljedKolonaNapraviPDFKolone adds the data columns. A False result raises
                    ' an exception that leaves ExportPonude, because it is thrown before the Try
                    ' around rendering.
                    If Not RedosljedKolonaNapraviPDFKolone(bPredlozakPonuda.RedosljedKolona, tblFaktura, cColumn, visinaSlike, kFill) Then Throw New Exception("Greška kod učitavanja naziva kolona")
                End With

                ' The article lines of this offer, sorted by rbr.
                Dim artikliRow() As DataRow = kPrintanje.TablicaArtikli.Select("IDFakture = " & RowFaktura("ID").ToString, "rbr")
                Dim cRow As Row
                Dim cCell As Cell
                Dim cCellSlika As Cell
                Dim rCel As Integer = 0

                ' Row 0 is the header row in the bold table font. rCel moves past the image column
                ' so the names start in the first data column.
                cRow = tblFaktura.AddRow()
                cRow.Format.Font = FontTablicaZaglavlje.Clone()

                If bPredlozakPonuda.PonudaArtikliSlika AndAlso RowFaktura("ImaSlike").ToString.Length > 0 AndAlso RowFaktura("ImaSlike").ToString <> "0" Then
                    rCel += 1
                End If


                If Not RedosljedKolonaPopuniNazivePDFKolone(bPredlozakPonuda.RedosljedKolona, cRow, cCell, rCel, _IspisUOsnovnomJeziku) Then Throw New Exception("Greška kod učitavanja naziva kolona")

                ' Each article adds a main row and, depending on settings, a converted-currency
                ' row and a note row.
                For i As Integer = 0 To artikliRow.Length - 1
                    rCel = 0
                    cRow = tblFaktura.AddRow()
                    ' The template gap is split evenly above and below the row, so 0.4 cm gives
                    ' 0.2 cm on each side.
                    If bPredlozakPonuda.PonudaArtikliRazmak > 0 Then
                        cRow.Format.SpaceBefore = Unit.FromCentimeter(CDbl(bPredlozakPonuda.PonudaArtikliRazmak / 2))
                        cRow.Format.SpaceAfter = Unit.FromCentimeter(CDbl(bPredlozakPonuda.PonudaArtikliRazmak / 2))
                    End If

                    ' The image cell is remembered in cCellSlika so a note row can later extend it
                    ' downward. DodajSlikuUCelijuPonuda fills it only when the article has a
                    ' picture.
                    If bPredlozakPonuda.PonudaArtikliSlika AndAlso RowFaktura("ImaSlike").ToString.Length > 0 AndAlso RowFaktura("ImaSlike").ToString <> "0" Then
                        cCell = cRow.Cells(rCel)
                        If artikliRow(i)("Slika").ToString.Length > 0 Then
                            cCellSlika = cCell
                            DodajSlikuUCelijuPonuda(cCell, artikliRow(i))
                        End If
                        rCel += 1
                    End If
                    For Each Kolona As Kolona In Kolone
                        cCell = cRow.Cells(rCel)
                        Select Case Kolona.NazivKolone
                            Case "RedniBroj"
                                ' The ordinal comes from the loop position, not from rbr, so it
                                ' always runs 1, 2, 3 in sort order.
                                Paragraph = cCell.AddParagraph(CStr(i + 1) & ".")
                            Case "Sifra"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Sifra").ToString)
                            Case "Naziv"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Naziv").ToString)
                            Case "KataloskiBroj"
                                cCell.AddParagraph(artikliRow(i)("Kataloski").ToString)
                            Case "Mjera"
                                cCell.AddParagraph(artikliRow(i)("Mjera").ToString)
                            Case "Kolicina"
                                ' Quantity and all price-like values use the company's decimal
                                ' settings for offers.
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("Kolicina"), bOpcijeTvrtka.PonudaKolicinaDecimala))
                            Case "Cijena"
                                cPriceIndex = rCel
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("Cijena"), bOpcijeTvrtka.PonudaCijenaDecimala))
                            Case "NabavnaCijena"
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("NabCijena"), bOpcijeTvrtka.PonudaCijenaDecimala))

                            Case "Rabat"
                                cDiscIndex = rCel
                                ' Rabat shows the per-unit discount when the discounted price
                                ' column is visible, and otherwise the discount multiplied by the
                                ' quantity.
                                If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") Then
                                    cCell.AddParagraph(FormatNumber(artikliRow(i)("RabatIznos"), bOpcijeTvrtka.PonudaCijenaDecimala))
                                Else
                                    cCell.AddParagraph(FormatNumber(CDec(artikliRow(i)("RabatIznos")) * CDec(artikliRow(i)("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala))
                                End If
                            Case "RabatPosto"
                                cRdisIndex = rCel
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("RabatPosto"), bOpcijeTvrtka.PonudaCijenaDecimala))
                            Case "CijenaRabat"
                                cRPriIndex = rCel
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("RabCijena"), bOpcijeTvrtka.PonudaCijenaDecimala))
                            Case "PopustPosto"
                                cPdisIndex = rCel
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("PopustPosto"), bOpcijeTvrtka.PonudaCijenaDecimala))
                            Case "Popust"
                                cDiscountIndex = rCel
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("Popust"), bOpcijeTvrtka.PonudaCijenaDecimala))
                            Case "PoreznaStopa"
                                cVatIndex = rCel
                                cCell.AddParagraph(artikliRow(i)("PorezNaziv").ToString)
                            Case "Iznos"
                                cAmountIndex = rCel
                                ' In retail mode (PonudeIspisMaloprodaja), Iznos is treated as
                                ' including tax. The Iznos column shows it minus PorezIznos when
                                ' the gross column is also visible, and the gross column shows it
                                ' unchanged. In the other mode the gross column adds PorezIznos to
                                ' Iznos.
                                If bPredlozakPonuda.PonudeIspisMaloprodaja AndAlso bPredlozakPonuda.ArtikliKolonaVidljiva("PorezPlusIznos") Then
                                    cCell.AddParagraph(FormatNumber(CDec(artikliRow(i)("Iznos")) - CDec(artikliRow(i)("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznaka)
                                Else
                                    cCell.AddParagraph(FormatNumber(artikliRow(i)("Iznos"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznaka)
                                End If
                            Case "PorezIznos"
                                cVatAmountIndex = rCel
                                cCell.AddParagraph(FormatNumber(artikliRow(i)("PorezIznos"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznaka)
                            Case "PorezPlusIznos"
                                cVatPlusAmountIndex = rCel
                                If bPredlozakPonuda.PonudeIspisMaloprodaja Then
                                    cCell.AddParagraph(FormatNumber(artikliRow(i)("Iznos"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznaka)
                                Else
                                    cCell.AddParagraph(FormatNumber(CDec(artikliRow(i)("Iznos")) + CDec(artikliRow(i)("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznaka)
                                End If
                            Case "Dodatno1"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno1").ToString)
                            Case "Dodatno2"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno2").ToString)
                            Case "Dodatno3"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno3").ToString)
                            Case "Dodatno4"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno4").ToString)
                            Case "Dodatno5"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno5").ToString)
                            Case "Dodatno6"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno6").ToString)
                            Case "Dodatno7"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno7").ToString)
                            Case "Dodatno8"
                                Paragraph = cCell.AddParagraph(artikliRow(i)("Dodatno8").ToString)
                            Case "Dodatno9"
                                ' Dodatno9 and Dodatno10 are numeric and use their own decimal
                                ' settings. Empty values leave the cell blank.
                                If artikliRow(i)("Dodatno9").ToString.Length > 0 Then
                                    cCell.AddParagraph(FormatNumber(artikliRow(i)("Dodatno9"), bOpcijeTvrtka.ArtikalDodatno9Decimala))
                                End If
                            Case "Dodatno10"
                                If artikliRow(i)("Dodatno10").ToString.Length > 0 Then
                                    cCell.AddParagraph(FormatNumber(artikliRow(i)("Dodatno10"), bOpcijeTvrtka.ArtikalDodatno10Decimala))
                                End If
                        End Select
                        If cCellSlika IsNot Nothing AndAlso rCel = 2 Then
                            Paragraph.Format.LeftIndent = Unit.FromMillimeter(2)
                        End If
                        rCel += 1
                    Next
                    ' For an export offer with the combined display (InozemniValutaZadano and mode
                    ' 3), a second row follows with amounts converted to the offer's currency.
                    ' KeepWithNext keeps it on the same page as the main row.
                    If ValutnoInozemni AndAlso bOpcijeOperater.InozemniValutaZadano AndAlso bOpcijeOperater.InozemniPitajValutaNacin = 3 Then
                        cRow.Format.KeepWithNext = True
                        'Row 2
                        cRow = tblFaktura.AddRow
                        rCel = cPriceIndex

                        If cPriceIndex > -1 Then
                            cCell = cRow.Cells(cPriceIndex)
                            Dim dblCijena As Decimal
                            ' The rate is Tecaj / TecajJedinica. Example: Cijena 100 with Tecaj
                            ' 7.5 and TecajJedinica 1 gives 100 / 7.5 = 13.33 when ValutaJeManjaOd
                            ' is False, or 750.00 when it is True. The value is rounded to 2
                            ' places and then formatted with PonudaCijenaDecimala.
                            If Not ValutaJeManjaOd Then
                                dblCijena = Math.Round((CDec(artikliRow(i)("Cijena")) / (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            Else
                                dblCijena = Math.Round((CDec((artikliRow(i)("Cijena")) * (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica")))))), 2)
                            End If
                            cCell.AddParagraph(FormatNumber(dblCijena, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznakaDodatno).Format.Font = FontInoKombinirani.Clone()
                            ' An optional top border in the combined colour separates each
                            ' converted value from the main row.
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                        End If
                        If cDiscIndex > -1 Then
                            cCell = cRow.Cells(cDiscIndex)
                            Dim dblCijena As Decimal
                            ' The discount follows the main row's choice: per unit when the
                            ' discounted price column is visible, otherwise multiplied by
                            ' quantity. The multiplied form is rounded to PonudaCijenaDecimala
                            ' rather than to 2.
                            If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") Then
                                If Not ValutaJeManjaOd Then
                                    dblCijena = Math.Round((CDec(artikliRow(i)("RabatIznos")) / (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                                Else
                                    dblCijena = Math.Round((CDec((artikliRow(i)("RabatIznos")) * (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica")))))), 2)
                                End If
                            Else
                                If Not ValutaJeManjaOd Then
                                    dblCijena = Math.Round((CDec(artikliRow(i)("RabatIznos")) * CDec(artikliRow(i)("Kolicina"))) / (CDec(RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))), bOpcijeTvrtka.PonudaCijenaDecimala)
                                Else
                                    dblCijena = Math.Round((CDec(artikliRow(i)("RabatIznos")) * CDec(artikliRow(i)("Kolicina")) * CDec(RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))), bOpcijeTvrtka.PonudaCijenaDecimala)
                                End If
                            End If
                            cCell.AddParagraph(FormatNumber(dblCijena, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznakaDodatno).Format.Font = FontInoKombinirani.Clone()
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                        End If
                        ' Percentage and tax-rate columns are not converted. Their cells get only
                        ' the separator line, so the line runs unbroken across the row.
                        If cRdisIndex > -1 Then
                            cCell = cRow.Cells(cRdisIndex)
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If

                        If cRPriIndex > -1 Then
                            cCell = cRow.Cells(cRPriIndex)
                            Dim dblCijena As Decimal
                            If Not ValutaJeManjaOd Then
                                dblCijena = Math.Round((CDec(artikliRow(i)("RabCijena")) / (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            Else
                                dblCijena = Math.Round((CDec((artikliRow(i)("RabCijena")) * (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica")))))), 2)
                            End If
                            cCell.AddParagraph(FormatNumber(dblCijena, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznakaDodatno).Format.Font = FontInoKombinirani.Clone()
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If
                        If cPdisIndex > -1 Then
                            cCell = cRow.Cells(cPdisIndex)
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If
                        If cDiscountIndex > -1 Then
                            cCell = cRow.Cells(cDiscountIndex)

                            Dim dblCijena As Decimal
                            If Not ValutaJeManjaOd Then
                                dblCijena = Math.Round((CDec(artikliRow(i)("Popust")) / (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            Else
                                dblCijena = Math.Round((CDec((artikliRow(i)("Popust")) * (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica")))))), 2)
                            End If
                            cCell.AddParagraph(FormatNumber(dblCijena, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznakaDodatno).Format.Font = FontInoKombinirani.Clone()
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If
                        If cVatIndex > -1 Then
                            cCell = cRow.Cells(cVatIndex)
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If
                        If cAmountIndex > -1 Then
                            cCell = cRow.Cells(cAmountIndex)
                            Dim dblCijena As Decimal
                            If Not ValutaJeManjaOd Then
                                dblCijena = Math.Round((CDec(artikliRow(i)("Iznos")) / (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            Else
                                dblCijena = Math.Round((CDec(artikliRow(i)("Iznos")) * (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            End If
                            cCell.AddParagraph(FormatNumber(dblCijena, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznakaDodatno).Format.Font = FontInoKombinirani.Clone()
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If
                        If cVatAmountIndex > -1 Then
                            cCell = cRow.Cells(cVatAmountIndex)
                            Dim dblCijena As Decimal
                            If Not ValutaJeManjaOd Then
                                dblCijena = Math.Round((CDec(artikliRow(i)("PorezIznos")) / (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            Else
                                dblCijena = Math.Round((CDec(artikliRow(i)("PorezIznos")) * (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            End If
                            cCell.AddParagraph(FormatNumber(dblCijena, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznakaDodatno).Format.Font = FontInoKombinirani.Clone()
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If
                        ' The gross amount is converted as Iznos plus PorezIznos, whatever the
                        ' retail setting.
                        If cVatPlusAmountIndex > -1 Then
                            cCell = cRow.Cells(cVatPlusAmountIndex)
                            Dim dblCijena As Decimal
                            If Not ValutaJeManjaOd Then
                                dblCijena = Math.Round(((CDec(artikliRow(i)("Iznos")) + CDec(artikliRow(i)("PorezIznos"))) / (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            Else
                                dblCijena = Math.Round(((CDec(artikliRow(i)("Iznos")) + CDec(artikliRow(i)("PorezIznos"))) * (CDec((RowFaktura("Tecaj")) / CDec(RowFaktura("TecajJedinica"))))), 2)
                            End If

                            cCell.AddParagraph(FormatNumber(dblCijena, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznakaDodatno).Format.Font = FontInoKombinirani.Clone()
                            If bPredlozakPonuda.PonudaInoKombiniraniLinija Then
                                cCell.Borders.Top.Visible = True
                                cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaInoKombiniraniLinijaWidth)
                                cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaInoKombiniraniBoja.A, bPredlozakPonuda.PonudaInoKombiniraniBoja.R, bPredlozakPonuda.PonudaInoKombiniraniBoja.G, bPredlozakPonuda.PonudaInoKombiniraniBoja.B)
                            End If
                            rCel += 1
                        End If
                    End If

                    ' A note row follows when the template shows notes and the article's Dodatno
                    ' is not DBNull. The row before it is kept with it and given 0.1 cm of space
                    ' after.
                    If bPredlozakPonuda.PonudaArtikliDodatno AndAlso Not (artikliRow(i)("Dodatno").Equals(DBNull.Value)) Then
                        cRow.Format.KeepWithNext = True
                        cRow.Format.SpaceAfter = Unit.FromCentimeter(0.1)
                        cRow = tblFaktura.AddRow()
                        ' The note cell merges across all but the last column, starting after the
                        ' ordinal column when that is visible. With 8 columns, cell 1 merged right
                        ' by 5 spans cells 1 to 6; without ordinals, cell 0 merged right by 6
                        ' spans cells 0 to 6.
                        If bPredlozakPonuda.ArtikliKolonaVidljiva("RedniBroj") Then
                            cCell = cRow.Cells(1)
                            cCell.MergeRight = .Columns.Count - 3
                        Else
                            cCell = cRow.Cells(0)
                            cCell.MergeRight = .Columns.Count - 2
                        End If

                        cCell.AddParagraph(artikliRow(i)("Dodatno").ToString).Format.Font = FontTablicaMalo.Clone()
                        ' MergeDown = 1 lets the image cell reach into the note row.
                        If bPredlozakPonuda.PonudaArtikliSlika AndAlso artikliRow(i)("Slika").ToString.Length > 0 Then
                            If Not (cCellSlika Is Nothing) Then
                                cCellSlika.MergeDown = 1
                            End If
                        End If
                        ' An optional coloured line above the note separates it from the values.
                        If bPredlozakPonuda.PonudaArtikliDodatnoCrta Then
                            cCell.Borders.Top.Visible = True
                            cCell.Borders.Top.Width = Unit.FromPoint(bPredlozakPonuda.PonudaArtikliDodatnoCrtaSirina)
                            cCell.Borders.Top.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja.A, bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja.R, bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja.G, bPredlozakPonuda.PonudaArtikliDodatnoCrtaBoja.B)
                        End If
                        ' The article separator goes under the last row of the article: the note
                        ' row here, or the main or converted row otherwise. Its width is half the
                        ' template width, in points.
                        If bPredlozakPonuda.PonudaGraniceArtikli Then
                            cRow.Borders.Bottom.Visible = True
                            cRow.Borders.Bottom.Width = Unit.FromPoint(bPredlozakPonuda.PonudaArtikliSirina / 2)
                            cRow.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.IspisPonudaBojaArtikli.A, bPredlozakPonuda.IspisPonudaBojaArtikli.R, bPredlozakPonuda.IspisPonudaBojaArtikli.G, bPredlozakPonuda.IspisPonudaBojaArtikli.B)
                        End If
                        ' The note row gets half the article gap after it, mirroring the split
                        ' used for the main row.
                        cRow.Format.SpaceAfter = Unit.FromCentimeter(bPredlozakPonuda.PonudaArtikliRazmak / 2)
                    Else
                        If bPredlozakPonuda.PonudaGraniceArtikli Then
                            cRow.Borders.Bottom.Visible = True
                            cRow.Borders.Bottom.Width = Unit.FromPoint(bPredlozakPonuda.PonudaArtikliSirina / 2)
                            cRow.Borders.Bottom.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.IspisPonudaBojaArtikli.A, bPredlozakPonuda.IspisPonudaBojaArtikli.R, bPredlozakPonuda.IspisPonudaBojaArtikli.G, bPredlozakPonuda.IspisPonudaBojaArtikli.B)
                        End If
                    End If
                Next
                Paragraph = Nothing
                Dim Row As Row
                ' BorderCount starts at 3. It grows by 2 when any Rabat column is visible, and by
                ' 1 more when a Popust column is also visible; with Popust columns alone it grows
                ' by 2. BorderCount - cIndex is then taken as the number of rows after the last
                ' article row, for KeepWith and the edges below.
                Dim BorderCount As Integer = 3
                Dim cIndex As Integer = 0
                If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse
                        bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse
                        bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                    BorderCount += 2
                    If bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                    bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Then
                        BorderCount += 1
                    End If
                Else
                    If bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                    bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Then
                        BorderCount += 2
                    End If
                End If
                ' Row is a copy of the last article row and is handed to the totals helper.
                ' KeepWith is set on it once the row count is known.
                Row = cRow.Clone

                Dim index As Integer
                If .Columns.Count > 5 Then
                    index = .Columns.Count - 2
                Else
                    index = .Columns.Count - 1
                End If

                ' ValutaTest repeats the condition that added converted rows, so the totals show
                ' converted values in the same cases. The wholesale or retail helper adds the
                ' totals rows and returns cIndex, which is subtracted from BorderCount.
                Dim ValutaTest As Boolean = (ValutnoInozemni AndAlso bOpcijeOperater.InozemniValutaZadano AndAlso bOpcijeOperater.InozemniPitajValutaNacin = 3)
                If Not bPredlozakPonuda.PonudeIspisMaloprodaja Then
                    cIndex = IznosUkupnoPonudaVeleprodaja(BorderCount, RowFaktura, IspisnOznaka, tblFaktura, Row, Paragraph, FontUkupnoVeliki, FontInoKombiniraniVeliki, IspisnOznakaDodatno, ValutaTest, ValutaJeManjaOd, IspisNaVeliko)
                Else
                    cIndex = IznosUkupnoPonudaMaloprodaja(BorderCount, RowFaktura, IspisnOznaka, tblFaktura, Row, Paragraph, FontUkupnoVeliki, FontInoKombiniraniVeliki, IspisnOznakaDodatno, ValutaTest, ValutaJeManjaOd, IspisNaVeliko)
                End If

                ' With both EuroRujan options on, a base-currency offer without converted rows and
                ' with IspisNaVeliko counts two more rows after the articles. The comparison with
                ' the base marker follows Option Compare Text, so letter case does not matter.
                If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanPonude Then
                    If Not ValutaTest AndAlso IspisnOznaka = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(RowFaktura("Datum"))) Then
                        If IspisNaVeliko Then
                            BorderCount += 2
                        End If
                    End If
                End If

                ' Example: BorderCount 5 and cIndex 0 give KeepWith 5.
                Row.KeepWith = BorderCount - cIndex

                ' A positive PonudaRazmakNakonContent becomes the space before the amount-in-words
                ' paragraph. Otherwise an empty paragraph provides the gap and a second paragraph
                ' takes the text.
                If bPredlozakPonuda.PonudaRazmakNakonContent > 0 Then
                    Paragraph = eSection.AddParagraph()
                    Paragraph.Format.SpaceBefore = Unit.FromCentimeter(bPredlozakPonuda.PonudaRazmakNakonContent)
                Else
                    eSection.AddParagraph()
                    Paragraph = eSection.AddParagraph
                End If
                ' The amount in words depends on the domestic or foreign switch, chosen by
                ' IspisInoUValuti. KuneString gets Ukupno together with nId, the currency chosen
                ' above. When the switch is off, empty text is added so the paragraph still
                ' exists.
                If Not IspisInoUValuti Then
                    If bPredlozakPonuda.PonudaIspisSlovima Then
                        Paragraph.AddText("slovima : " & KuneString(RowFaktura("Ukupno"), nId))
                    Else
                        Paragraph.AddText(String.Empty)
                    End If
                Else
                    If bPredlozakPonuda.PonudaInozemniIspisSlovima Then
                        Paragraph.AddText("slovima : " & KuneString(RowFaktura("Ukupno"), nId))
                    Else
                        Paragraph.AddText(String.Empty)
                    End If
                End If

                ' Table edges use the template widths halved, in points. The top edge sits on the
                ' header row.
                If bPredlozakPonuda.PonudaGraniceTop Then
                    tblFaktura.SetEdge(0, 0, tblFaktura.Columns.Count, 1, Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaVrhSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.IspisPonudaBojaVrh.A, bPredlozakPonuda.IspisPonudaBojaVrh.R, bPredlozakPonuda.IspisPonudaBojaVrh.G, bPredlozakPonuda.IspisPonudaBojaVrh.B))
                End If

                If bPredlozakPonuda.PonudaGraniceGore Then
                    ' This edge sits on top of row 1 and draws the line under the column names.
                    tblFaktura.SetEdge(0, 1, tblFaktura.Columns.Count, 1, Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaGornjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.IspisPonudaBojaGore.A, bPredlozakPonuda.IspisPonudaBojaGore.R, bPredlozakPonuda.IspisPonudaBojaGore.G, bPredlozakPonuda.IspisPonudaBojaGore.B))
                End If
                If bPredlozakPonuda.PonudaGraniceDole Then
                    Try
                        ' The bottom edge goes under the last article row: with 20 rows and
                        ' BorderCount - cIndex = 5, that is row 14. An exception from SetEdge,
                        ' such as one caused by a negative row index, is discarded, so only the
                        ' line is lost.
                        tblFaktura.SetEdge(0, (tblFaktura.Rows.Count - (BorderCount - cIndex + 1)), tblFaktura.Columns.Count, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaDonjaSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.IspisPonudaBojaDole.A, bPredlozakPonuda.IspisPonudaBojaDole.R, bPredlozakPonuda.IspisPonudaBojaDole.G, bPredlozakPonuda.IspisPonudaBojaDole.B))
                    Catch ex As Exception

                    End Try
                End If
                If bPredlozakPonuda.PonudaGraniceRubovi Then
                    ' The side edges run from row 0 down through the last article row, so the
                    ' totals rows stay open at the sides.
                    tblFaktura.SetEdge(0, 0, 1, (tblFaktura.Rows.Count - (BorderCount - cIndex)), Edge.Left, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaRuboviSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.IspisPonudaBojaRubovi.A, bPredlozakPonuda.IspisPonudaBojaRubovi.R, bPredlozakPonuda.IspisPonudaBojaRubovi.G, bPredlozakPonuda.IspisPonudaBojaRubovi.B))
                    tblFaktura.SetEdge((tblFaktura.Columns.Count - 1), 0, 1, (tblFaktura.Rows.Count - (BorderCount - cIndex)), Edge.Right, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaRuboviSirina / 2), New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.IspisPonudaBojaRubovi.A, bPredlozakPonuda.IspisPonudaBojaRubovi.R, bPredlozakPonuda.IspisPonudaBojaRubovi.G, bPredlozakPonuda.IspisPonudaBojaRubovi.B))
                End If
                eSection.AddParagraph()
                'Rekapitulacija poreza
                If bPredlozakPonuda.IspisRekapitulacijaPorezaPonude Then
                    ' Tax recap: one row per entry in TablicaArtikli1 for this offer, and no table
                    ' at all when there are none.
                    Dim rekapPorez() As DataRow = kPrintanje.TablicaArtikli1.Select("IDFakture = " & RowFaktura("ID").ToString)

                    If rekapPorez.Length > 0 Then
                        tblFaktura = eSection.AddTable
                        With tblFaktura
                            With .Columns
                                ' There are three columns, each a quarter of PageWidth, with the
                                ' amount columns right-aligned; the last quarter of the width
                                ' stays empty.
                                tblFaktura.AddColumn(Unit.FromMillimeter(PageWidth / 4))
                                tblFaktura.AddColumn(Unit.FromMillimeter(PageWidth / 4)).Format.Alignment = ParagraphAlignment.Right
                                tblFaktura.AddColumn(Unit.FromMillimeter(PageWidth / 4)).Format.Alignment = ParagraphAlignment.Right
                            End With
                            cRow = .AddRow
                            cRow.Cells(0).AddParagraph("Porez").Format.Font = FontTablicaZaglavlje.Clone()
                            cRow.Cells(1).AddParagraph("Osnovica").Format.Font = FontTablicaZaglavlje.Clone()
                            cRow.Cells(2).AddParagraph("Iznos").Format.Font = FontTablicaZaglavlje.Clone()
                            For k As Integer = 0 To rekapPorez.Length - 1
                                Dim rekapRow As DataRow = rekapPorez(k)
                                cRow = .AddRow
                                cRow.Cells(0).AddParagraph(rekapRow("Naziv").ToString).Format.Font = FontTablica.Clone()
                                ' StriktnoRacunanje selects PonudaCijenaDecimala decimals for the
                                ' base and tax; otherwise both use 2. The tax is rounded before it
                                ' is formatted.
                                If bOpcijeTvrtka.StriktnoRacunanje Then
                                    cRow.Cells(1).AddParagraph(FormatNumber(rekapRow("Osnovica"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznaka).Format.Font = FontTablica.Clone()
                                    cRow.Cells(2).AddParagraph(FormatNumber(Math.Round(CDec(rekapRow("Porez")), bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & IspisnOznaka).Format.Font = FontTablica.Clone()
                                Else
                                    cRow.Cells(1).AddParagraph(FormatNumber(rekapRow("Osnovica"), 2) & " " & IspisnOznaka).Format.Font = FontTablica.Clone()
                                    cRow.Cells(2).AddParagraph(FormatNumber(Math.Round(CDec(rekapRow("Porez")), 2), 2) & " " & IspisnOznaka).Format.Font = FontTablica.Clone()
                                End If
                            Next
                            ' The recap edges reuse the template widths but are always black:
                            ' above the headings, under them, and under the last row.
                            .SetEdge(0, 0, .Columns.Count, 1, Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaVrhSirina / 2), Colors.Black)
                            .SetEdge(0, 1, .Columns.Count, 1, Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaGornjaSirina / 2), Colors.Black)
                            .SetEdge(0, .Rows.Count - 1, .Columns.Count, 1, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, Unit.FromPoint(bPredlozakPonuda.PonudaDonjaSirina / 2), Colors.Black)
                        End With
                    End If
                    Paragraph = eSection.AddParagraph
                End If

                ' Positions above 3 place the barcode after the totals, the recap and its trailing
                ' paragraph. Position 5 aligns it right.
                If _IspisPDF417 AndAlso bPredlozakPonuda.PDFBarcode AndAlso bPredlozakPonuda.PDFBarcodePozicija > 3 Then
                    barcodeImage = eSection.AddImage(String.Concat(System.IO.Path.GetTempPath, barcodeGuid))
                    If bPredlozakPonuda.PDFBarcodeMarginTop > 0 Then barcodeImage.WrapFormat.DistanceTop = Unit.FromMillimeter(bPredlozakPonuda.PDFBarcodeMarginTop)
                    If bPredlozakPonuda.PDFBarcodeMarginBottom > 0 Then barcodeImage.WrapFormat.DistanceBottom = Unit.FromMillimeter(bPredlozakPonuda.PDFBarcodeMarginBottom)
                    barcodeImage.RelativeHorizontal = RelativeHorizontal.Margin
                    barcodeImage.RelativeVertical = RelativeVertical.Paragraph
                    If bPredlozakPonuda.PDFBarcodePozicija = 5 Then barcodeImage.Left = ShapePosition.Right
                End If

                ' Closing template text is expanded through DokumentDajKomentar, in the same way
                ' as the text before the articles.
                If bPredlozakPonuda.PonudaTXTDodatni.Length > 0 Then
                    Dim IspistTXTPonuda As String = kGlavna.DokumentDajKomentar(bPredlozakPonuda.PonudaTXTDodatni, RowFaktura, FileName, Tipovi.Class1.ArtikalDodatnoParent.Ponude)
                    eSection.AddParagraph(IspistTXTPonuda)
                End If
            End With

            ' The stamp needs the template switch and an existing file at the path that
            ' DajLogoPath returns.
            If bPredlozakPonuda.PonudaPECAT And File.Exists(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.PecatPathString)) Then
                Dim imagePecat As Shapes.Image = eSection.AddImage(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.PecatPathString))
                Dim BarWidth As Double
                Dim BarHeight As Double
                ' When PonudaAutoPecatSize is set, the template's width and height in centimetres
                ' are applied to the image. Otherwise the image keeps its own size, and XImage
                ' reads that size only so it can be positioned.
                If bPredlozakPonuda.PonudaAutoPecatSize Then
                    BarWidth = CDbl(bPredlozakPonuda.PonudaPecatSirina)
                    BarHeight = CDbl(bPredlozakPonuda.PonudaPecatVisina)
                    imagePecat.SetValue("Height", Unit.FromCentimeter(bPredlozakPonuda.PonudaPecatVisina))
                    imagePecat.SetValue("Width", Unit.FromCentimeter(bPredlozakPonuda.PonudaPecatSirina))
                Else
                    Using img As XImage = XImage.FromFile(bOpcijeLokalno.DajLogoPath(bPredlozakPonuda.PecatPathString))
                        ' XImage reports its size in points. It is converted to centimetres so it
                        ' matches PageWidth in the Left calculations below.
                        BarWidth = XUnit.FromPoint(img.Size.Width).Centimeter
                        BarHeight = XUnit.FromPoint(img.Size.Height).Centimeter
                    End Using
                End If
                ' Position 0 right-aligns the stamp, 1 centres it and 2 left-aligns it. Example:
                ' with PageWidth 170 mm and a 4 cm stamp, Left is 13 cm for 0 and 8.5 - 2 = 6.5 cm
                ' for 1.
                Select Case bPredlozakPonuda.PonudaPecatPozicija
                    Case 0

                        imagePecat.Left = Unit.FromCentimeter(Unit.FromMillimeter(PageWidth).Centimeter - BarWidth)
                    Case 1
                        imagePecat.Left = Unit.FromCentimeter(((Unit.FromMillimeter(PageWidth).Centimeter / 2)) - (BarWidth / 2))
                    Case 2
                        imagePecat.Left = Unit.FromMillimeter(0)
                End Select
                imagePecat.RelativeHorizontal = RelativeHorizontal.Margin
                imagePecat.RelativeVertical = RelativeVertical.Paragraph
                ' Through wrapping lets the stamp overlap the text instead of pushing it down.
                imagePecat.WrapFormat.Style = WrapStyle.Through
            End If

            ' The director's signature frame is half the text width. It sits at the right margin,
            ' level with the current line, and text may run through it.
            If bPredlozakPonuda.PonudaPotpisDirektora AndAlso bOpcijeTvrtka.PotpisDirektor.Length > 0 Then
                HeaderText = eSection.AddTextFrame
                Paragraph = HeaderText.AddParagraph(bOpcijeTvrtka.PotpisDirektor)
                HeaderText.RelativeVertical = RelativeVertical.Line
                HeaderText.RelativeHorizontal = RelativeHorizontal.Margin
                Paragraph.Format.Font = FontTablica.Clone()
                Paragraph.Format.Alignment = ParagraphAlignment.Center
                HeaderText.Top = ShapePosition.Top
                HeaderText.Left = ShapePosition.Right
                HeaderText.WrapFormat.Style = WrapStyle.Through
                HeaderText.Width = Unit.FromMillimeter(PageWidth / 2)
            End If


            ' PonudaFooter builds the footer and returns its height in millimetres. That height
            ' becomes the bottom margin, so body text stops above the footer.
            eSection.PageSetup.BottomMargin = Unit.FromMillimeter(PonudaFooter(eSection, measure, PageWidth, FontFooter))

        Next

        Try
            ' An existing file is deleted first. A failed delete, like a failed render, lands in
            ' the Catch and returns False.
            If File.Exists(_filename) Then File.Delete(_filename)
            If file_format = 0 Then
                ' For PDF, the renderer is created with True for Unicode text, then rendered and
                ' saved. Any non-zero format is written as RTF instead.
                Dim renderer As PdfDocumentRenderer = New PdfDocumentRenderer(True)
                renderer.Document = _Dokument
                renderer.RenderDocument()
                renderer.Save(_filename)
            Else
                Dim rtfRenderer As New RtfDocumentRenderer
                rtfRenderer.Render(_Dokument, _filename, Nothing)
            End If
            ' The file is opened with OtvoriDatoteku only after it has been saved without error.
            If pokreni Then
                OtvoriDatoteku(_filename)
            End If
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            ' Temp barcode images are removed whatever the outcome. A file that cannot be deleted
            ' is skipped without a message.
            For Each barkodPutanja As String In barkodPutanje
                Try
                    File.Delete(barkodPutanja)
                Catch
                End Try
            Next
        End Try

    End Function


End Class
