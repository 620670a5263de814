' Writes an invoice item table into an NPOI sheet: one header row of the visible Kolona entries
' ordered by RedniBroj, then one row per DataRow, each optionally followed by a row holding that
' item's Dodatno text. The header and body loops use the same filter and order, so cell index N is
' the same column in every row. indRow is passed ByRef and moved past every row written, so the
' caller can continue below the table. Merge ranges for the extra rows are only collected in
' MergeLista, not applied to the sheet. Option Compare Text makes the Select Case matches on
' NazivKolone case-insensitive.
Option Compare Text

Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' The header cells go into the ExcelRedak passed in, and indRow is only incremented
    ''' afterwards, so the caller must pass the row already created at indRow. The celija and
    ''' indcell arguments are overwritten before use. The only value returned is True.
    ''' </summary>
    Private Function RedosljedKolonaPisiExcel(inRedosljedKolona As SortableBindingList(Of Kolona),
                                          tablicaSheet As NPOI.SS.UserModel.ISheet,
                                          ExcelRedak As NPOI.SS.UserModel.IRow,
                                          celija As NPOI.SS.UserModel.ICell,
                                          indcell As Integer,
                                          stilCelijeFontMKolone As NPOI.SS.UserModel.ICellStyle,
                                          stilCelijeFontMKoloneDesno As NPOI.SS.UserModel.ICellStyle,
                                          stilCelijeFontM As NPOI.SS.UserModel.ICellStyle,
                                          stilCelijeFakturaFontMDesno As NPOI.SS.UserModel.ICellStyle,
                                          stilCelijeFakturaFontMDesnoKolicina As NPOI.SS.UserModel.ICellStyle,
                                          stilCelijeFontDodatno As NPOI.SS.UserModel.ICellStyle,
                                          MergeLista As List(Of NPOI.SS.Util.CellRangeAddress),
                                          koloneUkupnoFillWeight As Single,
                                          ArtikalDodatno As Boolean,
                                          brojKolona As Integer,
                                          redoviArtikli As DataRow(),
                                          ByRef indRow As Integer) As Boolean

        ' NPOI column widths are in 1/256 of a character. Example: FillWeight 20 with a total of
        ' 200 gives 10 percent, so the width is 15 * 10 * 25 = 3750 units, about 14.6 characters.
        Dim MultiplyKor As Single = 15
        Dim fillWeight As Single

        indcell = 0

        For Each ColumnHeader As Kolona In inRedosljedKolona.Where(Function(k) k.Vidljiva).OrderBy(Function(k) k.RedniBroj).Select(Function(k) k)

            ' Turns the column's weight into its percentage of koloneUkupnoFillWeight. A total of
            ' zero makes this Infinity or NaN, and the CInt below then throws.
            fillWeight = ColumnHeader.FillWeight / (koloneUkupnoFillWeight / 100.0F)

            celija = ExcelRedak.CreateCell(indcell)
            ' Widths are set only here, once per visible column; the body rows reuse them.
            tablicaSheet.SetColumnWidth(indcell, CInt(MultiplyKor * fillWeight * 25))

            ' The text columns listed in both Case arms get stilCelijeFontMKolone. Every other
            ' name gets stilCelijeFontMKoloneDesno, including Dodatno9 and Dodatno10, which the
            ' body writes as numbers.
            Select Case ColumnHeader.NazivKolone
                Case "RedniBroj", "Mjera"
                    celija.CellStyle = stilCelijeFontMKolone
                Case "Sifra", "KataloskiBroj", "Naziv", "Dodatno8", "Dodatno7", "Dodatno6", "Dodatno5", "Dodatno4", "Dodatno3", "Dodatno2", "Dodatno1"
                    celija.CellStyle = stilCelijeFontMKolone
                Case Else
                    celija.CellStyle = stilCelijeFontMKoloneDesno
            End Select
            celija.SetCellValue(ColumnHeader.DisplayName)
            indcell = indcell + 1
        Next

        ' Moves past the header so the first item lands on the next row.
        indRow = indRow + 1

        For i As Integer = 0 To redoviArtikli.Length - 1

            indcell = 0
            ExcelRedak = tablicaSheet.CreateRow(indRow)

            ' This must keep the header loop's filter and order, or values would sit under the
            ' wrong headings.
            For Each ColumnHeader As Kolona In inRedosljedKolona.Where(Function(k) k.Vidljiva).OrderBy(Function(k) k.RedniBroj).Select(Function(k) k)
                celija = ExcelRedak.CreateCell(indcell)

                ' A name with no Case arm still gets an empty, unstyled cell and uses up an index,
                ' so the columns after it stay aligned.
                Select Case ColumnHeader.NazivKolone
                    Case "RedniBroj"
                        celija.CellStyle = stilCelijeFontM
                        ' Gives the item's 1-based position as text: i = 0 writes "1.".
                        celija.SetCellValue((i + 1).ToString & ".")
                    Case "Sifra"
                        celija.CellStyle = stilCelijeFontM
                        ' ToString turns a DBNull field into an empty string, so text columns
                        ' never throw on missing values.
                        celija.SetCellValue(redoviArtikli(i).Item("Sifra").ToString)
                    Case "Naziv"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Naziv").ToString)
                    Case "KataloskiBroj"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Kataloski").ToString)
                    Case "Mjera"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Mjera").ToString)
                    Case "Kolicina"
                        ' Numeric columns use CDec, which throws InvalidCastException on DBNull or
                        ' non-numeric text. The Decimal is widened to Double for NPOI's
                        ' SetCellValue.
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesnoKolicina
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("Kolicina")))
                    Case "Cijena"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("Cijena")))
                    Case "NabavnaCijena"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("NabCijena")))
                    Case "Rabat"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        ' If CijenaRabat is reported visible, the per-unit RabatIznos is written.
                        ' Otherwise it is multiplied by Kolicina: RabatIznos 2.5 and Kolicina 4
                        ' give 10.
                        If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") = True Then
                            celija.SetCellValue(CDec(redoviArtikli(i).Item("RabatIznos")))
                        Else
                            celija.SetCellValue(CDec(redoviArtikli(i).Item("RabatIznos")) * CDec(redoviArtikli(i).Item("Kolicina")))
                        End If
                    Case "RabatPosto"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("RabatPosto")))
                    Case "CijenaRabat"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("RabCijena")))
                    Case "PopustPosto"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("PopustPosto")))
                    Case "Popust"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("Popust")))
                    ' Writes the tax name text from PorezNaziv, not a numeric rate.
                    Case "PoreznaStopa"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("PorezNaziv").ToString)
                    Case "Iznos"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("Iznos")))
                    Case "PorezIznos"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        celija.SetCellValue(CDec(redoviArtikli(i).Item("PorezIznos")))
                    Case "PorezPlusIznos"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        ' Iznos 100 plus PorezIznos 25 gives 125, rounded to FakturaCijenaDecimala
                        ' decimals. The rounded number, not formatted text, is what the
                        ' cell receives.
                        celija.SetCellValue(Math.Round(CDec(redoviArtikli(i).Item("Iznos")) + CDec(redoviArtikli(i).Item("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, MidpointRounding.AwayFromZero))
                    Case "Dodatno1"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno1").ToString)
                    Case "Dodatno2"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno2").ToString)
                    Case "Dodatno3"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno3").ToString)
                    Case "Dodatno4"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno4").ToString)
                    Case "Dodatno5"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno5").ToString)
                    Case "Dodatno6"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno6").ToString)
                    Case "Dodatno7"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno7").ToString)
                    Case "Dodatno8"
                        celija.CellStyle = stilCelijeFontM
                        celija.SetCellValue(redoviArtikli(i).Item("Dodatno8").ToString)
                    Case "Dodatno9"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        ' An empty or DBNull value leaves the cell numeric but with no value,
                        ' rather than letting CDec throw on an empty string.
                        If redoviArtikli(i).Item("Dodatno9").ToString.Length > 0 Then
                            celija.SetCellValue(CDec(redoviArtikli(i).Item("Dodatno9")))
                        End If
                    Case "Dodatno10"
                        celija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        celija.CellStyle = stilCelijeFakturaFontMDesno
                        If redoviArtikli(i).Item("Dodatno10").ToString.Length > 0 Then
                            celija.SetCellValue(CDec(redoviArtikli(i).Item("Dodatno10")))
                        End If
                End Select
                indcell = indcell + 1
            Next

            indRow = indRow + 1

            ' The extra row is written only when ArtikalDodatno is set and the item's Dodatno text
            ' is non-empty. It takes the next row, so indRow moves twice for such an item.
            If ArtikalDodatno = True Then
                If redoviArtikli(i).Item("Dodatno").ToString.Length > 0 Then
                    indcell = 0
                    ExcelRedak = tablicaSheet.CreateRow(indRow)
                    celija = ExcelRedak.CreateCell(0)
                    celija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    celija.CellStyle = stilCelijeFontDodatno
                    celija.SetCellValue(redoviArtikli(i).Item("Dodatno").ToString)
                    ' Records a merge over columns 0 to brojKolona - 2 of this row; brojKolona 8
                    ' spans columns 0 to 6.
                    MergeLista.Add(New NPOI.SS.Util.CellRangeAddress(indRow, indRow, 0, brojKolona - 2))
                    indRow += 1
                End If
            End If

        Next

        ' Every path that completes returns True, so errors show up only as exceptions.
        Return True
    End Function

End Class
