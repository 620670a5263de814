' Builds a report of purchased quantities per article and writes it out as a PDF or RTF file.
' ExportNabavaArtikliKolicinaPDF maps the printer's paper kind and orientation onto a MigraDoc
' page setup and builds fonts from the template in Module1.bPredlozakFaktura. It then adds the
' shared header from FakturaHeader, an optional chart image, a title with the _DatumOd to _DatumDo
' period, and a three-column table filled from _TablaProdaja. Rows follow the class's Sortiranje,
' IndexSortiranja and SortAsc settings, and four summary rows close the table. The rendered
' document replaces any existing file at _filename and is then passed to OtvoriDatoteku.
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Printing
Imports Tipovi
Imports Serilog
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering

Partial Public Class Graf
	Implements INotifyPropertyChanged, IDisposable

#Region "Declarations"


#End Region

#Region "Metode"

	''' <summary>
	''' A file_format of 0 renders a PDF and any other value renders RTF. Only the paper kind and
	''' orientation are read from _postavkePrintera. When imgGraf is Nothing, the report has no
	''' image and starts with the title.
	''' </summary>
	Public Function ExportNabavaArtikliKolicinaPDF(_filename As String, file_format As Integer, _postavkePrintera As PrinterSettings, imgGraf As System.Drawing.Image) As Byte
		Dim rezultat As Byte
		Dim indexKolone As Integer
		Dim dokument As New Document()
		dokument.Info.Author = "inFarkturiranje"
		dokument.Info.Comment = "inFarkturiranje 1.0" & vbCrLf & "http://www.product-site.example"
		If _postavkePrintera.DefaultPageSettings.Landscape Then
			dokument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Landscape
		Else
			dokument.DefaultPageSetup.Orientation = MigraDoc.DocumentObjectModel.Orientation.Portrait
		End If
		Dim sirina, visina As Unit
		Dim fontHeader, fontSadrzaj, fontUkupno, fontNaslov, fontFooter As MigraDoc.DocumentObjectModel.Font
		Dim sirinaSadrzaja As Double
		Dim mjerenje As TextMeasurement
		Dim sirinaStupca As Double
		Dim sekcija As Section
		Dim visinaHeadera As Double
		Dim tablica As Table
		Dim ukupno, minimum, maksimum, prosjek As Decimal
		Dim sortiranjeIzraz As String
		Dim redovi As DataRow()
		' Paper kinds with empty cases, and any kind not listed, leave PageFormat at the
		' document's default, so GetPageSize below measures that default format.
		Dim vrstaPapira As PaperKind = _postavkePrintera.DefaultPageSettings.PaperSize.Kind
		Select Case vrstaPapira
			Case PaperKind.A4, PaperKind.A4Small, PaperKind.A4Extra, PaperKind.A4Transverse, PaperKind.A4Plus, PaperKind.A4Rotated
				dokument.DefaultPageSetup.PageFormat = PageFormat.A4
			Case PaperKind.A2
				dokument.DefaultPageSetup.PageFormat = PageFormat.A2
			Case PaperKind.A3, PaperKind.A3Extra, PaperKind.A3Transverse, PaperKind.A3ExtraTransverse, PaperKind.A3Rotated
				dokument.DefaultPageSetup.PageFormat = PageFormat.A3
			Case PaperKind.A5, PaperKind.A5Transverse, PaperKind.A5Extra, PaperKind.A5Rotated
				dokument.DefaultPageSetup.PageFormat = PageFormat.A5
			Case PaperKind.A6, PaperKind.A6Rotated
				dokument.DefaultPageSetup.PageFormat = PageFormat.A6
			Case PaperKind.B5, PaperKind.B5Envelope, PaperKind.B5Transverse, PaperKind.B5Extra, PaperKind.B5JisRotated
				dokument.DefaultPageSetup.PageFormat = PageFormat.B5
			Case PaperKind.Ledger
				dokument.DefaultPageSetup.PageFormat = PageFormat.Ledger
			Case PaperKind.Legal, PaperKind.LegalExtra
				dokument.DefaultPageSetup.PageFormat = PageFormat.Legal
			Case PaperKind.Letter, PaperKind.LetterSmall, PaperKind.LetterExtra, PaperKind.LetterTransverse, PaperKind.LetterExtraTransverse, PaperKind.LetterPlus, PaperKind.LetterRotated
				dokument.DefaultPageSetup.PageFormat = PageFormat.Letter
			Case PaperKind.Standard11x17
				dokument.DefaultPageSetup.PageFormat = PageFormat.P11x17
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
		' GetPageSize fills sirina and visina in portrait terms for the chosen format.
		' Orientation, set above, handles the rotation, which is why the content width further
		' down depends on the Landscape flag.
		PageSetup.GetPageSize(dokument.DefaultPageSetup.PageFormat, sirina, visina)
		dokument.DefaultPageSetup.PageHeight = visina
		dokument.DefaultPageSetup.PageWidth = sirina
		' Each template font is copied into a MigraDoc font. Underline is converted through its
		' integer value, so the two underline enums are expected to share numeric values.
		fontHeader = New MigraDoc.DocumentObjectModel.Font(Module1.bPredlozakFaktura.FakturaFontV.Name, Module1.bPredlozakFaktura.FakturaFontV.Size)
		fontHeader.Bold = Module1.bPredlozakFaktura.FakturaFontV.Bold
		fontHeader.Underline = CType(CInt(Module1.bPredlozakFaktura.FakturaFontV.Underline), MigraDoc.DocumentObjectModel.Underline)
		fontHeader.Italic = Module1.bPredlozakFaktura.FakturaFontV.Italic
		fontHeader.Color = New MigraDoc.DocumentObjectModel.Color(Module1.bPredlozakFaktura.FakturaBojaHeader.A, Module1.bPredlozakFaktura.FakturaBojaHeader.R, Module1.bPredlozakFaktura.FakturaBojaHeader.G, Module1.bPredlozakFaktura.FakturaBojaHeader.B)
		fontSadrzaj = New MigraDoc.DocumentObjectModel.Font(Module1.bPredlozakFaktura.FakturaFontM.Name, Module1.bPredlozakFaktura.FakturaFontM.Size)
		fontSadrzaj.Bold = Module1.bPredlozakFaktura.FakturaFontM.Bold
		fontSadrzaj.Underline = CType(CInt(Module1.bPredlozakFaktura.FakturaFontM.Underline), MigraDoc.DocumentObjectModel.Underline)
		fontSadrzaj.Italic = Module1.bPredlozakFaktura.FakturaFontM.Italic
		fontSadrzaj.Color = New MigraDoc.DocumentObjectModel.Color(Module1.bPredlozakFaktura.FakturaBojaContent.A, Module1.bPredlozakFaktura.FakturaBojaContent.R, Module1.bPredlozakFaktura.FakturaBojaContent.G, Module1.bPredlozakFaktura.FakturaBojaContent.B)
		Dim fontDodatno As New MigraDoc.DocumentObjectModel.Font(Module1.bPredlozakFaktura.FakturaFontDodatno.Name, Module1.bPredlozakFaktura.FakturaFontDodatno.Size)
		fontDodatno.Bold = Module1.bPredlozakFaktura.FakturaFontDodatno.Bold
		fontDodatno.Underline = CType(CInt(Module1.bPredlozakFaktura.FakturaFontDodatno.Underline), MigraDoc.DocumentObjectModel.Underline)
		fontDodatno.Italic = Module1.bPredlozakFaktura.FakturaFontDodatno.Italic
		fontDodatno.Color = New MigraDoc.DocumentObjectModel.Color(Module1.bPredlozakFaktura.FakturaFontDodatnoBoja.A, Module1.bPredlozakFaktura.FakturaFontDodatnoBoja.R, Module1.bPredlozakFaktura.FakturaFontDodatnoBoja.G, Module1.bPredlozakFaktura.FakturaFontDodatnoBoja.B)
		Dim fontSadrzajBold As New MigraDoc.DocumentObjectModel.Font(Module1.bPredlozakFaktura.FakturaFontM.Name, Module1.bPredlozakFaktura.FakturaFontM.Size) With {.Bold = True, .Underline = CType(CInt(Module1.bPredlozakFaktura.FakturaFontM.Underline), MigraDoc.DocumentObjectModel.Underline), .Italic = Module1.bPredlozakFaktura.FakturaFontM.Italic}
		' The totals font is a copy of the always-bold content font and loses bold only when
		' FakturaUkupnoBold is off.
		fontUkupno = fontSadrzajBold.Clone()
		If Not Module1.bPredlozakFaktura.FakturaUkupnoBold Then
			fontUkupno.Bold = False
		End If
		fontSadrzajBold.Color = New MigraDoc.DocumentObjectModel.Color(Module1.bPredlozakFaktura.FakturaBojaContent.A, Module1.bPredlozakFaktura.FakturaBojaContent.R, Module1.bPredlozakFaktura.FakturaBojaContent.G, Module1.bPredlozakFaktura.FakturaBojaContent.B)
		fontNaslov = New MigraDoc.DocumentObjectModel.Font(Module1.bPredlozakFaktura.FakturaFontNaslov.Name, Module1.bPredlozakFaktura.FakturaFontNaslov.Size)
		fontNaslov.Bold = True
		fontNaslov.Underline = CType(CInt(Module1.bPredlozakFaktura.FakturaFontNaslov.Underline), MigraDoc.DocumentObjectModel.Underline)
		fontNaslov.Italic = Module1.bPredlozakFaktura.FakturaFontNaslov.Italic
		fontNaslov.Color = New MigraDoc.DocumentObjectModel.Color(Module1.bPredlozakFaktura.FakturaBojaNaslov.A, Module1.bPredlozakFaktura.FakturaBojaNaslov.R, Module1.bPredlozakFaktura.FakturaBojaNaslov.G, Module1.bPredlozakFaktura.FakturaBojaNaslov.B)
		fontFooter = New MigraDoc.DocumentObjectModel.Font(Module1.bPredlozakFaktura.FakturaFontF.Name, Module1.bPredlozakFaktura.FakturaFontF.Size)
		fontFooter.Bold = Module1.bPredlozakFaktura.FakturaFontF.Bold
		fontFooter.Underline = CType(CInt(Module1.bPredlozakFaktura.FakturaFontF.Underline), MigraDoc.DocumentObjectModel.Underline)
		fontFooter.Italic = Module1.bPredlozakFaktura.FakturaFontF.Italic
		fontFooter.Color = New MigraDoc.DocumentObjectModel.Color(Module1.bPredlozakFaktura.FakturaBojaFooter.A, Module1.bPredlozakFaktura.FakturaBojaFooter.R, Module1.bPredlozakFaktura.FakturaBojaFooter.G, Module1.bPredlozakFaktura.FakturaBojaFooter.B)
		' Styles are built from the header, content and footer fonts before any section or content
		' is added to the document.
		DefinirajStilove(dokument, fontHeader, fontSadrzaj, fontFooter, _postavkePrintera)
		' Because sirina and visina are portrait dimensions, a landscape page's usable width is
		' its height minus both side margins. For A4 landscape with 20 mm margins, that gives 297
		' - 40 = 257 mm.
		If _postavkePrintera.DefaultPageSettings.Landscape Then
			sirinaSadrzaja = visina.Millimeter - (dokument.DefaultPageSetup.RightMargin.Millimeter + dokument.DefaultPageSetup.LeftMargin.Millimeter)
		Else
			sirinaSadrzaja = sirina.Millimeter - (dokument.DefaultPageSetup.RightMargin.Millimeter + dokument.DefaultPageSetup.LeftMargin.Millimeter)
		End If
		dokument.Info.Title = "Pregled količina nabave artikala"
		dokument.Info.Subject = "Pregled količina nabave artikala"
		dokument.Info.Author = "inFarkturiranje"
		mjerenje = New TextMeasurement(fontSadrzaj)
		' The table gets three equal columns that together fill the content width, for example 257
		' / 3 ≈ 85.67 mm each.
		sirinaStupca = sirinaSadrzaja / 3.0R
		sekcija = dokument.AddSection()
		mjerenje.Font = fontHeader.Clone()
		' FakturaHeader returns the header's height in millimetres. Using it as the section's top
		' margin makes body content start below the header on every page.
		visinaHeadera = FakturaHeader(sekcija, mjerenje, sirinaSadrzaja)
		sekcija.PageSetup.TopMargin = Unit.FromMillimeter(visinaHeadera)
		mjerenje.Font = fontNaslov.Clone()
		If imgGraf IsNot Nothing Then
			' The chart is written as a PNG to a fixed path under DajInternetCache(), and its
			' directory is created first. Each export overwrites the same tmp.png, and MigraDoc
			' loads the image from that path only when rendering, so the file has to stay in place
			' until rendering has finished.
			If Not Directory.Exists(DajInternetCache() & "/inFarkturiranje") Then
				Directory.CreateDirectory(DajInternetCache() & "/inFarkturiranje")
			End If
			imgGraf.Save(DajInternetCache() & "/inFarkturiranje/tmp.png", System.Drawing.Imaging.ImageFormat.Png)
			Dim slika As MigraDoc.DocumentObjectModel.Shapes.Image = sekcija.AddImage(DajInternetCache() & "/inFarkturiranje/tmp.png")
			' Setting the width to the full content width with the aspect ratio locked lets the
			' image height scale proportionally.
			slika.LockAspectRatio = True
			slika.Width = Unit.FromMillimeter(sirinaSadrzaja)
		End If
		' The title has two lines, the report name and the period, with both dates formatted as
		' dd.MM.yyyy.
		Dim naslov As Paragraph = sekcija.AddParagraph("Pregled količina nabave artikala" & vbCrLf & "Razdoblje od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_DatumDo, "dd.MM.yyyy"))
		naslov.Format.Font = fontNaslov.Clone()
		naslov.Format.Alignment = ParagraphAlignment.Center
		naslov.Style = "Heading1"
		naslov.Format.SpaceBefore = Unit.FromCentimeter(1.0R)
		naslov.Format.SpaceAfter = Unit.FromCentimeter(1.0R)
		tablica = sekcija.AddTable()
		tablica.Style = "Table"
		tablica.AddColumn(Unit.FromMillimeter(sirinaStupca))
		tablica.AddColumn(Unit.FromMillimeter(sirinaStupca))
		' Only the quantity column is right-aligned, so the numbers line up by their decimals.
		tablica.AddColumn(Unit.FromMillimeter(sirinaStupca)).Format.Alignment = ParagraphAlignment.Right
		Dim redZaglavlje As Row = tablica.AddRow()
		redZaglavlje.Format.Font = fontSadrzaj.Clone()
		' indexKolone starts at 0 because it is an unassigned Integer, so the header fills columns
		' 0, 1 and 2.
		redZaglavlje.Cells(indexKolone).AddParagraph("Šifra")
		indexKolone += 1
		redZaglavlje.Cells(indexKolone).AddParagraph("Naziv")
		indexKolone += 1
		redZaglavlje.Cells(indexKolone).AddParagraph("Količina")
		' At this point the table holds only the header row, so these top and bottom edges frame
		' just the header. Data rows get their own bottom border inside the loop.
		tablica.SetEdge(0, 0, tablica.Columns.Count, tablica.Rows.Count, Edge.Top, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
		tablica.SetEdge(0, 0, tablica.Columns.Count, tablica.Rows.Count, Edge.Bottom, MigraDoc.DocumentObjectModel.BorderStyle.Single, 1)
		' Compute returns DBNull when no row matches the filter, and CDec then throws, so each
		' catch falls back to 0. AVG and SUM include zero quantities, while MAX and MIN skip them.
		' For quantities 0, 2 and 4, this gives AVG 2, SUM 6, MAX 4 and MIN 2.
		Try
			prosjek = CDec(_TablaProdaja.Compute("AVG(kolicina)", "kolicina IS NOT NULL"))
		Catch ex As Exception
			prosjek = 0D
		End Try
		Try
			maksimum = CDec(_TablaProdaja.Compute("MAX(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0"))
		Catch ex As Exception
			maksimum = 0D
		End Try
		Try
			minimum = CDec(_TablaProdaja.Compute("MIN(kolicina)", "kolicina IS NOT NULL AND kolicina <> 0"))
		Catch ex As Exception
			minimum = 0D
		End Try
		Try
			ukupno = CDec(_TablaProdaja.Compute("SUM(kolicina)", "kolicina IS NOT NULL"))
		Catch ex As Exception
			ukupno = 0D
		End Try
		' An empty sort expression is kept when sorting is off or IndexSortiranja is not 0, 1 or
		' 2. Indexes 0 to 2 sort on sifra, naziv and kolicina, with DESC added when SortAsc is
		' false.
		sortiranjeIzraz = String.Empty
		If Sortiranje Then
			Select Case IndexSortiranja
				Case 0
					If SortAsc Then
						sortiranjeIzraz = "sifra"
					Else
						sortiranjeIzraz = "sifra DESC"
					End If
				Case 1
					If SortAsc Then
						sortiranjeIzraz = "naziv"
					Else
						sortiranjeIzraz = "naziv DESC"
					End If
				Case 2
					If SortAsc Then
						sortiranjeIzraz = "kolicina"
					Else
						sortiranjeIzraz = "kolicina DESC"
					End If
			End Select
		End If
		' An empty filter selects every row, and an empty sort expression leaves the rows in the
		' table's own order.
		redovi = _TablaProdaja.Select(String.Empty, sortiranjeIzraz)
		For i As Integer = 0 To redovi.Length - 1
			indexKolone = 0
			Dim red As Row = tablica.AddRow()
			red.Format.Font = fontSadrzaj.Clone()
			red.Cells(indexKolone).AddParagraph(redovi(i)("sifra").ToString())
			indexKolone += 1
			red.Cells(indexKolone).AddParagraph(redovi(i)("naziv").ToString())
			indexKolone += 1
			' Quantities are shown with two decimal places, matching the summary rows below.
			red.Cells(indexKolone).AddParagraph(FormatNumber(redovi(i)("kolicina"), 2))
			red.Borders.Bottom.Visible = True
		Next
		' Each summary row puts its label in the Naziv column (index 1) and its value in the
		' Količina column (index 2), leaving the Šifra cell empty. indexKolone is reset to 1
		' before every row for this reason.
		indexKolone = 1
		Dim redUkupno As Row = tablica.AddRow()
		redUkupno.Format.Font = fontUkupno.Clone()
		redUkupno.Cells(indexKolone).AddParagraph("UKUPNO")
		indexKolone += 1
		redUkupno.Cells(indexKolone).AddParagraph(FormatNumber(ukupno, 2))
		indexKolone = 1
		Dim redMax As Row = tablica.AddRow()
		redMax.Format.Font = fontUkupno.Clone()
		redMax.Cells(indexKolone).AddParagraph("MAX")
		indexKolone += 1
		redMax.Cells(indexKolone).AddParagraph(FormatNumber(maksimum, 2))
		indexKolone = 1
		Dim redMin As Row = tablica.AddRow()
		redMin.Format.Font = fontUkupno.Clone()
		redMin.Cells(indexKolone).AddParagraph("MIN")
		indexKolone += 1
		redMin.Cells(indexKolone).AddParagraph(FormatNumber(minimum, 2))
		indexKolone = 1
		Dim redAvg As Row = tablica.AddRow()
		redAvg.Format.Font = fontUkupno.Clone()
		redAvg.Cells(indexKolone).AddParagraph("AVG")
		indexKolone += 1
		redAvg.Cells(indexKolone).AddParagraph(FormatNumber(prosjek, 2))
		indexKolone = 1
		' Any existing file is deleted before rendering. If the delete fails, for example because
		' the file is open elsewhere, the error message is shown and the method returns without
		' rendering or opening anything.
		If File.Exists(_filename) Then
			Try
				File.Delete(_filename)
			Catch ex As Exception
				MsgBox(ex.Message)
				Return rezultat
			End Try
		End If
		If file_format = 0 Then
			' The True argument makes the PDF renderer use Unicode text, so characters such as š
			' and č in the labels are kept.
			Dim renderer As New PdfDocumentRenderer(True) With {.Document = dokument}
			renderer.RenderDocument()
			renderer.Save(_filename)
		Else
			' The RTF renderer writes straight to _filename, and Nothing is passed for the working
			' directory.
			Call New RtfDocumentRenderer().Render(dokument, _filename, Nothing)
		End If
		' The file is opened only after it has been completely written in the chosen format.
		OtvoriDatoteku(_filename)
		Return rezultat
	End Function

#End Region

End Class
