' Appends the totals block of a wholesale delivery note to a MigraDoc table, one row per requested
' total, each with a right-aligned label spanning the left columns and an amount in the indKolona
' cell. The caller's row count decides which DataRow totals appear and in what order. Template
' column visibility decides whether a rebate or a discount row is shown, and StriktnoRacunanje
' decides the decimals. When both euro display options are on, two more rows with a converted
' total and the exchange rate follow, and the returned count grows by two so the caller can
' account for them.
Imports System.Data.SQLite
Imports Baza.Module1
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering

Partial Public Class Exporter
	Implements IDisposable

#Region "Exporter - Varijable"

#End Region

#Region "Exporter - Funkcije"

	''' <summary>
	''' Returns KolkoRedova, plus 2 when the euro rows are added; pdfRedak, paragraf and KolkoRedova
	''' are passed ByVal, so reassigning them here never reaches the caller, and only the table is
	''' changed. The DataRow must hold every column the taken branch reads (IznosPlusRabat, Iznos,
	''' Rabat, Popust, Pdv, Ukupno, and Datum for euro rows), or DataRow.Item throws.
	''' </summary>
	Private Function IznosUkupnoOtpremnicaVeleprodaja(KolkoRedova As Integer, indKolona As Integer, redak As DataRow, strValuta As String, tabla As Table, pdfRedak As Row, paragraf As Paragraph, PdfFontUkupno As Font) As Integer
		' PopustTekst tracks discount use for the amount cells and RabatTekst does the same for
		' the label cells; both start False, so row 3 can show Popust only when row 2 did not
		' already show it.
		Dim PopustTekst As Boolean, RabatTekst As Boolean

		' Only i from 1 to 6 matches a Case, so a count above 6 adds no further rows, although the
		' full count is still returned. Traced: 3 gives Iznos, Pdv, Ukupno; 5 gives
		' IznosPlusRabat, Rabat or Popust, Popust or Iznos, Pdv, Ukupno; 6 inserts Iznos before
		' Pdv.
		For i = 1 To KolkoRedova
			' Both are cleared each pass so the formatting checks below never restyle the previous
			' row's paragraph.
			pdfRedak = Nothing
			paragraf = Nothing

			' Strict calculation uses the template's price decimals for every amount; the Else
			' branch repeats the same layout with exactly 2 decimals, so a layout change must be
			' made in both branches.
			If bOpcijeTvrtka.StriktnoRacunanje Then
				Select Case i
					Case 1
						' Five or more rows start with the amount before rebate; fewer rows start
						' with the plain Iznos, because no rebate or discount line follows.
						If Not KolkoRedova < 5 Then
							pdfRedak = tabla.AddRow
							' With more than five columns the last two cells are merged into one
							' amount cell; cell 0 is merged later in the pass so the two spans
							' meet.
							If tabla.Columns.Count > 5 Then
								pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
							End If
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("IznosPlusRabat"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						Else
							pdfRedak = tabla.AddRow
							If tabla.Columns.Count > 5 Then
								pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
							End If
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Iznos"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						End If
					Case 2
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						If KolkoRedova >= 5 Then
							' Any visible rebate column puts the Rabat total in row 2; with none
							' visible, the discount total takes its place.
							If bPredlozakOtpremnica.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("RabatPosto") Then
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Rabat"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
							Else
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Popust"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
								' Marks that the discount is already printed, so row 3 falls
								' through to Iznos instead of printing Popust twice.
								PopustTekst = True
							End If
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Pdv"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						End If
					Case 3
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						If KolkoRedova >= 5 Then
							' And on two Booleans gives the same result as AndAlso here; both
							' checks are cheap.
							If Not PopustTekst And (bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto")) Then
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Popust"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
								PopustTekst = True
							Else
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Iznos"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
							End If
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Ukupno"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						End If
					Case 4
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						' Strictly above 5, meaning 6, because with exactly 5 rows the Iznos line
						' is dropped and row 4 becomes the tax row.
						If KolkoRedova > 5 Then
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Iznos"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Pdv"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						End If
					Case 5
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						If KolkoRedova > 5 Then
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Pdv"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Ukupno"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
						End If
					Case 6
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Ukupno"), bOpcijeTvrtka.OtpremnicaCijenaDecimala) & " " & strValuta)
				End Select
			Else
				' Same row selection as the strict branch, but always with 2 decimals.
				Select Case i
					Case 1
						If Not KolkoRedova < 5 Then
							pdfRedak = tabla.AddRow
							If tabla.Columns.Count > 5 Then
								pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
							End If
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("IznosPlusRabat"), 2) & " " & strValuta)
						Else
							pdfRedak = tabla.AddRow
							If tabla.Columns.Count > 5 Then
								pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
							End If
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Iznos"), 2) & " " & strValuta)
						End If
					Case 2
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						If KolkoRedova >= 5 Then
							If bPredlozakOtpremnica.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("RabatPosto") Then
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Rabat"), 2) & " " & strValuta)
							Else
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Popust"), 2) & " " & strValuta)
								PopustTekst = True
							End If
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Pdv"), 2) & " " & strValuta)
						End If
					Case 3
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						If KolkoRedova >= 5 Then
							If Not PopustTekst And (bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto")) Then
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Popust"), 2) & " " & strValuta)
								PopustTekst = True
							Else
								paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Iznos"), 2) & " " & strValuta)
							End If
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Ukupno"), 2) & " " & strValuta)
						End If
					Case 4
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						If KolkoRedova > 5 Then
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Iznos"), 2) & " " & strValuta)
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Pdv"), 2) & " " & strValuta)
						End If
					Case 5
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						If KolkoRedova > 5 Then
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Pdv"), 2) & " " & strValuta)
						Else
							paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Ukupno"), 2) & " " & strValuta)
						End If
					Case 6
						pdfRedak = tabla.AddRow
						If tabla.Columns.Count > 5 Then
							pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
						End If
						paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(redak.Item("Ukupno"), 2) & " " & strValuta)
				End Select
			End If

			' Each paragraph gets its own clone of the totals font, so later changes to one
			' paragraph's font cannot affect another.
			If paragraf IsNot Nothing Then
				paragraf.Format.Font = PdfFontUkupno.Clone
				paragraf.Format.Alignment = ParagraphAlignment.Right
			End If
			' For 7 columns, cell 0 spans columns 0 to 4 next to the 5-6 amount cell; for 5
			' columns, cell 0 spans 0 to 3 and the amount sits in column 4.
			If pdfRedak IsNot Nothing Then
				If tabla.Columns.Count > 5 Then
					pdfRedak.Cells(0).MergeRight = tabla.Columns.Count - 3
				Else
					pdfRedak.Cells(0).MergeRight = tabla.Columns.Count - 2
				End If
			End If
			' Labels follow the same Case and count tests as the amounts, so any change to the
			' amount order must be copied here or labels and values drift apart.
			Select Case i
				Case 1
					If KolkoRedova >= 5 Then
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosIznos)
					Else
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosUkupno)
					End If
				Case 2
					If KolkoRedova >= 5 Then
						If bPredlozakOtpremnica.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("RabatPosto") Then
							paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.RabatUkupno)
						Else
							paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PopustUkupno)
							' Mirrors PopustTekst so row 3's label agrees with row 3's amount.
							RabatTekst = True
						End If
					Else
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PorezUkupno)
					End If
				Case 3
					If KolkoRedova >= 5 Then
						If Not RabatTekst And (bPredlozakOtpremnica.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakOtpremnica.ArtikliKolonaVidljiva("PopustPosto")) Then
							paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PopustUkupno)
							RabatTekst = True
						Else
							paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosUkupno)
						End If
					Else
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.DokumentUkupno)
					End If
				Case 4
					If KolkoRedova > 5 Then
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosUkupno)
					Else
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PorezUkupno)
					End If
				Case 5
					If KolkoRedova > 5 Then
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PorezUkupno)
					Else
						paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.DokumentUkupno)
					End If
				Case 6
					paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.DokumentUkupno)
			End Select
			If paragraf IsNot Nothing Then
				paragraf.Format.Font = PdfFontUkupno.Clone
				paragraf.Format.Alignment = ParagraphAlignment.Right
			End If
		Next

		' Both the general euro display option and the delivery-note option must be set before the
		' two extra rows are added.
		If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanOtpremnice Then
			' The extra rows use the template's main font and content colour instead of
			' PdfFontUkupno, so they stand apart from the totals above.
			Dim PdfFontSuma As MigraDoc.DocumentObjectModel.Font = New Font(bPredlozakOtpremnica.OtpremnicaFontM.Name, bPredlozakOtpremnica.OtpremnicaFontM.Size)
			PdfFontSuma.Bold = bPredlozakOtpremnica.OtpremnicaFontM.Bold
			PdfFontSuma.Underline = bPredlozakOtpremnica.OtpremnicaFontM.Underline
			PdfFontSuma.Italic = bPredlozakOtpremnica.OtpremnicaFontM.Italic
			PdfFontSuma.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakOtpremnica.OtpremnicaBojaContent.A, bPredlozakOtpremnica.OtpremnicaBojaContent.R, bPredlozakOtpremnica.OtpremnicaBojaContent.G, bPredlozakOtpremnica.OtpremnicaBojaContent.B)

			'dodaj red suma
			pdfRedak = tabla.AddRow
			' The label depends on the document date, read from the same row as the totals.
			paragraf = pdfRedak.Cells(0).AddParagraph(kGlavna.ValutaUkupnoString(redak.Item("Datum")))
			paragraf.Format.Font = PdfFontSuma.Clone
			paragraf.Format.Alignment = ParagraphAlignment.Right
			' Converts the Ukupno total with the document year; the suffix is " EUR" for years
			' before 2023 and " HRK" from 2023 on, and the amount always has 2 decimals.
			paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(RacunajFiksniTecajEuro(redak.Item("Ukupno"), CDate(redak.Item("Datum")).Year), 2) & IIf(CDate(redak.Item("Datum")).Year < 2023, " EUR", " HRK"))
			paragraf.Format.Font = PdfFontSuma.Clone
			paragraf.Format.Alignment = ParagraphAlignment.Right
			' Merges are set after the paragraphs are added, giving the same spans as the totals
			' rows.
			If tabla.Columns.Count > 5 Then
				pdfRedak.Cells(0).MergeRight = tabla.Columns.Count - 3
			Else
				pdfRedak.Cells(0).MergeRight = tabla.Columns.Count - 2
			End If
			If tabla.Columns.Count > 5 Then
				pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
			End If

			pdfRedak = tabla.AddRow
			paragraf = pdfRedak.Cells(0).AddParagraph(bOpcijeTvrtka.EuroRujanOpcije.EuroTecajString)
			paragraf.Format.Font = PdfFontSuma.Clone
			paragraf.Format.Alignment = ParagraphAlignment.Right
			' The rate is printed with 5 decimals and no currency suffix.
			paragraf = pdfRedak.Cells(indKolona).AddParagraph(FormatNumber(bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 5))
			paragraf.Format.Font = PdfFontSuma.Clone
			paragraf.Format.Alignment = ParagraphAlignment.Right
			If tabla.Columns.Count > 5 Then
				pdfRedak.Cells(0).MergeRight = tabla.Columns.Count - 3
			Else
				pdfRedak.Cells(0).MergeRight = tabla.Columns.Count - 2
			End If
			If tabla.Columns.Count > 5 Then
				pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
			End If
			' Counts the two rows just added so the caller's row total includes them.
			KolkoRedova = KolkoRedova + 2

		End If
		Return KolkoRedova
	End Function
#End Region

End Class
