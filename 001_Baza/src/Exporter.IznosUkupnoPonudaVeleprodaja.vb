' Adds the totals block under a MigraDoc table for a document. It writes one row per summary line,
' with a right-aligned caption spanning the left cells and a formatted amount in the value column.
' The caller passes the number of summary lines, the DataRow with the totals and the target table.
' That count picks a short layout (amount, tax, total) or a long one that also shows the amount
' before rebate and the rebate or discount totals. Column positions come from the table width and
' the combined two-currency flag, and combined mode adds a converted amount to each line. Option
' Compare Text makes string comparisons here case-insensitive, including the currency-code check
' that can add two fixed-rate euro rows at the end.
Option Compare Text

Imports System.Data.SQLite
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Shapes
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports NPOI
Imports NPOI.HPSF
Imports NPOI.HSSF.Record
Imports NPOI.HSSF.UserModel
Imports NPOI.SS
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf


Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' KolkoRedova picks the layout: 5 or 6 gives the long form, and smaller values give the short
    ''' one. redak must contain the columns Iznos, IznosPlusRabat, Rabat, Popust, Pdv, Ukupno and
    ''' Datum, and in combined mode also Tecaj and TecajJedinica. pdfRedak and paragraf are
    ''' overwritten before use, so they act only as locals. strValuta is added after each main
    ''' amount and strValutaIno after each converted one.
    ''' </summary>
    Private Function IznosUkupnoPonudaVeleprodaja(ByVal KolkoRedova As Integer, ByVal redak As DataRow, ByVal strValuta As String, ByVal tabla As MigraDoc.DocumentObjectModel.Tables.Table, ByVal pdfRedak As MigraDoc.DocumentObjectModel.Tables.Row, ByVal paragraf As MigraDoc.DocumentObjectModel.Paragraph, ByVal PdfFontUkupno As MigraDoc.DocumentObjectModel.Font, ByVal PdfFontInoKombinirani As MigraDoc.DocumentObjectModel.Font, ByVal strValutaIno As String, ByVal jeKombinirani As Boolean, ByVal _ValutaJeManjaOdOsnovne As Boolean, ByVal _IspisUOsnovnomJeziku As Boolean) As Integer

        Dim PdfFontM As New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size)

        Dim iKolonaZaUpisVrijednosti As Integer
        Dim iKolonaZaUpisStope As Integer
        Dim iKolonaZaUpisOznakeValute As Integer
        Dim iKolonaZaUpisIzvorneValute As Integer

        ' The currency-marker index is used only as a width threshold. In combined mode it is one
        ' higher because the converted-amount column takes an extra slot.
        If jeKombinirani Then
            iKolonaZaUpisOznakeValute = 6
        Else
            iKolonaZaUpisOznakeValute = 5
        End If

        ' A table wider than the threshold leaves the value in the second-to-last column and
        ' merges it with the last one. For example, 7 columns without combined mode gives value
        ' column 5, source-currency column 4, and captions spanning columns 0 to 4. With 8 columns
        ' in combined mode, the value is in 6, the converted amount in 5, and captions span 0 to
        ' 4.
        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
            iKolonaZaUpisVrijednosti = tabla.Columns.Count - 2
        Else
            iKolonaZaUpisVrijednosti = tabla.Columns.Count - 1
        End If

        ' The converted amount sits just left of the value, and the caption merge stops one column
        ' before that. Without combined mode, iKolonaZaUpisStope stays 0 and is not read.
        If jeKombinirani Then
            iKolonaZaUpisStope = iKolonaZaUpisVrijednosti - 1
            iKolonaZaUpisIzvorneValute = iKolonaZaUpisStope - 1
        Else
            iKolonaZaUpisIzvorneValute = iKolonaZaUpisVrijednosti - 1
        End If

        ' Holds the converted amount of the current summary line. It is recomputed in each
        ' combined-mode iteration before it is written.
        Dim iIznosInoKombinirani As Decimal


        ' These two flags record that the discount (Popust) total has already been used as the
        ' second line, so the third line does not repeat it. One flag covers the amounts and the
        ' other the captions, and both start False.
        Dim iRabatUkupnoIspisan As Boolean
        Dim iRabatUkupnoNazivIspisan As Boolean

        ' Each pass adds one table row: first the main amount, then the optional converted amount,
        ' then the caption. All three steps pick the same data column for a given i, so value and
        ' caption stay aligned.
        For i As Integer = 1 To KolkoRedova
            ' These are cleared so that the Nothing checks after the Select only act on a
            ' paragraph created in this pass.
            pdfRedak = Nothing
            paragraf = Nothing

            ' Strict mode formats main amounts with the configured number of price decimals. The
            ' Else branch below mirrors the same row logic with a fixed 2 decimals.
            If bOpcijeTvrtka.StriktnoRacunanje Then
                Select Case i
                    Case 1
                        ' The long layout opens with the amount before rebate (IznosPlusRabat).
                        ' The short layout opens with the net amount, Iznos.
                        If KolkoRedova >= 5 Then
                            pdfRedak = tabla.AddRow()
                            If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                                ' On a wide table the value cell absorbs the last column. The cell
                                ' at Columns.Count - 2 is the same index as
                                ' iKolonaZaUpisVrijednosti in that case.
                                pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                            End If
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("IznosPlusRabat"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                            paragraf.AddFormattedText()
                        Else
                            pdfRedak = tabla.AddRow()
                            If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                                pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                            End If
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Iznos"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 2
                        pdfRedak = tabla.AddRow()

                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If

                        If KolkoRedova >= 5 Then
                            If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Rabat"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                            Else
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Popust"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                                iRabatUkupnoIspisan = True
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Pdv"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 3
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        If KolkoRedova >= 5 Then
                            If Not iRabatUkupnoIspisan And (bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto")) Then
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Popust"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                                iRabatUkupnoIspisan = True
                            Else
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Iznos"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Ukupno"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 4
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Iznos"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Pdv"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 5
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Pdv"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Ukupno"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 6
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Ukupno"), bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                End Select
            Else
                ' Same row choices as the strict branch, but amounts are always formatted with 2
                ' decimals.
                Select Case i
                    Case 1
                        If KolkoRedova >= 5 Then
                            pdfRedak = tabla.AddRow()
                            If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                                pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                            End If
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("IznosPlusRabat"), 2) & " " & strValuta)
                        Else
                            pdfRedak = tabla.AddRow()
                            If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                                pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                            End If
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                        End If
                    Case 2
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        If KolkoRedova >= 5 Then
                            If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Rabat"), 2) & " " & strValuta)
                            Else
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Popust"), 2) & " " & strValuta)
                                iRabatUkupnoIspisan = True
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Pdv"), 2) & " " & strValuta)
                        End If
                    Case 3
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        If KolkoRedova >= 5 Then
                            If Not iRabatUkupnoIspisan And (bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto")) Then
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Popust"), 2) & " " & strValuta)
                                iRabatUkupnoIspisan = True
                            Else
                                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                        End If
                    Case 4
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Pdv"), 2) & " " & strValuta)
                        End If
                    Case 5
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Pdv"), 2) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                        End If
                    Case 6
                        pdfRedak = tabla.AddRow()
                        If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                            pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        End If
                        paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                End Select
            End If
            ' paragraf is Nothing only if no Case matched this i. Each paragraph gets its own
            ' clone of the font rather than sharing the caller's Font object.
            If paragraf IsNot Nothing Then
                paragraf.Format.Font = PdfFontUkupno.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
            End If

            ' Combined mode adds the same line converted to the second currency. It uses the row's
            ' exchange rate divided by its unit count, rounded to 2 decimals.
            If jeKombinirani Then

                Select Case i
                    Case 1
                        If KolkoRedova >= 5 Then
                            ' When the foreign currency is not the smaller unit, the amount is
                            ' divided by Tecaj / TecajJedinica; otherwise it is multiplied. For
                            ' example, Iznos 150 with Tecaj 750 and TecajJedinica 100 gives a
                            ' ratio of 7.5 and 150 / 7.5 = 20.00. A zero Tecaj makes the Decimal
                            ' division throw DivideByZeroException.
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta jeDecimalniBroj
                                iIznosInoKombinirani = Math.Round(CDec(redak("IznosPlusRabat")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("IznosPlusRabat")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        Else
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta je decimalni broj
                                iIznosInoKombinirani = Math.Round(CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    Case 2

                        If KolkoRedova >= 5 Then
                            If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                                If _ValutaJeManjaOdOsnovne = False Then
                                    'multiplicator valuta je decimalni broj
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Rabat")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Rabat")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                            Else
                                If _ValutaJeManjaOdOsnovne = False Then
                                    'multiplicator valuta je decimalni broj
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Popust")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Popust")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                                iRabatUkupnoIspisan = True
                            End If
                        Else
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta je decimalni broj
                                iIznosInoKombinirani = Math.Round(CDec(redak("Pdv")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("Pdv")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If

                    Case 3
                        If KolkoRedova >= 5 Then
                            ' This test does not read the flag, but it picks the same line as the
                            ' main-amount branch. The flag is False only when a rebate column is
                            ' visible, so both branches choose Popust exactly when rebate and
                            ' discount columns are both visible.
                            If (bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto")) And (bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto")) Then
                                If _ValutaJeManjaOdOsnovne = False Then
                                    'multiplicator valuta je decimalni broj
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Popust")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Popust")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                                iRabatUkupnoIspisan = True
                            Else
                                If _ValutaJeManjaOdOsnovne = False Then
                                    'multiplicator valuta je decimalni broj
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    iIznosInoKombinirani = Math.Round(CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                            End If
                        Else
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta je decimalni broj
                                iIznosInoKombinirani = Math.Round(CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If

                    Case 4
                        If KolkoRedova > 5 Then
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta je decimalni broj
                                iIznosInoKombinirani = Math.Round(CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        Else
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta je decimalni broj
                                iIznosInoKombinirani = Math.Round(CDec(redak("Pdv")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("Pdv")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    Case 5
                        If KolkoRedova > 5 Then
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta je decimalni broj
                                iIznosInoKombinirani = Math.Round(CDec(redak("Pdv")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("Pdv")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        Else
                            If _ValutaJeManjaOdOsnovne = False Then
                                'multiplicator valuta je decimalni broj
                                iIznosInoKombinirani = Math.Round(CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                iIznosInoKombinirani = Math.Round(CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    ' The last line of the six-line form converts the grand total.
                    Case 6
                        'Ukupno
                        If _ValutaJeManjaOdOsnovne = False Then
                            'multiplicator valuta je decimalni broj
                            iIznosInoKombinirani = Math.Round(CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                        Else
                            iIznosInoKombinirani = Math.Round(CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                        End If
                End Select

                ' The converted value is already rounded to 2 decimals but is formatted with the
                ' configured price decimals. With 4 decimals, 20.00 prints as 20.0000. This cell
                ' is reached in every combined pass, so pdfRedak must have been created above for
                ' that i.
                paragraf = pdfRedak.Cells(iKolonaZaUpisStope).AddParagraph(FormatNumber(iIznosInoKombinirani, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValutaIno)
                If paragraf IsNot Nothing Then
                    paragraf.Format.Font = PdfFontInoKombinirani.Clone
                    paragraf.Format.Alignment = ParagraphAlignment.Right
                End If
            End If

            Select Case i
                Case 1
                    If KolkoRedova >= 5 Then
                        paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosIznos)
                    Else
                        paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosUkupno)
                    End If
                Case 2
                    If KolkoRedova >= 5 Then
                        If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.RabatUkupno)
                        Else
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PopustUkupno)
                            iRabatUkupnoNazivIspisan = True
                        End If
                    Else
                        paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PorezUkupno)
                    End If
                Case 3
                    If KolkoRedova >= 5 Then
                        If Not iRabatUkupnoNazivIspisan And (bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto")) Then
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PopustUkupno)
                            iRabatUkupnoNazivIspisan = True
                        Else
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosUkupno)
                        End If
                    Else
                        paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.DokumentUkupno)
                    End If
                Case 4
                    ' The same >5 split as the amounts keeps the net-amount and tax captions
                    ' beside their figures.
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

            ' The caption cell is merged right across every column up to the source-currency
            ' column. The caption therefore spans the left part of the row and ends just before
            ' the converted amount or value.
            If paragraf IsNot Nothing Then
                pdfRedak.Cells(0).MergeRight = iKolonaZaUpisIzvorneValute
                paragraf.Format.Font = PdfFontUkupno.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
            End If
        Next

        ' Extra euro rows appear only when both euro display options are on, the layout is not
        ' combined, and the document currency equals the base-currency code valid on the document
        ' date. That code comes from kGlavna, and the comparison ignores case because of Option
        ' Compare Text.
        If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanPonude AndAlso Not jeKombinirani AndAlso strValuta = kGlavna.DajParametarOsnovneValute("Oznaka", redak("Datum")) Then
            ' When _IspisUOsnovnomJeziku is False, nothing more is added even if the euro
            ' conditions hold.
            If _IspisUOsnovnomJeziku Then

                ' These rows use the medium template font's face, size and style with the
                ' template's content colour. This keeps them separate from the totals font passed
                ' in.
                Dim paragrafFontDodaciPrekogStornoRabata As New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size)
                paragrafFontDodaciPrekogStornoRabata.Bold = bPredlozakPonuda.PonudaFontM.Bold
                paragrafFontDodaciPrekogStornoRabata.Underline = bPredlozakPonuda.PonudaFontM.Underline
                paragrafFontDodaciPrekogStornoRabata.Italic = bPredlozakPonuda.PonudaFontM.Italic
                paragrafFontDodaciPrekogStornoRabata.Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)


                ' The first extra row shows the grand total converted by RacunajFiksniTecajEuro
                ' for the document year.
                pdfRedak = tabla.AddRow()
                paragraf = pdfRedak.Cells(0).AddParagraph(kGlavna.ValutaUkupnoString(redak("Datum")))
                paragraf.Format.Font = paragrafFontDodaciPrekogStornoRabata.Clone

                paragraf.Format.Alignment = ParagraphAlignment.Right

                ' The currency suffix depends on the document year compared with a fixed year in
                ' the code. Amounts here always use 2 decimals, whatever the strict setting.
                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(RacunajFiksniTecajEuro(redak("Ukupno"), CDate(redak("Datum")).Year), 2) & IIf(CDate(redak("Datum")).Year < 2023, " EUR", " HRK"))
                paragraf.Format.Font = paragrafFontDodaciPrekogStornoRabata.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
                ' The merges copy the main totals rows: the caption spans up to the
                ' source-currency column, and on a wide table the value cell also covers the last
                ' column.
                pdfRedak.Cells(0).MergeRight = iKolonaZaUpisIzvorneValute
                If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                    pdfRedak.Cells(iKolonaZaUpisVrijednosti).MergeRight = 1
                End If


                ' The second extra row shows the configured conversion-rate caption with the rate
                ' formatted to 5 decimals.
                pdfRedak = tabla.AddRow()
                paragraf = pdfRedak.Cells(0).AddParagraph(bOpcijeTvrtka.EuroRujanOpcije.EuroTecajString)
                paragraf.Format.Font = paragrafFontDodaciPrekogStornoRabata.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                paragraf = pdfRedak.Cells(iKolonaZaUpisVrijednosti).AddParagraph(FormatNumber(bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 5))
                paragraf.Format.Font = paragrafFontDodaciPrekogStornoRabata.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                pdfRedak.Cells(0).MergeRight = iKolonaZaUpisIzvorneValute
                If tabla.Columns.Count > iKolonaZaUpisOznakeValute Then
                    pdfRedak.Cells(iKolonaZaUpisVrijednosti).MergeRight = 1
                End If
                ' Adds the two rows just appended to the row count. KolkoRedova is passed ByVal,
                ' so the increment stays inside this call.
                KolkoRedova += 2
            End If
        End If

    End Function

End Class
