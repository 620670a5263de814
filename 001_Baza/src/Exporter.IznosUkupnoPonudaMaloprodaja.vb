' Builds the summary rows at the foot of an offer's item table in a MigraDoc document, one
' optional row per slot, each with a right-aligned label and an amount from the offer's DataRow. A
' slot's position and the slot count decide which field it shows (IznosPlusRabat, Rabat, Popust,
' Iznos or Ukupno), and template column visibility decides between discount fields. In the
' combined layout each row also gets the amount converted into a second currency through the row's
' exchange rate. Slots that get no row are counted and the count is returned. Two optional rows
' can follow, showing the total converted by RacunajFiksniTecajEuro and the rate itself. Option
' Compare Text makes the currency-code comparison at the end ignore case.
Option Compare Text

Imports NPOI.HSSF.UserModel
Imports NPOI.SS.Formula.Functions
Imports NPOI.SS.UserModel
Imports System.Drawing
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Styles
Imports MigraDoc.RtfRendering
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Public Class Exporter
    Implements IDisposable

#Region "Statistika"

#End Region

#Region "Privatne funkcije"


    ''' <summary>
    ''' Appends up to KolkoRedova summary rows to tabla and returns how many slots got no row. With
    ''' 5 or more slots, slot 1 shows IznosPlusRabat and slot 2 a discount when a discount column is
    ''' visible. Above 5, slot 3 shows Popust or Iznos and slot 4 shows Ukupno. At 4 or 5 slots,
    ''' slot 3 shows Ukupno, and below 5, slot 1 shows Ukupno. pdfRedak and paragraf are only
    ''' working variables and are cleared each slot. Example: KolkoRedova 6 gives rows in slots 1 to
    ''' 4 and returns 2 for slots 5 and 6.
    ''' </summary>
    Private Function IznosUkupnoPonudaMaloprodaja(KolkoRedova As Integer, redak As DataRow, strValuta As String, tabla As MigraDoc.DocumentObjectModel.Tables.Table,
                           pdfRedak As MigraDoc.DocumentObjectModel.Tables.Row, paragraf As Paragraph,
                           PdfFontUkupno As MigraDoc.DocumentObjectModel.Font, PdfFontInoKombinirani As MigraDoc.DocumentObjectModel.Font,
                           strValutaIno As String,
                           jeKombinirani As Boolean,
                           _ValutaJeManjaOdOsnovne As Boolean,
                           _IspisUOsnovnomJeziku As Boolean) As Integer

        Dim PdfFontM As New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size)

        Dim _broj_kolona As Integer

        ' Column index that the label cell 0 merges right up to, so the label covers cells 0
        ' through this index.
        Dim IndexColoneGdjeIdeUkupnoString As Integer
        Dim IndexColoneGdjeIdeUkupniIznos As Integer
        ' Column that receives the converted amount in the combined layout.
        Dim IndexColoneGdjeIdeUkupniIznos2 As Integer

        Dim _kolikoPoKolona As Integer
        ' The wide-table threshold is 6 columns for the combined layout and 5 otherwise.
        If jeKombinirani Then _kolikoPoKolona = 6 Else _kolikoPoKolona = 5

        ' _broj_kolona is the index of the base amount cell. Above the threshold it is the
        ' second-to-last column, which each row merges with the last one. Otherwise it is the last
        ' column. Example: 7 columns, not combined: 7 > 5 gives index 5, spanning cells 5 and 6,
        ' while 5 columns give index 4.
        If tabla.Columns.Count > _kolikoPoKolona Then _broj_kolona = tabla.Columns.Count - 2 Else _broj_kolona = tabla.Columns.Count - 1

        ' Example: 8 columns combined gives amount 6, foreign amount 5 and label span 4 (cells 0
        ' to 4). 7 columns not combined gives amount 5 and label span 4.
        If jeKombinirani Then
            IndexColoneGdjeIdeUkupniIznos2 = _broj_kolona - 1
            IndexColoneGdjeIdeUkupnoString = IndexColoneGdjeIdeUkupniIznos2 - 1
        Else
            IndexColoneGdjeIdeUkupnoString = _broj_kolona - 1
        End If

        ' Counts slots that end without a row, and is the function's result.
        Dim brojacUpisanihTagova As Integer = 0
        ' Set once a Popust amount is written so slot 3 does not repeat it. It lives across
        ' iterations.
        Dim rabatDodan As Boolean
        ' Declared outside the loop, so it keeps its last value from one slot to the next.
        Dim iznos As Decimal
        ' Plays the same part as rabatDodan for the label: set once the PopustUkupno label has
        ' been used.
        Dim DodajPopust As Boolean

        ' Each x is one slot. Clearing pdfRedak and paragraf makes a slot that adds no row leave
        ' them Nothing, which the combined and styling checks below rely on.
        For x = 1 To KolkoRedova
            pdfRedak = Nothing
            paragraf = Nothing
            ' Snapshot taken before this slot. In slot 3 the amount block can set rabatDodan, and
            ' the combined block must pick the same field the amount block picked. Reading the
            ' live flag there would show Popust in the base currency but Iznos in the foreign one.
            Dim rabatDodanPrijeReda As Boolean = rabatDodan

            ' Both branches pick amounts in the same way. The strict one formats with
            ' PonudaCijenaDecimala decimals and the other with a fixed 2.
            If bOpcijeTvrtka.StriktnoRacunanje Then


                Select Case x
                    Case 1
                        pdfRedak = tabla.AddRow
                        ' With more than _kolikoPoKolona columns the amount cell spans the last two columns.
                        If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        ' With 5 or more slots, the total comes in a later slot. With fewer, slot
                        ' 1 is already the total.
                        If KolkoRedova >= 5 Then
                            paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!IznosPlusRabat,
                                                    bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Ukupno,
                                                    bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        End If

                    Case 2
                        If KolkoRedova >= 5 Then
                            ' When none of the five discount-related columns is visible, slot 2
                            ' adds no row and is not counted as empty either.
                            If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") = False AndAlso
                                bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") = False AndAlso
                                bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") = False AndAlso
                                bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") = False AndAlso
                                bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") = False Then Exit Select

                            pdfRedak = tabla.AddRow
                            If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1

                            ' Rabat takes precedence. If CijenaRabat, Rabat or RabatPosto is
                            ' visible, Rabat is shown even when Popust columns are visible too.
                            ' Only otherwise is Popust shown and rabatDodan set.
                            If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse
                               bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse
                               bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                                paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Rabat,
                                                            bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                            Else
                                paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Popust,
                                                            bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)

                                rabatDodan = True
                            End If
                        Else
                            ' Below 5 slots there is no discount row, so this slot counts as
                            ' empty.
                            brojacUpisanihTagova = brojacUpisanihTagova + 1
                        End If

                    Case 3
                        ' Above 5 slots, slot 3 is a second discount row or Iznos. At 4 or 5 slots
                        ' it carries Ukupno.
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1

                            ' Popust appears here only if slot 2 did not already show it.
                            ' Otherwise, or when no Popust column is visible, slot 3 shows Iznos.
                            If Not rabatDodan Then
                                If bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                               bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Then
                                    paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Popust,
                                                        bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)

                                    rabatDodan = True
                                Else
                                    paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Iznos,
                                                        bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                                End If
                            Else
                                paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Iznos,
                                                        bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                            End If

                        Else
                            ' Example: KolkoRedova 5 gives IznosPlusRabat, the discount and Ukupno
                            ' in slots 1 to 3, and slots 4 and 5 are counted.
                            If KolkoRedova > 3 Then
                                pdfRedak = tabla.AddRow
                                If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1

                                paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Ukupno,
                                                    bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                            Else
                                brojacUpisanihTagova = brojacUpisanihTagova + 1
                            End If
                        End If

                    Case 4
                        ' Ukupno moves down to slot 4 only when there are more than 5 slots.
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                            paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Ukupno,
                                                bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValuta)
                        Else
                            brojacUpisanihTagova = brojacUpisanihTagova + 1
                        End If

                    ' Slots 5 and 6 never add a row; they only raise the count.
                    Case 5
                        brojacUpisanihTagova = brojacUpisanihTagova + 1
                    Case 6
                        brojacUpisanihTagova = brojacUpisanihTagova + 1
                End Select
            Else
                ' Same slot rules, with amounts always formatted to 2 decimals whatever
                ' PonudaCijenaDecimala says.
                Select Case x
                    Case 1
                        pdfRedak = tabla.AddRow
                        If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                        If KolkoRedova >= 5 Then
                            paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!IznosPlusRabat, 2) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Ukupno, 2) & " " & strValuta)
                        End If
                    Case 2
                        If KolkoRedova >= 5 Then
                            ' The inverted test gives the same result as the strict branch's Exit
                            ' Select: no row and no count when no discount column is visible.
                            If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse
                                bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse
                                bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") OrElse
                                bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                                bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Then

                                pdfRedak = tabla.AddRow
                                If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1

                                If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse
                                            bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse
                                            bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                                    paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Rabat, 2) & " " & strValuta)
                                Else
                                    paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Popust, 2) & " " & strValuta)
                                    rabatDodan = True
                                End If
                            End If


                        Else
                            brojacUpisanihTagova = brojacUpisanihTagova + 1
                        End If
                    Case 3
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1

                            If Not rabatDodan Then
                                If bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                                        bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Then
                                    paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Popust, 2) & " " & strValuta)
                                    rabatDodan = True
                                Else
                                    paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Iznos, 2) & " " & strValuta)
                                End If
                            Else
                                paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Iznos, 2) & " " & strValuta)
                            End If


                        ElseIf KolkoRedova > 3 Then
                            pdfRedak = tabla.AddRow
                            If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                            paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Ukupno, 2) & " " & strValuta)
                        End If
                    Case 4
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            If tabla.Columns.Count > _kolikoPoKolona Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1
                            paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(redak!Ukupno, 2) & " " & strValuta)
                        Else
                            brojacUpisanihTagova = brojacUpisanihTagova + 1
                        End If
                    Case 5
                        brojacUpisanihTagova = brojacUpisanihTagova + 1
                    Case 6
                        brojacUpisanihTagova = brojacUpisanihTagova + 1
                End Select
            End If

            ' The font is set now, before paragraf is reused for the foreign amount, so this
            ' styling reaches only the base-currency amount.
            If Not paragraf Is Nothing Then paragraf.Format.Font = PdfFontUkupno.Clone

            ' Runs only when this slot added a row. It picks the field by the same slot rules as
            ' above and writes it converted into strValutaIno.
            If jeKombinirani Then
                If pdfRedak Is Nothing = False Then
                    Select Case x
                        Case 1
                            If KolkoRedova >= 5 Then
                                If Not _ValutaJeManjaOdOsnovne Then
                                    ' The unit rate is Tecaj / TecajJedinica. When
                                    ' _ValutaJeManjaOdOsnovne is False the amount is divided by
                                    ' it, otherwise multiplied. Example: 750 with Tecaj 750 and
                                    ' TecajJedinica 100 gives rate 7.5 and 100.00. Math.Round on
                                    ' Decimal rounds halves to even, so 2.345 becomes 2.34. A zero
                                    ' Tecaj or TecajJedinica throws DivideByZeroException, and a
                                    ' DBNull field fails in CDec.
                                    iznos = Math.Round(CDec(redak!IznosPlusRabat) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                Else
                                    iznos = Math.Round(CDec(redak!IznosPlusRabat) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                End If
                            Else
                                If Not _ValutaJeManjaOdOsnovne Then
                                    iznos = Math.Round(CDec(redak!Ukupno) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                Else
                                    iznos = Math.Round(CDec(redak!Ukupno) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                End If
                            End If

                        Case 2
                            If KolkoRedova >= 5 Then
                                If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse
                                    bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse
                                    bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") OrElse
                                    bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                                    bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Then
                                    ' Same Rabat-first precedence as the amount block, so both
                                    ' currencies show the same field.
                                    If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse
                                                bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse
                                                bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                                        If Not _ValutaJeManjaOdOsnovne Then
                                            iznos = Math.Round(CDec(redak!Rabat) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        Else
                                            iznos = Math.Round(CDec(redak!Rabat) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        End If
                                    Else
                                        If Not _ValutaJeManjaOdOsnovne Then
                                            iznos = Math.Round(CDec(redak!Popust) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        Else
                                            iznos = Math.Round(CDec(redak!Popust) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        End If
                                        rabatDodan = True
                                    End If
                                End If
                            Else
                                brojacUpisanihTagova = brojacUpisanihTagova + 1
                            End If

                        Case 3
                            If KolkoRedova > 5 Then
                                ' Uses the snapshot, not rabatDodan, so the converted field
                                ' matches the base amount written earlier in this slot.
                                If Not rabatDodanPrijeReda Then
                                    If bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                                    bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto") Then
                                        If Not _ValutaJeManjaOdOsnovne Then
                                            iznos = Math.Round(CDec(redak!Popust) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        Else
                                            iznos = Math.Round(CDec(redak!Popust) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        End If
                                        rabatDodan = True
                                    Else
                                        If Not _ValutaJeManjaOdOsnovne Then
                                            iznos = Math.Round(CDec(redak!Iznos) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        Else
                                            iznos = Math.Round(CDec(redak!Iznos) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                        End If
                                    End If
                                Else
                                    If Not _ValutaJeManjaOdOsnovne Then
                                        iznos = Math.Round(CDec(redak!Iznos) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                    Else
                                        iznos = Math.Round(CDec(redak!Iznos) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                    End If
                                End If
                            Else
                                ' With 4 or 5 slots, slot 3 converts Ukupno, matching the base
                                ' total written above.
                                If KolkoRedova > 3 Then
                                    If Not _ValutaJeManjaOdOsnovne Then
                                        iznos = Math.Round(CDec(redak!Ukupno) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                    Else
                                        iznos = Math.Round(CDec(redak!Ukupno) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                    End If
                                Else
                                    brojacUpisanihTagova = brojacUpisanihTagova + 1
                                End If
                            End If

                        Case 4
                            If KolkoRedova > 5 Then
                                If Not _ValutaJeManjaOdOsnovne Then
                                    iznos = Math.Round(CDec(redak!Ukupno) / (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                Else
                                    iznos = Math.Round(CDec(redak!Ukupno) * (CDec(redak!Tecaj) / CDec(redak!TecajJedinica)), 2)
                                End If
                            Else
                                brojacUpisanihTagova = brojacUpisanihTagova + 1
                            End If

                        Case 5
                            brojacUpisanihTagova = brojacUpisanihTagova + 1
                        Case 6
                            brojacUpisanihTagova = brojacUpisanihTagova + 1
                    End Select


                    ' iznos is rounded to 2 decimals but printed with PonudaCijenaDecimala, so
                    ' with 3 decimals 12.35 prints as 12.350.
                    paragraf = pdfRedak.Cells(IndexColoneGdjeIdeUkupniIznos2).AddParagraph(FormatNumber(iznos, bOpcijeTvrtka.PonudaCijenaDecimala) & " " & strValutaIno)
                    If Not paragraf Is Nothing Then paragraf.Format.Font = PdfFontInoKombinirani.Clone
                End If
            End If
            ' Labels follow the same slot rules as the amounts, so each row that got an amount
            ' also gets its caption in cell 0.
            Select Case x
                Case 1
                    If KolkoRedova >= 5 Then
                        ' IznosIznos captions the IznosPlusRabat amount. DokumentUkupno captions
                        ' the total when slot 1 already holds Ukupno.
                        paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.IznosIznos)
                    Else
                        paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.DokumentUkupno)
                    End If
                Case 2
                    If KolkoRedova >= 5 Then
                        If bPredlozakPonuda.ArtikliKolonaVidljiva("CijenaRabat") OrElse
                            bPredlozakPonuda.ArtikliKolonaVidljiva("Rabat") OrElse
                            bPredlozakPonuda.ArtikliKolonaVidljiva("RabatPosto") Then
                            ' The label mirrors slot 2's amount: RabatUkupno when a Rabat column
                            ' is visible, else PopustUkupno, with DodajPopust recording the use.
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.RabatUkupno)
                        Else
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PopustUkupno)
                            DodajPopust = True
                        End If
                    End If
                Case 3
                    If KolkoRedova > 3 Then
                        ' Slot 3 is the discount row only with more than 5 slots; with 4 or 5 it is
                        ' the total. DodajPopust keeps the discount label from appearing twice. And
                        ' evaluates both sides, but the result matches AndAlso here.
                        If KolkoRedova > 5 AndAlso (Not DodajPopust And (bPredlozakPonuda.ArtikliKolonaVidljiva("Popust") OrElse
                            bPredlozakPonuda.ArtikliKolonaVidljiva("PopustPosto"))) Then
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.PopustUkupno)
                            DodajPopust = True
                        ElseIf KolkoRedova > 3 Then
                            ' With 4 or 5 slots, or when the discount label was already used, slot
                            ' 3 is captioned as the total.
                            paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.DokumentUkupno)
                        End If
                    End If
                Case 4
                    ' Slot 4 is captioned only above 5 slots, the only case where it holds Ukupno.
                    If KolkoRedova > 5 Then paragraf = pdfRedak.Cells(0).AddParagraph(bTrenutniJezik.DokumentUkupno)
            End Select


            ' Cell 0 merges across the label columns so the caption fills the space left of the
            ' amounts, and right alignment puts it against them. Example:
            ' IndexColoneGdjeIdeUkupnoString 3 merges cells 0 to 3.
            If Not paragraf Is Nothing Then
                pdfRedak.Cells(0).MergeRight = IndexColoneGdjeIdeUkupnoString
                paragraf.Format.Font = PdfFontUkupno.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
            End If

        Next

        ' The extra rows appear only for non-combined output whose currency equals the base
        ' currency code in effect on redak!Datum.
        If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanPonude AndAlso Not jeKombinirani AndAlso strValuta = kGlavna.DajParametarOsnovneValute("Oznaka", redak!Datum) Then
            If _IspisUOsnovnomJeziku Then

                ' Copies PonudaFontM's name, size, bold, underline and italic, and takes its
                ' colour from PonudaBojaContent.
                Dim pdfFontX As New MigraDoc.DocumentObjectModel.Font(bPredlozakPonuda.PonudaFontM.Name, bPredlozakPonuda.PonudaFontM.Size) With {
                    .Bold = bPredlozakPonuda.PonudaFontM.Bold,
                    .Underline = bPredlozakPonuda.PonudaFontM.Underline,
                    .Italic = bPredlozakPonuda.PonudaFontM.Italic,
                    .Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakPonuda.PonudaBojaContent.A, bPredlozakPonuda.PonudaBojaContent.R, bPredlozakPonuda.PonudaBojaContent.G, bPredlozakPonuda.PonudaBojaContent.B)
                }
                pdfRedak = tabla.AddRow
                ' First extra row: the ValutaUkupnoString label for the document date, then Ukupno
                ' converted by RacunajFiksniTecajEuro for that year. It is shown with 2 decimals
                ' and a currency suffix chosen by the year.
                paragraf = pdfRedak.Cells(0).AddParagraph(kGlavna.ValutaUkupnoString(redak!Datum))
                paragraf.Format.Font = pdfFontX.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
                paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(RacunajFiksniTecajEuro(redak!Ukupno, CDate(redak!Datum).Year), 2) & IIf(CDate(redak!Datum).Year < 2023, " EUR", " HRK"))
                paragraf.Format.Font = pdfFontX.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                ' Same label merge as the summary rows. The Count > 5 test equals the
                ' _kolikoPoKolona test, since this block runs only when not combined.
                pdfRedak.Cells(0).MergeRight = IndexColoneGdjeIdeUkupnoString

                If tabla.Columns.Count > 5 Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1

                pdfRedak = tabla.AddRow
                ' Second extra row: the EuroTecajString label and the EuroTecaj rate with 5
                ' decimals, laid out like the row above.
                paragraf = pdfRedak.Cells(0).AddParagraph(bOpcijeTvrtka.EuroRujanOpcije.EuroTecajString)
                paragraf.Format.Font = pdfFontX.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
                paragraf = pdfRedak.Cells(_broj_kolona).AddParagraph(FormatNumber(bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 5))
                paragraf.Format.Font = pdfFontX.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                pdfRedak.Cells(0).MergeRight = IndexColoneGdjeIdeUkupnoString

                If tabla.Columns.Count > 5 Then pdfRedak.Cells(tabla.Columns.Count - 2).MergeRight = 1

                KolkoRedova = KolkoRedova + 2
            End If
        End If

        ' The returned count covers only the slots; the two extra rows do not change it.
        Return brojacUpisanihTagova
    End Function

#End Region

End Class
