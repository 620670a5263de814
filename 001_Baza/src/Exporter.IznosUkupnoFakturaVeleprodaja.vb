' Appends the totals block of a wholesale invoice PDF to an existing MigraDoc table, one row per
' summary line, taking every amount from a single DataRow of invoice totals. Each row gets a
' right-aligned amount merged over the last two columns. On combined invoices it also gets a
' converted amount in the foreign currency. A translated label is merged over two columns further
' left. The first row can carry the ZKI and JIR fiscal codes, and their cell is stretched down
' over every later row once all rows exist. When the euro dual-display options apply, two more
' rows show the total at the fixed rate and the rate itself.
Option Compare Text

Imports System.Data.SQLite
Imports MigraDoc.DocumentObjectModel
Imports Baza.Zajednicko

Partial Public Class Exporter
    Implements IDisposable

#Region "Kasa PDF"
    ''' <summary>
    ''' KolkoRedova selects the layout. With six rows the order is pre-rebate amount, rebate or
    ''' discount, discount or net amount, net amount, VAT and grand total. With exactly five, the
    ''' second net-amount row drops out. With three it is net amount, VAT and grand total. The
    ''' Select blocks have cases for indices one to six only. Whatever the caller passes in pdfRedak
    ''' and paragraf is discarded at the start of each pass.
    ''' </summary>
    Private Function IznosUkupnoFakturaVeleprodaja(ByVal KolkoRedova As Integer, ByVal redak As DataRow, ByVal strValuta As String, ByVal tabla As MigraDoc.DocumentObjectModel.Tables.Table, ByVal pdfRedak As MigraDoc.DocumentObjectModel.Tables.Row, ByVal paragraf As MigraDoc.DocumentObjectModel.Paragraph, ByVal PdfFontUkupno As MigraDoc.DocumentObjectModel.Font, ByVal zki As String, ByVal jir As String,
                                              ByVal PdfFontInoKombinirani As MigraDoc.DocumentObjectModel.Font,
                                              ByVal strValutaIno As String,
                                              ByVal jeKombinirani As Boolean,
                                              ByVal _ValutaJeManjaOdOsnovne As Boolean,
                                              ByVal _IspisUOsnovnomJeziku As Boolean) As Integer
        ' iBrojKolonaPrijePCijena is the amount column and iBrojKombiniranogPCijena the
        ' foreign-currency column just left of it. iSirinaTocka is the label column.
        ' iRedniBrojRetkaZaZKI remembers the row whose first cell holds the fiscal codes.
        Dim iBrojDatuma, iBrojStavki, iBrojKolonaPrijePCijena, iBrojKolonaZaMerge, iSirinaTocka, iBrojKombiniranogPCijena, iRedniBrojRetkaZaZKI As Integer
        Dim rDecOdg As Decimal
        ' Both flags record that the discount total was printed on row two, so row three shows the
        ' net amount instead of repeating it. bReturn steers the amount cells, and
        ' bPopustVecPrikazan steers the labels and the foreign-currency cells.
        Dim bReturn, bPopustVecPrikazan As Boolean
        Dim strZKI As String = String.Empty
        Dim PdFParag As MigraDoc.DocumentObjectModel.Paragraph
        Dim PdfFontDatum As MigraDoc.DocumentObjectModel.Font


        ' A combined invoice needs one more column for the foreign-currency amount, so the
        ' threshold for a narrow table rises from five columns to six.
        If jeKombinirani = True Then
            iBrojKolonaZaMerge = 6
        Else
            iBrojKolonaZaMerge = 5
        End If

        ' Seven-point font in the template's main font family, used for the ZKI/JIR text and for
        ' measuring it.
        PdfFontDatum = New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, 7)

        ' A value of -1 means no fiscal-code cell was placed, and the merge-down at the end is
        ' then skipped.
        iRedniBrojRetkaZaZKI = -1

        ' Normally the amount goes in the second-to-last column and is merged into the last one; a
        ' table narrower than the threshold uses the last column instead. Example: seven columns
        ' on a plain invoice give amount column 5 (merged with 6) and label column 3 (merged with
        ' 4). Eight columns on a combined invoice give amount 6, foreign amount 5 and label 3.
        If tabla.Columns.Count < iBrojKolonaZaMerge Then
            iBrojKolonaPrijePCijena = tabla.Columns.Count - 1
        Else
            iBrojKolonaPrijePCijena = tabla.Columns.Count - 2
        End If
        ' The label sits two columns left of the first amount cell, which leaves room for its own
        ' two-column merge.
        If jeKombinirani = True Then
            iBrojKombiniranogPCijena = iBrojKolonaPrijePCijena - 1
            iSirinaTocka = iBrojKombiniranogPCijena - 2
        Else
            iSirinaTocka = iBrojKolonaPrijePCijena - 2
        End If
        ' Each pass fills one summary row in three steps that must stay in this order. The amount
        ' step adds the row, the foreign-currency step reuses pdfRedak, and the label and fiscal
        ' codes then go into that same row.
        For iBrojStavki = 1 To KolkoRedova
            pdfRedak = Nothing
            paragraf = Nothing
            ' Strict calculation formats amounts with the company's configured number of price
            ' decimals. The Else branch below has the same layout fixed at two decimals.
            If bOpcijeTvrtka.StriktnoRacunanje Then
                Select Case iBrojStavki
                    Case 1
                        ' With five or more rows the block starts with the pre-rebate amount;
                        ' shorter blocks start directly with the net amount.
                        If KolkoRedova >= 5 Then
                            pdfRedak = tabla.AddRow()
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                FormatNumber(redak("IznosPlusRabat"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        Else
                            pdfRedak = tabla.AddRow()
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                FormatNumber(redak("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 2
                        pdfRedak = tabla.AddRow()
                        If KolkoRedova >= 5 Then
                            ' If any rebate column is visible on the items, row two shows the
                            ' rebate total and leaves the discount for row three. Otherwise the
                            ' discount goes here, and bReturn stops row three from printing it
                            ' again.
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") Then
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                    FormatNumber(redak("Rabat"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                            Else
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                  FormatNumber(redak("Popust"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                                bReturn = True
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                             FormatNumber(redak("Pdv"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 3
                        pdfRedak = tabla.AddRow()
                        If KolkoRedova >= 5 Then
                            ' Row three shows the discount only if row two did not and a discount
                            ' column is visible; otherwise it shows the net amount. Example with
                            ' no rebate column visible: row two prints Popust, so row three falls
                            ' through to Iznos.
                            If bReturn = False And
                                (bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto")) Then
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                               FormatNumber(redak("Popust"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                                bReturn = True
                            Else
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                 FormatNumber(redak("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                              FormatNumber(redak("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 4
                        pdfRedak = tabla.AddRow()
                        ' Rows four and five test for strictly more than five rows, unlike rows
                        ' one to three. With exactly five rows, row four is already VAT and row
                        ' five the grand total.
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                FormatNumber(redak("Iznos"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                            FormatNumber(redak("Pdv"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 5
                        pdfRedak = tabla.AddRow()
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                               FormatNumber(redak("Pdv"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                             FormatNumber(redak("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                        End If
                    Case 6
                        pdfRedak = tabla.AddRow()
                        paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                            FormatNumber(redak("Ukupno"), bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValuta)
                End Select
            Else
                ' Same row selection as the strict branch, but amounts are always formatted to two
                ' decimals.
                Select Case iBrojStavki
                    Case 1
                        If KolkoRedova >= 5 Then
                            pdfRedak = tabla.AddRow()
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                FormatNumber(redak("IznosPlusRabat"), 2) & " " & strValuta)
                        Else
                            pdfRedak = tabla.AddRow()
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                        End If
                    Case 2
                        pdfRedak = tabla.AddRow()
                        If KolkoRedova >= 5 Then
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") Then
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                    FormatNumber(redak("Rabat"), 2) & " " & strValuta)
                            Else
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                  FormatNumber(redak("Popust"), 2) & " " & strValuta)
                                bReturn = True
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                             FormatNumber(redak("Pdv"), 2) & " " & strValuta)
                        End If
                    Case 3
                        pdfRedak = tabla.AddRow()
                        If KolkoRedova >= 5 Then
                            If bReturn = False And
                                (bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto")) Then
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                               FormatNumber(redak("Popust"), 2) & " " & strValuta)
                                bReturn = True
                            Else
                                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                 FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                            End If
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                              FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                        End If
                    Case 4
                        pdfRedak = tabla.AddRow()
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                                FormatNumber(redak("Iznos"), 2) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                            FormatNumber(redak("Pdv"), 2) & " " & strValuta)
                        End If
                    Case 5
                        pdfRedak = tabla.AddRow()
                        If KolkoRedova > 5 Then
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                               FormatNumber(redak("Pdv"), 2) & " " & strValuta)
                        Else
                            paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                             FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                        End If
                    Case 6
                        pdfRedak = tabla.AddRow()
                        paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
                             FormatNumber(redak("Ukupno"), 2) & " " & strValuta)
                End Select
            End If
            ' For indices without a case paragraf stays Nothing, so merging and formatting are
            ' skipped. The merge spans the amount over its column and the next one. Each paragraph
            ' gets its own clone of the font.
            If paragraf IsNot Nothing Then
                pdfRedak.Cells(iBrojKolonaPrijePCijena).MergeRight = 1
                paragraf.Format.Font = PdfFontUkupno.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
            End If

            ' On combined invoices the total picked for this row is converted into the foreign
            ' currency and written one column left of the amount. The per-row choice of total
            ' mirrors the Select above, using bPopustVecPrikazan as set by the label step of the
            ' previous pass.
            If jeKombinirani = True Then
                Select Case iBrojStavki
                    Case 1
                        If KolkoRedova >= 5 Then
                            ' Tecaj divided by TecajJedinica gives the rate per single unit.
                            ' Amounts are divided by it unless the foreign currency is flagged as
                            ' smaller than the base one, in which case they are multiplied, and
                            ' the result is rounded to two decimals. Example: Iznos 750, Tecaj
                            ' 750, TecajJedinica 100 give a rate of 7.5 and 100.00 in the foreign
                            ' currency. A zero Tecaj or TecajJedinica makes the Decimal division
                            ' throw.
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("IznosPlusRabat")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("IznosPlusRabat")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        Else
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    Case 2
                        If KolkoRedova >= 5 Then
                            If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") Then
                                If Not _ValutaJeManjaOdOsnovne Then
                                    rDecOdg = Math.Round(CDec(redak("Rabat")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    rDecOdg = Math.Round(CDec(redak("Rabat")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                            Else
                                If Not _ValutaJeManjaOdOsnovne Then
                                    rDecOdg = Math.Round(CDec(redak("Popust")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    rDecOdg = Math.Round(CDec(redak("Popust")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                                bReturn = True
                            End If
                        Else
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("Pdv")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("Pdv")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    Case 3
                        If KolkoRedova >= 5 Then
                            ' This reads bPopustVecPrikazan, which the label step set on row two,
                            ' so the foreign cell on row three matches the label shown beside it.
                            If Not bPopustVecPrikazan And
                                (bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto")) Then
                                If Not _ValutaJeManjaOdOsnovne Then
                                    rDecOdg = Math.Round(CDec(redak("Popust")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    rDecOdg = Math.Round(CDec(redak("Popust")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                                bReturn = True
                            Else
                                If Not _ValutaJeManjaOdOsnovne Then
                                    rDecOdg = Math.Round(CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                Else
                                    rDecOdg = Math.Round(CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                                End If
                            End If
                        Else
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    Case 4
                        If KolkoRedova > 5 Then
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("Iznos")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("Iznos")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        Else
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("Pdv")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("Pdv")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    Case 5
                        If KolkoRedova > 5 Then
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("Pdv")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("Pdv")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        Else
                            If Not _ValutaJeManjaOdOsnovne Then
                                rDecOdg = Math.Round(CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            Else
                                rDecOdg = Math.Round(CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                            End If
                        End If
                    Case 6
                        If Not _ValutaJeManjaOdOsnovne Then
                            rDecOdg = Math.Round(CDec(redak("Ukupno")) / (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                        Else
                            rDecOdg = Math.Round(CDec(redak("Ukupno")) * (CDec(redak("Tecaj")) / CDec(redak("TecajJedinica"))), 2)
                        End If
                End Select
                ' The converted value is rounded to two places above but formatted here with the
                ' configured price decimals, whether or not strict calculation is on. This cell is
                ' not merged.
                paragraf = pdfRedak.Cells(iBrojKombiniranogPCijena).AddParagraph(
                       FormatNumber(rDecOdg, bOpcijeTvrtka.FakturaCijenaDecimala) & " " & strValutaIno)
                If paragraf IsNot Nothing Then
                    paragraf.Format.Font = PdfFontInoKombinirani.Clone
                    paragraf.Format.Alignment = ParagraphAlignment.Right
                End If
            End If

            ' Labels come from the current language object and go into the label column; row one's
            ' label cell is also the point where the fiscal codes are attached.
            Select Case iBrojStavki
                Case 1
                    ' With five or more rows the first line is labelled as the plain amount,
                    ' because the grand total comes later. Shorter blocks label it as the total
                    ' amount.
                    If KolkoRedova >= 5 Then
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.IznosIznos)
                    Else
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.IznosUkupno)
                    End If
                    ' A ZKI of "----------" is treated like an empty code, so nothing is printed
                    ' for it. JIR is appended on a second line only when a ZKI is printed.
                    If zki.Length > 0 AndAlso zki <> "----------" Then
                        strZKI = "ZKI = " & zki
                        Dim osTekst As New MigraDoc.DocumentObjectModel.TextMeasurement(PdfFontDatum)

                        If jir.Length > 0 AndAlso jir <> "----------" Then
                            strZKI = strZKI & vbNewLine & "JIR = " & jir
                        End If

                        ' With more than two columns left of the label, the codes go into cell 0
                        ' merged across every column up to the label; for example, label column 3
                        ' merges cells 0 to 2. With fewer columns there is no room to merge, so a
                        ' floating text frame is used instead.
                        If iSirinaTocka > 2 Then
                            pdfRedak.Cells(0).MergeRight = iSirinaTocka - 1
                            PdFParag = pdfRedak.Cells(0).AddParagraph(strZKI)
                            PdFParag.Format.Font = PdfFontDatum.Clone()
                            PdFParag.Format.Alignment = ParagraphAlignment.Left
                        Else
                            ' The frame is sized in inches to the text as measured at seven
                            ' points, so both lines of codes fit inside it.
                            Dim osTextFrame = pdfRedak.Cells(0).AddTextFrame()
                            PdFParag = osTextFrame.AddParagraph(strZKI)
                            osTextFrame.Width = MigraDoc.DocumentObjectModel.Unit.FromInch(osTekst.MeasureString(strZKI, MigraDoc.DocumentObjectModel.UnitType.Inch).Width)
                            osTextFrame.Height = MigraDoc.DocumentObjectModel.Unit.FromInch(osTekst.MeasureString(strZKI, MigraDoc.DocumentObjectModel.UnitType.Inch).Height)
                            PdFParag.Format.Font = PdfFontDatum.Clone()
                            osTextFrame.Left = MigraDoc.DocumentObjectModel.Shapes.ShapePosition.Undefined
                            Dim osWrap As New MigraDoc.DocumentObjectModel.Shapes.WrapFormat
                            ' Through wrapping places the frame over the table without displacing
                            ' the surrounding content.
                            osWrap.Style = MigraDoc.DocumentObjectModel.Shapes.WrapStyle.Through
                            osTextFrame.WrapFormat = osWrap
                        End If
                        ' The row index is kept so that this cell can be stretched to the bottom
                        ' of the table after every row, including the euro rows, has been added.
                        iRedniBrojRetkaZaZKI = pdfRedak.Index
                    End If
                Case 2
                    If KolkoRedova >= 5 Then
                        If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") Then
                            paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.RabatUkupno)
                        Else
                            paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.PopustUkupno)
                            bPopustVecPrikazan = True
                        End If
                    Else
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.PorezUkupno)
                    End If
                Case 3
                    If KolkoRedova >= 5 Then
                        ' Mirrors the amount step: the discount label appears on row three only if
                        ' row two showed the rebate and a discount column is visible.
                        If Not bPopustVecPrikazan And
                            (bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") OrElse bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto")) Then
                            paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.PopustUkupno)
                            bPopustVecPrikazan = True
                        Else
                            paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.IznosUkupno)
                        End If
                    Else
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.DokumentUkupno)
                    End If
                Case 4
                    If KolkoRedova > 5 Then
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.IznosUkupno)
                    Else
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.PorezUkupno)
                    End If
                Case 5
                    If KolkoRedova > 5 Then
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.PorezUkupno)
                    Else
                        paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.DokumentUkupno)
                    End If
                Case 6
                    paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bTrenutniJezik.DokumentUkupno)
            End Select

            ' The label cell is merged with its right neighbour and uses the same font and
            ' alignment as the amount. The BodyText outline level keeps the label out of the PDF
            ' outline.
            If paragraf IsNot Nothing Then
                pdfRedak.Cells(iSirinaTocka).MergeRight = 1
                paragraf.Format.Font = PdfFontUkupno.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right
                pdfRedak.Cells(iSirinaTocka).Format.OutlineLevel = OutlineLevel.BodyText
            End If
        Next iBrojStavki

        ' Dual display applies only to single-currency invoices whose currency matches the base
        ' currency's code valid on the document date. Option Compare Text makes that code
        ' comparison case-insensitive.
        If bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujan = True AndAlso bOpcijeTvrtka.EuroRujanOpcije.EuroPrikazRujanRacuni = True AndAlso jeKombinirani = False AndAlso strValuta = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(redak("Datum"))) Then
            If _IspisUOsnovnomJeziku Then
                ' This font copies the template's main font attributes and content colour, unlike
                ' the total rows, which use the passed-in PdfFontUkupno.
                Dim PdfFontEuroPrikaz As New MigraDoc.DocumentObjectModel.Font(bPredlozakFaktura.FakturaFontM.Name, bPredlozakFaktura.FakturaFontM.Size) With {
                    .Bold = bPredlozakFaktura.FakturaFontM.Bold,
                    .Underline = bPredlozakFaktura.FakturaFontM.Underline,
                    .Italic = bPredlozakFaktura.FakturaFontM.Italic,
                    .Color = New MigraDoc.DocumentObjectModel.Color(bPredlozakFaktura.FakturaBojaContent.A, bPredlozakFaktura.FakturaBojaContent.R, bPredlozakFaktura.FakturaBojaContent.G, bPredlozakFaktura.FakturaBojaContent.B)
                }
                pdfRedak = tabla.AddRow()
                paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(kGlavna.ValutaUkupnoString(CDate(redak("Datum"))))
                paragraf.Format.Font = PdfFontEuroPrikaz.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
             FormatNumber(RacunajFiksniTecajEuro(CDec(redak("Ukupno")), CDate(redak("Datum")).Year), 2) & IIf(CDate(redak("Datum")).Year < 2023, " EUR", " HRK"))
                paragraf.Format.Font = PdfFontEuroPrikaz.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                pdfRedak.Cells(iSirinaTocka).MergeRight = 1
                pdfRedak.Cells(iBrojKolonaPrijePCijena).MergeRight = 1

                pdfRedak = tabla.AddRow()
                ' The second extra row prints the configured rate caption and the rate itself with
                ' five decimals, using the same label and amount columns and merges as the totals.
                paragraf = pdfRedak.Cells(iSirinaTocka).AddParagraph(bOpcijeTvrtka.EuroRujanOpcije.EuroTecajString)
                paragraf.Format.Font = PdfFontEuroPrikaz.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                paragraf = pdfRedak.Cells(iBrojKolonaPrijePCijena).AddParagraph(
     FormatNumber(bOpcijeTvrtka.EuroRujanOpcije.EuroTecaj, 5))
                paragraf.Format.Font = PdfFontEuroPrikaz.Clone
                paragraf.Format.Alignment = ParagraphAlignment.Right

                pdfRedak.Cells(iSirinaTocka).MergeRight = 1
                pdfRedak.Cells(iBrojKolonaPrijePCijena).MergeRight = 1

                KolkoRedova += 2
            End If
        End If

        ' Merges the fiscal-code cell down to the table's last row. Example: codes on row index 10
        ' of a table that now has 16 rows give MergeDown 5, spanning rows 10 to 15. This runs
        ' after the euro rows so that they are covered too.
        If iRedniBrojRetkaZaZKI > -1 Then
            tabla.Rows(iRedniBrojRetkaZaZKI).Cells(0).MergeDown = tabla.Rows.Count - iRedniBrojRetkaZaZKI - 1
        End If
        Return iBrojDatuma
    End Function

#End Region


End Class
