' Builds stock-card spreadsheets from the two DataTables held by a Printanje object. Tablica gives
' one row per article with its code, name, unit, opening quantity and opening value, and
' TablicaArtikli gives the dated movements, matched by IDArtikal.
' KarticeArtikalaExportExcelSinglePage stacks every card on one sheet.
' KarticeArtikalaExportExcelMultiPage writes an index sheet plus one sheet per article, linked
' both ways by hyperlinks. Both first register named cell styles in the shared ExcelCellStyle
' registry, walk each article's movements in date order while carrying a running quantity and
' value, and then either save to file_name or hand the document and a copy of the styles back
' through the ByRef parameters.
Imports ExcelExportLib
Imports System.Data.OleDb
Partial Public Class ExportExcel




    ''' <summary>
    ''' Returns True once the document is built and either saved or handed back. Any exception is
    ''' shown in a message box and the function then returns False. Each AddCell appends to the next
    ''' column, so the order of AddCell calls in every row decides which of the nine columns a value
    ''' lands in.
    ''' </summary>
    Public Function KarticeArtikalaExportExcelSinglePage(file_name As String, ByVal _DatumOd As DateTime _
                                                        , ByVal _datumDo As DateTime _
                                                        , ByVal _SviZapisi As Boolean _
                                                        , ByVal Fifo As Boolean _
                                                        , ByVal kPrintanje As Printanje _
                                                        , Optional ByRef exDokument As ExcelDocument = Nothing _
                                                        , Optional ByRef out_styles As Dictionary(Of String, ExcelCellStyle) = Nothing _
                                                        ) As Boolean
        Try


            ' A new document is created on every call and assigned to the ByRef parameter at once,
            ' so the caller holds it even when nothing is saved.
            exDokument = New ExcelDocument


            Dim xtable As ExcelTable


            ' Nine columns in card order: date, description (wider), incoming, outgoing and stock
            ' quantities, price, then debit, credit and balance values.
            xtable = exDokument.AddTable("Kartice artikala")
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 175)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 75)

            Dim xrow As ExcelRow

            ' Cells find their style through the cellStyle name string, so every name set on a
            ' cell below must match one registered here.
            Dim kstyle As ExcelCellStyle = ExcelCellStyle.AddCellStyle("MojHeader")
            kstyle.vertical = eVerticalAlignment.Center
            kstyle.numberFormat = String.Empty
            kstyle.Font.Bold = True

            kstyle = ExcelCellStyle.AddCellStyle("Broj3")
            kstyle.numberFormat = "#,##0.000"
            kstyle.horizontal = eHorizontalAlignment.Right

            ' Header stilovi ...............
            kstyle = ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
            kstyle.vertical = eVerticalAlignment.Center
            kstyle.numberFormat = String.Empty
            kstyle.Font.Bold = True
            ' The upper header row gets a medium top border and a hair bottom border. The lower
            ' header row closes the header with a medium bottom border.
            kstyle.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Medium, Color.Black)
            kstyle.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Hair, Color.Black)

            kstyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            kstyle.vertical = eVerticalAlignment.Center
            kstyle.numberFormat = String.Empty
            kstyle.Font.Bold = True
            kstyle.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Medium, Color.Black)

            kstyle = ExcelCellStyle.AddCellStyle("Broj2")
            kstyle.numberFormat = "#,##0.00"
            kstyle.horizontal = eHorizontalAlignment.Right

            kstyle = ExcelCellStyle.AddCellStyle("Broj2Bold")
            kstyle.numberFormat = "#,##0.00"
            kstyle.horizontal = eHorizontalAlignment.Right
            kstyle.Font.Bold = True

            Dim kstyle_datum As ExcelCellStyle = ExcelCellStyle.AddCellStyle("DatumBold")
            kstyle_datum.numberFormat = "dd.MM.yyyy"
            kstyle_datum.Font.Bold = True

            kstyle_datum = ExcelCellStyle.AddCellStyle("Datum")
            kstyle_datum.numberFormat = "dd.MM.yyyy"

            ' hyperlink style:
            kstyle = ExcelCellStyle.AddCellStyle("Style_HyperLink")
            kstyle.excelStyleName = "Hyperlink"
            kstyle.Font.Color = Color.Gray
            kstyle.Font.VerticalAlign = eFontVerticalAlign.Underline
            kstyle.wrapText = False


            ' One card per Tablica row, all appended to the same sheet one after another.
            For i As Integer = 0 To kPrintanje.Tablica.Rows.Count - 1


                Dim tr = kPrintanje.Tablica.Rows(i)

                ' This first AddRow only leaves an empty spacer row above the card, because the
                ' row reference is overwritten straight away.
                xrow = xtable.AddRow()


                xrow = xtable.AddRow()


                xrow.AddCell("KARTICA ARTIKLA :").cellStyle = "MojHeader"
                xrow.AddCell(tr("Naziv").ToString).cellStyle = "MojHeader"

                ' This row holds the period when a date range applies. When _SviZapisi is set it
                ' gets no period cells, and the ŠIFRA cells below land on it instead, so no blank
                ' row appears.
                xrow = xtable.AddRow()
                If _SviZapisi = False Then

                    xrow.AddCell("ZA RAZDOBLJE OD").cellStyle = "MojHeader"
                    xrow.AddCell(eDateType.Date, _DatumOd).cellStyle = "DatumBold"

                    xrow.AddCell("DO").cellStyle = "MojHeader"
                    xrow.AddCell(eDateType.Date, _datumDo).cellStyle = "DatumBold"

                    xrow = xtable.AddRow()
                End If

                xrow.AddCell("ŠIFRA :").cellStyle = "MojHeader"
                xrow.AddCell(tr("Sifra").ToString).cellStyle = "MojHeader"


                xrow = xtable.AddRow()
                xrow.AddCell("MJERNA JEDINICA : ").cellStyle = "MojHeader"
                xrow.AddCell(tr("Mjera").ToString).cellStyle = "MojHeader"


                ' Two-row column header: the upper row carries the group labels and the lower row
                ' the sub-labels over the nine data columns.
                xrow = xtable.AddRow

                xrow.AddCell("DATUM").cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("SADRŽAJ").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("KOLIČINA").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("CIJENA").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("VRIJEDNOST").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"


                xrow = xtable.AddRow

                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Ulaz").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Izlaz").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Stanje").cellStyle = "HeaderKolonaDoljnja"

                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Duguje").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Potražuje").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Saldo").cellStyle = "HeaderKolonaDoljnja"


                Dim print_artikli() As DataRow
                Dim uvjet As String = String.Empty
                If _SviZapisi Then
                    uvjet = "IDArtikal = " & tr("ID").ToString
                Else
                    ' The bounds are moved out by one second because both comparisons are strict.
                    ' With _DatumOd at 00:00:00 the lower bound becomes 23:59:59 of the day
                    ' before, so a movement stamped exactly at _DatumOd still passes, and the same
                    ' holds at _datumDo. The bounds are whatever text Vratidatum returns, joined
                    ' straight into the Select expression.
                    uvjet = "IDArtikal = " & tr("ID").ToString & " AND Datum > " & Vratidatum(_DatumOd.AddSeconds(-1), True, True) & "AND Datum < " & Vratidatum(_datumDo.AddSeconds(1), True, True)
                End If
                ' Sorting by Datum and then rbr fixes the order in which the running totals below
                ' build up, including for several movements on the same date.
                print_artikli = kPrintanje.TablicaArtikli.Select(uvjet, "Datum, rbr ASC")

                ' sad iznos je kumulativan 
                Dim iznos_ulaz As Decimal = tr("Pocetno")
                ' Both running totals start from the article's opening figures: Pocetno for
                ' quantity and Saldo for value. The implicit conversion to Decimal throws on a
                ' DBNull or non-numeric cell, which ends the whole export in the Catch block.
                Dim iznos_saldo As Decimal = tr("Saldo") ' saldo ide kumulativno

                ' Carried-forward row: the opening quantity goes under Stanje (fifth column) and
                ' the opening value under Saldo (ninth), both shown with two decimals.
                xrow = xtable.AddRow

                xrow.AddCell(String.Empty)
                xrow.AddCell("Donos iz prethodnog razdoblja")
                xrow.AddCell(String.Empty)
                xrow.AddCell(String.Empty)
                xrow.AddCell(iznos_ulaz).cellStyle = "Broj2Bold"
                xrow.AddCell(String.Empty)
                xrow.AddCell(String.Empty)
                xrow.AddCell(String.Empty)
                xrow.AddCell(iznos_saldo).cellStyle = "Broj2Bold"

                ' One output row per movement that passed the filter. An article with no movements
                ' gets only the carried-forward row.
                For j As Integer = 0 To print_artikli.Length - 1
                    Dim tr_detalj = print_artikli(j)


                    xrow = xtable.AddRow

                    xrow.AddCell(eDateType.Date, CDate(tr_detalj("Datum"))).cellStyle = "Datum"
                    xrow.AddCell(tr_detalj("Naziv").ToString)
                    ' Vrsta decides the side of the card. Incoming kinds put the quantity under
                    ' Ulaz and the value Kolicina * Cijena under Duguje, raising both totals.
                    ' Izlaz puts them under Izlaz and Potražuje and lowers both totals. Example:
                    ' opening 10 worth 100.00, then a receipt of 5 at 2.00, gives 15 and 110.00;
                    ' an issue of 3 at 4.00 then gives 12 and 98.00. A row with any other Vrsta
                    ' gets only its date and description and leaves both totals unchanged.
                    Select Case CInt(tr_detalj("Vrsta"))
                        Case eVrstaRacuna.PrimkaOtpremnica, eVrstaRacuna.Pocetno, eVrstaRacuna.Povrat ' Primka, Otpremnica
                            xrow.AddCell(CDec(tr_detalj("Kolicina"))).cellStyle = "Broj3"
                            iznos_ulaz += CDec(tr_detalj("Kolicina"))
                            xrow.AddCell(String.Empty)
                            xrow.AddCell(iznos_ulaz).cellStyle = "Broj3"

                            xrow.AddCell(CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"
                            xrow.AddCell(CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"
                            xrow.AddCell(String.Empty)

                            iznos_saldo += CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))
                            xrow.AddCell(iznos_saldo).cellStyle = "Broj2"


                        Case eVrstaRacuna.Izlaz ' Izlaz
                            xrow.AddCell(String.Empty)
                            xrow.AddCell(CDec(tr_detalj("Kolicina"))).cellStyle = "Broj3"
                            iznos_ulaz -= CDec(tr_detalj("Kolicina"))
                            xrow.AddCell(iznos_ulaz).cellStyle = "Broj3"

                            xrow.AddCell(CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"
                            xrow.AddCell(String.Empty)
                            xrow.AddCell(CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"

                            ' Outgoing value uses the row's own Cijena, and nothing here stops the
                            ' stock or the balance from going below zero.
                            iznos_saldo -= CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))
                            xrow.AddCell(iznos_saldo).cellStyle = "Broj2"

                    End Select

                Next

                ' Closing row: one empty cell per sheet column, each with the medium bottom
                ' border, draws a line under the card. Its width follows xtable.columns.Count, so
                ' it stays in step if columns are added.
                xrow = xtable.AddRow
                For c = 0 To xtable.columns.Count - 1
                    xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                Next

                ' prazni redci
                xrow = xtable.AddRow
                ' Together with the row above, this leaves two empty rows between this card and
                ' the next.
                xrow = xtable.AddRow

            Next

            ' A non-empty file_name saves to disk. An empty one leaves saving to the caller, who
            ' gets the document through exDokument and the styles through out_styles. A Nothing
            ' file_name throws on .Length and ends in the Catch block.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)

            Else
                ' A fresh dictionary is filled with every entry currently in the shared
                ' ExcelCellStyle.styles, so it can also hold styles registered outside this
                ' method.
                out_styles = New Dictionary(Of String, ExcelCellStyle)

                For Each kvpStil As KeyValuePair(Of String, ExcelCellStyle) In ExcelCellStyle.styles
                    out_styles.Add(kvpStil.Key, kvpStil.Value)
                Next


            End If

            Return True

        Catch ex As Exception
            ' After the message the function returns False, its default value, because no Return
            ' statement is reached.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
        End Try
    End Function


    ''' <summary>
    ''' Produces the same card content as the single-page export, but each article gets its own
    ''' sheet. A POPIS sheet lists every exported article with its closing stock and balance. Each
    ''' index row and its card are linked both ways: '&gt;&gt;&gt;' on the index jumps to the card,
    ''' and '&lt;&lt;&lt;' at the top of the card jumps back.
    ''' </summary>
    Public Function KarticeArtikalaExportExcelMultiPage(file_name As String, ByVal _DatumOd As DateTime _
                                                        , ByVal _datumDo As DateTime _
                                                        , ByVal _SviZapisi As Boolean _
                                                        , ByVal Fifo As Boolean _
                                                        , ByVal kPrintanje As Printanje _
                                                        , Optional ByRef exDokument As ExcelDocument = Nothing _
                                                        , Optional ByRef out_styles As Dictionary(Of String, ExcelCellStyle) = Nothing _
                                                        ) As Boolean
        Try


            exDokument = New ExcelDocument

            ' Registers the same style names as the single-page export, except that the upper
            ' header's bottom border is thin and the hyperlink style only sets the Excel style
            ' name and blue text.
            Dim kstyle As ExcelCellStyle = ExcelCellStyle.AddCellStyle("MojHeader")
            kstyle.vertical = eVerticalAlignment.Center
            kstyle.numberFormat = String.Empty
            kstyle.Font.Bold = True

            kstyle = ExcelCellStyle.AddCellStyle("Broj3")
            kstyle.numberFormat = "#,##0.000"
            kstyle.horizontal = eHorizontalAlignment.Right

            ' Header stilovi ...............
            kstyle = ExcelCellStyle.AddCellStyle("HeaderKolonaGornja")
            kstyle.vertical = eVerticalAlignment.Center
            kstyle.numberFormat = String.Empty
            kstyle.Font.Bold = True
            kstyle.AddBorder(eBorderPosition.Top, eBorderStyle.Continuous, eBorderWeight.Medium, Color.Black)
            kstyle.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Thin, Color.Black)


            kstyle = ExcelCellStyle.AddCellStyle("HeaderKolonaDoljnja")
            kstyle.vertical = eVerticalAlignment.Center
            kstyle.numberFormat = String.Empty
            kstyle.Font.Bold = True
            kstyle.AddBorder(eBorderPosition.Bottom, eBorderStyle.Continuous, eBorderWeight.Medium, Color.Black)

            kstyle = ExcelCellStyle.AddCellStyle("Broj2")
            kstyle.numberFormat = "#,##0.00"
            kstyle.horizontal = eHorizontalAlignment.Right

            kstyle = ExcelCellStyle.AddCellStyle("Broj2Bold")
            kstyle.numberFormat = "#,##0.00"
            kstyle.horizontal = eHorizontalAlignment.Right
            kstyle.Font.Bold = True

            Dim kstyle_datum As ExcelCellStyle = ExcelCellStyle.AddCellStyle("DatumBold")
            kstyle_datum.numberFormat = "dd.MM.yyyy"
            kstyle_datum.Font.Bold = True

            kstyle_datum = ExcelCellStyle.AddCellStyle("Datum")
            kstyle_datum.numberFormat = "dd.MM.yyyy"

            kstyle = ExcelCellStyle.AddCellStyle("Style_HyperLink")
            kstyle.excelStyleName = "Hyperlink"
            kstyle.Font.Color = Color.Blue


            ' The index sheet is added before any card sheet. Its five columns hold code, name,
            ' closing stock, closing balance and the narrow '>>>' link cell.
            Dim xtable As ExcelTable = exDokument.AddTable("POPIS")
            xtable.AddColumn(True, 175)
            xtable.AddColumn(True, 255)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 75)
            xtable.AddColumn(True, 45)

            Dim x1row As ExcelRow 'header s datumima

            Dim xrow As ExcelRow ' pravi pregled
            Dim xcell As ExcelCell
            Dim xcell_nazad As ExcelCell


            ' moja shema je da odmah napravi i link ili referencu na prethodni red tu ga pohrani i u glavni pregled printa po potrebi


            x1row = xtable.AddRow
            ' The first AddRow leaves a blank top row, and the title goes on the second.
            x1row = xtable.AddRow
            x1row.AddCell("KARTICE ARTIKALA").cellStyle = "MojHeader"
            If _SviZapisi = False Then
                x1row = xtable.AddRow
                x1row.AddCell("Za period od " & Format(_DatumOd, "dd.MM.yyyy") & " do " & Format(_datumDo, "dd.MM.yyyy")).cellStyle = "MojHeader"
            End If


            Dim print_direct As DataRow() = Nothing
            Dim print_artikli As DataRow() = Nothing

            x1row = xtable.AddRow

            x1row.AddCell("ŠIFRA").cellStyle = "HeaderKolonaGornja"
            x1row.AddCell("NAZIV").cellStyle = "HeaderKolonaGornja"
            x1row.AddCell("STANJE").cellStyle = "HeaderKolonaGornja"
            x1row.AddCell("SALDO").cellStyle = "HeaderKolonaGornja"


            ' With _SviZapisi every article is listed. Otherwise only articles whose ImaZapise is
            ' above zero get an index row and a sheet.
            If _SviZapisi Then
                print_direct = kPrintanje.Tablica.Select
            Else
                print_direct = kPrintanje.Tablica.Select("ImaZapise > 0")
            End If


            For i As Integer = 0 To print_direct.Length - 1


                Dim tr = print_direct(i)
                Dim current_table As ExcelTable
                ' The index row is started here but finished only after the card's movements are
                ' summed, because its stock and balance cells need the closing running totals.
                x1row = xtable.AddRow
                x1row.AddCell(tr("Sifra").ToString)
                x1row.AddCell(tr("Naziv").ToString)

                ' The sheet name is Naziv plus a '_(Sifra)' suffix. The characters Excel does not
                ' accept in sheet names are dropped, along with apostrophes and double quotes; an
                ' apostrophe would also clash with the quoted sheet name in the '>>>' link. A '/'
                ' becomes '_'. Example: Sifra 'A/1' and Naziv 'Vijak: M8' give the suffix '_(A_1)'
                ' and the name 'Vijak M8_(A_1)', which is 14 characters and needs no trimming.
                Dim sufiks_tabele As String = "_(" & tr("Sifra").ToString.Trim.Replace("'", String.Empty).Replace("/", "_").Replace("\", String.Empty).Replace("]", String.Empty).Replace("[", String.Empty).Replace("*", String.Empty).Replace("?", String.Empty).Replace("""", String.Empty).Replace(":", String.Empty) & ")"
                Dim naziv_tabele As String = tr("Naziv").ToString.Trim.Replace("'", String.Empty).Replace("/", "_").Replace("\", String.Empty).Replace("]", String.Empty).Replace("[", String.Empty).Replace("*", String.Empty).Replace("?", String.Empty).Replace("""", String.Empty).Replace(":", String.Empty) & sufiks_tabele
                ' Names are capped at 30 characters, under Excel's 31-character limit. Long names
                ' are cut before the suffix, so the "_(Sifra)" suffix stays whole and two items with
                ' the same long name prefix still get different sheet names.
                If naziv_tabele.Length > 30 Then naziv_tabele = naziv_tabele.Substring(0, Math.Max(0, 30 - sufiks_tabele.Length)) & sufiks_tabele
                ' Second cap, for a suffix that is itself longer than 30. With a 35-character
                ' suffix the first cap keeps none of the name and still yields 35 characters, so
                ' this cut to 30 drops the end of the suffix.
                If naziv_tabele.Length > 30 Then naziv_tabele = naziv_tabele.Substring(0, 30)
                ' Each article's card goes on its own sheet under that name, with the same nine
                ' columns as the single-page card.
                current_table = exDokument.AddTable(naziv_tabele)

                current_table.AddColumn(True, 75)
                current_table.AddColumn(True, 175)

                current_table.AddColumn(True, 75)
                current_table.AddColumn(True, 75)
                current_table.AddColumn(True, 75)

                current_table.AddColumn(True, 75)
                current_table.AddColumn(True, 75)
                current_table.AddColumn(True, 75)
                current_table.AddColumn(True, 75)

                ' The top row holds only the '<<<' cell. It is kept in xcell_nazad so its link can
                ' be filled in once the matching index cell exists.
                xrow = current_table.AddRow
                xcell_nazad = xrow.AddCell("<<<")

                xrow = current_table.AddRow()


                xrow.AddCell("KARTICA ARTIKLA :").cellStyle = "MojHeader"
                xrow.AddCell(tr("Naziv").ToString).cellStyle = "MojHeader"

                ' As in the single-page card, when no period is printed this row is reused for
                ' ŠIFRA.
                xrow = current_table.AddRow()
                If _SviZapisi = False Then

                    xrow.AddCell("ZA RAZDOBLJE OD").cellStyle = "MojHeader"
                    xrow.AddCell(eDateType.Date, _DatumOd).cellStyle = "DatumBold"

                    xrow.AddCell("DO").cellStyle = "MojHeader"
                    xrow.AddCell(eDateType.Date, _datumDo).cellStyle = "DatumBold"

                    xrow = current_table.AddRow()
                End If

                xrow.AddCell("ŠIFRA :").cellStyle = "MojHeader"
                xrow.AddCell(tr("Sifra").ToString).cellStyle = "MojHeader"


                xrow = current_table.AddRow()
                xrow.AddCell("MJERNA JEDINICA : ").cellStyle = "MojHeader"
                xrow.AddCell(tr("Mjera").ToString).cellStyle = "MojHeader"


                xrow = current_table.AddRow

                xrow.AddCell("DATUM").cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("SADRŽAJ").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("KOLIČINA").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("CIJENA").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"

                xrow.AddCell("VRIJEDNOST").cellStyle = "HeaderKolonaGornja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaGornja"


                xrow = current_table.AddRow

                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Ulaz").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Izlaz").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Stanje").cellStyle = "HeaderKolonaDoljnja"

                xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Duguje").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Potražuje").cellStyle = "HeaderKolonaDoljnja"
                xrow.AddCell("Saldo").cellStyle = "HeaderKolonaDoljnja"


                Dim uvjet As String = String.Empty
                If _SviZapisi Then
                    uvjet = "IDArtikal = " & tr("ID").ToString
                Else
                    ' Same one-second widening of the strict date bounds as in the single-page
                    ' export, so movements exactly on _DatumOd or _datumDo are included.
                    uvjet = "IDArtikal = " & tr("ID").ToString & " AND Datum > " & Vratidatum(_DatumOd.AddSeconds(-1), True, True) & "AND Datum < " & Vratidatum(_datumDo.AddSeconds(1), True, True)
                End If


                ' print_artikli is reassigned for each article, and the Datum-then-rbr order
                ' drives the running totals.
                print_artikli = kPrintanje.TablicaArtikli.Select(uvjet, "Datum, rbr ASC")

                ' sad iznos je kumulativan 
                Dim iznos_ulaz As Decimal = tr("Pocetno")
                ' Opening quantity and value for this article, carried on through the movements
                ' below.
                Dim iznos_saldo As Decimal = tr("Saldo") ' kumulativno

                xrow = current_table.AddRow

                xrow.AddCell(String.Empty)
                xrow.AddCell("Donos iz prethodnog razdoblja")
                xrow.AddCell(String.Empty)
                xrow.AddCell(String.Empty)
                xrow.AddCell(iznos_ulaz).cellStyle = "Broj2Bold"
                xrow.AddCell(String.Empty)
                xrow.AddCell(String.Empty)
                xrow.AddCell(String.Empty)
                xrow.AddCell(iznos_saldo).cellStyle = "Broj2Bold"

                For j As Integer = 0 To print_artikli.Length - 1
                    Dim tr_detalj = print_artikli(j)


                    xrow = current_table.AddRow

                    xrow.AddCell(eDateType.Date, CDate(tr_detalj("Datum"))).cellStyle = "Datum"
                    xrow.AddCell(tr_detalj("Naziv").ToString)
                    ' Same posting rules as the single-page card: incoming kinds add to stock and
                    ' balance, Izlaz subtracts from both, and other kinds change neither.
                    Select Case CInt(tr_detalj("Vrsta"))
                        Case eVrstaRacuna.PrimkaOtpremnica, eVrstaRacuna.Pocetno, eVrstaRacuna.Povrat ' Primka, Otpremnica
                            xrow.AddCell(CDec(tr_detalj("Kolicina"))).cellStyle = "Broj3"
                            iznos_ulaz += CDec(tr_detalj("Kolicina"))
                            xrow.AddCell(String.Empty)
                            xrow.AddCell(iznos_ulaz).cellStyle = "Broj3"

                            xrow.AddCell(CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"
                            xrow.AddCell(CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"
                            xrow.AddCell(String.Empty)

                            iznos_saldo += CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))
                            xrow.AddCell(iznos_saldo).cellStyle = "Broj2"


                        Case eVrstaRacuna.Izlaz ' Izlaz
                            xrow.AddCell(String.Empty)
                            xrow.AddCell(CDec(tr_detalj("Kolicina"))).cellStyle = "Broj3"
                            iznos_ulaz -= CDec(tr_detalj("Kolicina"))
                            xrow.AddCell(iznos_ulaz).cellStyle = "Broj3"

                            xrow.AddCell(CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"
                            xrow.AddCell(String.Empty)
                            xrow.AddCell(CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))).cellStyle = "Broj2"

                            iznos_saldo -= CDec(tr_detalj("Kolicina")) * CDec(tr_detalj("Cijena"))
                            xrow.AddCell(iznos_saldo).cellStyle = "Broj2"

                    End Select


                Next


                ' After the loop the totals hold the closing figures, which fill STANJE and SALDO
                ' of the index row started above. Example: opening 10 and 100.00 with one issue of
                ' 3 at 4.00 puts 7 and 88.00 here.
                x1row.AddCell(iznos_ulaz).cellStyle = "Broj3"
                x1row.AddCell(iznos_saldo).cellStyle = "Broj2"

                ' The link cell is added after the two totals so that it lands in the fifth,
                ' narrow column.
                xcell = x1row.AddCell(">>>")
                ' Points at the '<<<' cell on the card sheet with an R-row C-column reference
                ' built from that cell's position. The sheet name is quoted so that names
                ' containing spaces still resolve.
                xcell.HRef = "#'" & naziv_tabele & "'!R" & xcell_nazad.GetPosition.row.ToString & "C" & xcell_nazad.index

                xcell.cellStyle = "Style_HyperLink"


                ' The back link can only be set now, because it needs the index of the '>>>' cell
                ' just created. It targets that cell on POPIS using the index row's number.
                xcell_nazad.HRef = "#'POPIS'!R" & x1row.index.ToString & "C" & xcell.index
                xcell_nazad.cellStyle = "Style_HyperLink"

                ' Closing border row across every card column, then two blank rows, as in the
                ' single-page card.
                xrow = current_table.AddRow
                For c = 0 To current_table.columns.Count - 1
                    xrow.AddCell(String.Empty).cellStyle = "HeaderKolonaDoljnja"
                Next

                ' prazni redci
                xrow = current_table.AddRow
                xrow = current_table.AddRow
            Next



            ' Saving and the style hand-off work as in the single-page export.
            If file_name.Length > 0 Then
                exDokument.Save(file_name)
            Else
                out_styles = New Dictionary(Of String, ExcelCellStyle)

                For Each kvpStil As KeyValuePair(Of String, ExcelCellStyle) In ExcelCellStyle.styles
                    out_styles.Add(kvpStil.Key, kvpStil.Value)
                Next
            End If

            Return True

        Catch ex As Exception
            ' Any exception shows its message, and the function then returns False by default.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška")
        End Try
    End Function

End Class
