' Builds the closing totals block of a retail invoice table in MigraDoc from one invoice DataRow.
' Each of KolkoRedova numbered slots may add one right-aligned row that pairs a localized label
' with an amount such as the gross-with-discount amount, the discount, the net amount or the
' total. The slot count picks which amounts appear, and the company strict-calculation option
' picks the decimals. A combined mode adds each amount converted into a second currency. The first
' row can also carry the ZKI/JIR fiscal codes, and the euro dual-display options can add two
' fixed-rate rows; the function returns how many slots were skipped for lack of room.
Option Compare Text

Imports MigraDoc.DocumentObjectModel

Partial Public Class Exporter
    Implements IDisposable

    ''' <summary>
    ''' Returns Trenutka, the number of slots from 1 to KolkoRedova that added no row because
    ''' KolkoRedova was too small for them. A slot 2 that is dropped because no discount column is
    ''' visible is not counted. pdfRedak and paragraf arrive ByVal and are overwritten before use,
    ''' so whatever the caller passes in is never read.
    ''' </summary>
    Private Function IznosUkupnoFakturaMaloprodaja(ByVal KolkoRedova As Integer, ByVal redak As DataRow, ByVal strValuta As String, ByVal tabla As MigraDoc.DocumentObjectModel.Tables.Table, ByVal pdfRedak As MigraDoc.DocumentObjectModel.Tables.Row, ByVal paragraf As MigraDoc.DocumentObjectModel.Paragraph, ByVal PdfFontUkupno As MigraDoc.DocumentObjectModel.Font, ByVal zki As String, ByVal jir As String, ByVal PdfFontInoKombinirani As MigraDoc.DocumentObjectModel.Font, ByVal strValutaIno As String, ByVal jeKombinirani As Boolean, ByVal _ValutaJeManjaOdOsnovne As Boolean, ByVal _IspisUOsnovnomJeziku As Boolean) As Integer
        Dim Trenutka As Integer
        Dim decCijena As Decimal
        Dim boolJestePrikazanPopust As Boolean
        Dim boolJesteRabatKaoUkupno As Boolean
        Dim strPomocni As String = String.Empty
        Dim PdfZki As Paragraph
        ' Fiscal codes use the invoice template font name at a fixed 7 points, both for drawing
        ' and for measuring the text frame below.
        Dim pdfFontZKI As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, 7)
        Dim intReturnZkiRow As Integer = -1
        Dim intPonistiPosljednjeKoliko As Integer
        ' Combined mode needs one extra column for the converted amount, so the table-width
        ' threshold for the narrow layout rises from 5 to 6.
        If jeKombinirani Then intPonistiPosljednjeKoliko = 6 Else intPonistiPosljednjeKoliko = 5

        Dim intLastColumn As Integer
        ' A narrow table puts the amount in the very last column; otherwise it sits second from
        ' the end and merges one column to its right. Example, non-combined with 7 columns: 7 is
        ' not below 5, so intLastColumn = 5 and the amount spans columns 5–6.
        If tabla.Columns.Count < intPonistiPosljednjeKoliko Then
            intLastColumn = tabla.Columns.Count - 1
        Else
            intLastColumn = tabla.Columns.Count - 2
        End If

        Dim intBeforeLastColumn As Integer
        Dim intLastYear As Integer
        ' In combined mode the converted amount sits just left of the amount column and the label
        ' two columns further left. Example with 8 columns: intLastColumn = 6, intBeforeLastColumn
        ' = 5, intLastYear = 3, so the label covers 3–4, the converted amount is in 5 and the
        ' amount covers 6–7.
        If jeKombinirani Then
            intBeforeLastColumn = intLastColumn - 1
            intLastYear = intBeforeLastColumn - 2
        Else
            intLastYear = intLastColumn - 2
        End If

        ' Slot meaning depends on KolkoRedova: with 5 or more, slot 1 is gross-with-discount and
        ' slot 2 is the discount; with 6 or more, slot 3 is Popust or Iznos and slot 4 is the
        ' total. With 4 or 5, slot 3 is the total; with 3 or fewer, only slot 1 prints, and it
        ' shows the total.
        For i As Integer = 1 To KolkoRedova
            ' Both are cleared every pass; a Nothing pdfRedak later means this slot produced no
            ' row, and a Nothing paragraf means no amount was written.
            pdfRedak = Nothing
            paragraf = Nothing
            ' Strict calculation formats amounts with the company's configured price decimals; the
            ' other branch builds the same rows with a fixed 2 decimals.
            If bOpcijeTvrtka.StriktnoRacunanje Then
                Select Case i
                    Case 1
                        pdfRedak = tabla.AddRow
                        ' Small layouts have no separate discount slot, so their first slot shows
                        ' the final total instead of the amount before discount.
                        If KolkoRedova >= 5 Then
                            paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("IznosPlusRabat"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 2
                        If KolkoRedova >= 5 Then
                            ' With every discount-related column hidden, slot 2 gets no row at
                            ' all, and Trenutka is not incremented for it.
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") = False _
                        AndAlso bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") = False _
                        AndAlso bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") = False _
                        AndAlso bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") = False _
                        AndAlso bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") = False Then
                                Exit Select

                            End If
                            pdfRedak = tabla.AddRow
                            ' Rabat is preferred over Popust; once Popust is printed here the flag
                            ' stops slot 3 from printing it a second time.
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then

                                paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Rabat"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                            Else
                                paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Popust"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                                boolJestePrikazanPopust = True
                            End If
                        Else
                            Trenutka += 1
                        End If
                    Case 3
                        ' Slot 3 shows Popust only when slot 2 printed Rabat and a Popust column
                        ' is visible; otherwise it shows the net Iznos.
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            If Not boolJestePrikazanPopust Then
                                If bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") _
                                    OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Then
                                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Popust"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                                    boolJestePrikazanPopust = True
                                Else
                                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                                End If
                            Else
                                paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                            End If
                        Else
                            ' Trace for KolkoRedova = 5: slot 1 gross, slot 2 discount, slot 3
                            ' Ukupno, slots 4 and 5 counted, so the function returns 2.
                            If KolkoRedova > 3 Then
                                pdfRedak = tabla.AddRow
                                paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                            Else
                                Trenutka += 1
                            End If
                        End If
                    Case 4
                        ' Trace for KolkoRedova = 6: rows are gross, discount, Popust or Iznos,
                        ' then Ukupno here; slots 5 and 6 are counted, so 2 is returned.
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        Else
                            Trenutka += 1
                        End If
                    ' Slots 5 and 6 never produce a row; they only add to the skipped count.
                    Case 5
                        Trenutka += 1
                    Case 6
                        Trenutka += 1
                End Select
            Else
                Select Case i
                    Case 1
                        pdfRedak = tabla.AddRow
                        If KolkoRedova >= 5 Then
                            paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("IznosPlusRabat"), 2) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                        End If
                    Case 2
                        ' Unlike the strict branch, this one nests the visibility test instead of
                        ' leaving the Select early, but the rows produced are the same.
                        If KolkoRedova >= 5 Then
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") = True Then

                                pdfRedak = tabla.AddRow
                                If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then

                                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Rabat"), 2) & " " & strValuta)
                                Else
                                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Popust"), 2) & " " & strValuta)
                                    boolJestePrikazanPopust = True
                                End If
                            End If

                        Else
                            Trenutka += 1
                        End If
                    Case 3
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            If Not boolJestePrikazanPopust Then
                                If bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") _
                                    OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Then
                                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Popust"), 2) & " " & strValuta)
                                    boolJestePrikazanPopust = True
                                Else
                                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                                End If
                            Else
                                paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                            End If
                        ElseIf KolkoRedova > 3 Then
                            pdfRedak = tabla.AddRow
                            paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                        Else
                            Trenutka += 1
                        End If
                    Case 4
                        If KolkoRedova > 5 Then
                            pdfRedak = tabla.AddRow
                            paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                        Else
                            Trenutka += 1
                        End If
                    Case 5
                        Trenutka += 1
                    Case 6
                        Trenutka += 1
                End Select
            End If
            ' The amount cell absorbs its right neighbour, and Clone gives each paragraph its own
            ' Font, so restyling one paragraph cannot change another.
            If paragraf IsNot Nothing Then
                pdfRedak.Cells(intLastColumn).MergeRight = 1
                paragraf.Format.Font = PdfFontUkupno.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
            End If
            ' The converted amount repeats the source-column choice made above for the same slot,
            ' so both currencies show the same figure. The increments inside this Select apply
            ' only to slots that already got a row.
            If jeKombinirani AndAlso pdfRedak IsNot Nothing Then
                Select Case i
                    Case 1
                        If KolkoRedova >= 5 Then
                            If _ValutaJeManjaOdOsnovne = False Then
                                ' When the foreign currency is not the smaller unit, the amount is
                                ' divided by the per-unit rate. Otherwise it is multiplied by it.
                                ' Example: IznosPlusRabat 750, Tecaj 750, TecajJedinica 100 gives
                                ' 750 / 7.5 = 100.00. A zero Tecaj makes the decimal division
                                ' throw DivideByZeroException.
                                decCijena = Math.Round((CDec(redak("IznosPlusRabat")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                            Else
                                decCijena = Math.Round((CDec(redak("IznosPlusRabat")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                            End If
                        Else
                            ' With fewer than five slots the total is converted the same way.
                            If _ValutaJeManjaOdOsnovne = False Then
                                decCijena = Math.Round((CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                            Else
                                decCijena = Math.Round((CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                            End If
                        End If
                    ' The same visibility tests as the amount row decide whether Rabat or Popust
                    ' is converted, so the converted figure matches the printed one.
                    Case 2
                        If KolkoRedova >= 5 Then
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") = True _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") = True Then

                                If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") _
                                OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then

                                    If _ValutaJeManjaOdOsnovne = False Then
                                        decCijena = Math.Round((CDec(redak("Rabat")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    Else
                                        decCijena = Math.Round((CDec(redak("Rabat")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    End If
                                Else
                                    If _ValutaJeManjaOdOsnovne = False Then
                                        decCijena = Math.Round((CDec(redak("Popust")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    Else
                                        decCijena = Math.Round((CDec(redak("Popust")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    End If
                                    boolJestePrikazanPopust = True
                                End If
                            End If
                        Else
                            Trenutka += 1
                        End If
                    Case 3
                        If KolkoRedova > 5 Then
                            ' This relies on boolJestePrikazanPopust having been set by the amount
                            ' block for this same slot 2.
                            If Not boolJestePrikazanPopust Then
                                If bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") _
                                    OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Then
                                    If _ValutaJeManjaOdOsnovne = False Then
                                        decCijena = Math.Round((CDec(redak("Popust")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    Else
                                        decCijena = Math.Round((CDec(redak("Popust")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    End If
                                    boolJestePrikazanPopust = True
                                Else
                                    If _ValutaJeManjaOdOsnovne = False Then
                                        decCijena = Math.Round((CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    Else
                                        decCijena = Math.Round((CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                    End If
                                End If
                            Else
                                If _ValutaJeManjaOdOsnovne = False Then
                                    decCijena = Math.Round((CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                Else
                                    decCijena = Math.Round((CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                End If
                            End If
                        Else
                            If KolkoRedova > 3 Then
                                If _ValutaJeManjaOdOsnovne = False Then
                                    decCijena = Math.Round((CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                Else
                                    decCijena = Math.Round((CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                                End If
                            Else
                                Trenutka += 1
                            End If
                        End If
                    Case 4
                        If KolkoRedova > 5 Then
                            If _ValutaJeManjaOdOsnovne = False Then
                                decCijena = Math.Round((CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                            Else
                                decCijena = Math.Round((CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica")))), 2)
                            End If
                        Else
                            Trenutka += 1
                        End If
                    Case 5
                        Trenutka += 1
                    Case 6
                        Trenutka += 1
                End Select
                ' The converted amount always uses the configured price decimals, whether or not
                ' strict calculation is on, and it is not merged with any other cell.
                paragraf = pdfRedak.Cells(intBeforeLastColumn).AddParagraph(FormatNumber(decCijena, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValutaIno)
                If paragraf IsNot Nothing Then
                    paragraf.Format.Font = PdfFontInoKombinirani.Clone
                End If
            End If
            ' Labels go into the intLastYear cell. They are chosen by the same slot rules as the
            ' amounts, so each row's text matches its figure.
            Select Case i
                Case 1
                    If KolkoRedova >= 5 Then
                        paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bTrenutniJezik.IznosIznos)
                    Else
                        paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bTrenutniJezik.DokumentUkupno)
                    End If

                    ' The ZKI/JIR block is attached only to the first row. A run of ten dashes is
                    ' treated like an empty code, and JIR is printed on a second line only when
                    ' ZKI is present.
                    If zki.Length > 0 AndAlso zki <> "----------" Then
                        strPomocni = "ZKI = " & zki
                        Dim zkiTFM As TextMeasurement = New TextMeasurement(pdfFontZKI)
                        If jir.Length > 0 AndAlso jir <> "----------" Then
                            strPomocni = strPomocni & vbCrLf & "JIR = " & jir
                        End If
                        ' In wide tables, cell 0 merges across every column left of the label.
                        ' Example: intLastYear = 3 gives MergeRight = 2, so the codes span columns
                        ' 0–2.
                        If intLastYear > 2 Then
                            pdfRedak.Cells(0).MergeRight = intLastYear - 1
                            PdfZki = pdfRedak.Cells(0).AddParagraph(strPomocni)
                            PdfZki.Format.Font = pdfFontZKI.Clone
                            PdfZki.Format.Alignment = ParagraphAlignment.Left
                        Else
                            ' Without room to merge, the codes go in a text frame sized to the
                            ' measured text in inches. WrapStyle.Through lets the frame overlap
                            ' neighbouring cells instead of pushing the row's layout.
                            Dim tfZki As MigraDoc.DocumentObjectModel.Shapes.TextFrame = pdfRedak.Cells(0).AddTextFrame()
                            PdfZki = tfZki.AddParagraph(strPomocni)
                            tfZki.Width = MigraDoc.DocumentObjectModel.Unit.FromInch(zkiTFM.MeasureString(strPomocni, UnitType.Inch).Width)
                            tfZki.Height = MigraDoc.DocumentObjectModel.Unit.FromInch(zkiTFM.MeasureString(strPomocni, UnitType.Inch).Height)
                            PdfZki.Format.Font = pdfFontZKI.Clone
                            tfZki.Left = 0
                            Dim wf As New MigraDoc.DocumentObjectModel.Shapes.WrapFormat()
                            wf.Style = Shapes.WrapStyle.Through
                            tfZki.WrapFormat = wf
                        End If
                        intReturnZkiRow = pdfRedak.Index
                    End If
                Case 2
                    ' boolJesteRabatKaoUkupno tracks the labels the way boolJestePrikazanPopust
                    ' tracks the amounts, so slot 3's label agrees with slot 3's value.
                    If KolkoRedova >= 5 Then
                        If bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") _
                        OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") _
                        OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then

                            paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bTrenutniJezik.RabatUkupno)
                        Else
                            paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bTrenutniJezik.PopustUkupno)
                            boolJesteRabatKaoUkupno = True
                        End If
                    End If
                Case 3
                    If KolkoRedova > 3 Then
                        ' Slot 3 is labelled as the discount only in the six-or-more layout, when
                        ' slot 2 did not already use that label and a Popust column is visible. In
                        ' all other cases with more than three slots it is labelled as the
                        ' document total.
                        If KolkoRedova > 5 AndAlso (Not boolJesteRabatKaoUkupno And (bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto"))) Then
                            paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bTrenutniJezik.PopustUkupno)
                            boolJesteRabatKaoUkupno = True
                        ElseIf KolkoRedova > 3 Then
                            paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bTrenutniJezik.DokumentUkupno)
                        End If
                    End If
                Case 4
                    If KolkoRedova > 5 Then
                        paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bTrenutniJezik.DokumentUkupno)
                    End If
            End Select
            ' The label takes two columns and is right-aligned in the totals font, mirroring the
            ' amount cell.
            If paragraf IsNot Nothing Then
                pdfRedak.Cells(intLastYear).MergeRight = 1
                paragraf.Format.Font = PdfFontUkupno.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
            End If

        Next
        ' The fixed-rate rows are added only when both euro display options are on and the invoice
        ' is not combined-currency.
        If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan AndAlso bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanRacuni AndAlso Not jeKombinirani Then
            ' Under Option Compare Text this match on the base currency code for the document date
            ' ignores case.
            If strValuta = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(redak("Datum"))) Then
                If _IspisUOsnovnomJeziku Then
                    ' The euro rows get a font copied attribute by attribute from the template's
                    ' main font, with the template content colour taken through its ARGB
                    ' components.
                    Dim EuroFont As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size)
                    EuroFont.Bold = bPredlozakFaktura.FakturaFontM.Bold
                    EuroFont.Underline = bPredlozakFaktura.FakturaFontM.Underline
                    EuroFont.Italic = bPredlozakFaktura.FakturaFontM.Italic
                    EuroFont.Color = New Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)
                    pdfRedak = tabla.AddRow
                    paragraf = pdfRedak.Cells(intLastYear).AddParagraph(kGlavna.ValutaUkupnoString(CDate(redak("Datum"))))
                    paragraf.Format.Font = EuroFont.Clone
                    paragraf.Format.Alignment = ParagraphAlignment.Right
                    ' RacunajFiksniTecajEuro receives the total and the document year. The suffix
                    ' is " EUR" for years before 2023 and " HRK" from 2023 on, and the figure is
                    ' rounded for display to 2 decimals.
                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(RacunajFiksniTecajEuro(CDec(redak("Ukupno")), CDate(redak("Datum")).Year), 2) & IIf(CDate(redak("Datum")).Year < 2023, " EUR", " HRK"))
                    paragraf.Format.Font = EuroFont.Clone
                    paragraf.Format.Alignment = ParagraphAlignment.Right
                    pdfRedak.Cells(intLastYear).MergeRight = 1
                    pdfRedak.Cells(intLastColumn).MergeRight = 1
                    ' The second row shows the configured rate caption and the rate itself at 5
                    ' decimals, using the same two-column merges as the totals rows.
                    pdfRedak = tabla.AddRow
                    paragraf = pdfRedak.Cells(intLastYear).AddParagraph(bOpcijeTvrtka.EuroRujanOpcije.EuroTecajString)
                    paragraf.Format.Font = EuroFont.Clone
                    paragraf.Format.Alignment = ParagraphAlignment.Right
                    paragraf = pdfRedak.Cells(intLastColumn).AddParagraph(FormatNumber(bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 5))
                    paragraf.Format.Font = EuroFont.Clone
                    paragraf.Format.Alignment = ParagraphAlignment.Right
                    pdfRedak.Cells(intLastYear).MergeRight = 1
                    pdfRedak.Cells(intLastColumn).MergeRight = 1
                    KolkoRedova += 2
                End If
            End If
        End If

        ' Only skipped slots are reported; the euro rows added above do not change the returned
        ' count.
        Return Trenutka
    End Function

End Class
