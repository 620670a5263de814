' Builds one worksheet per invoice in an HSSF workbook: a buyer and date header, a centered title,
' an item table, a totals block with the JIR and ZKI fiscal codes, and optional amount in words,
' tax recap and trailing text. A single row cursor moves strictly downward while cells are
' written. Merge regions are only collected in a list and applied after every cell exists. The
' layout depends on settings read from bPredlozakFaktura, bOpcijeTvrtka, bTrenutniJezik and
' kFakture.Sustav, so one invoice can render differently under different templates. Option Compare
' Text makes the string comparisons here ignore case, including the column-name Select Case and
' the JIR dash check.
Option Compare Text
Imports Tipovi
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Partial Public Class ExportExcelNPOI

    ''' <summary>
    ''' Renders one invoice row into a new sheet of RadnaKnjiga and returns that sheet. RedakRacun
    ''' supplies the header and total values by column name. _TablicaArtikli and _TablicaPorezi are
    ''' filtered by the invoice ID, so they may hold rows of several invoices. Datum must hold a
    ''' date and Odgoda an integer, because both are converted with CType before any item is
    ''' written.
    ''' </summary>
    Public Function ExcelIzvozRacunZbirnoSheet(ByVal RadnaKnjiga As HSSFWorkbook, ByVal RedakRacun As DataRow, ByVal _TablicaArtikli As DataTable, ByVal _TablicaPorezi As DataTable, ByVal JeFiskalizacija As Boolean,
                                          ByVal Format As NPOI.SS.UserModel.IDataFormat,
                                       ByVal stilCelijeFakturaFontM As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontMBezBorder As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontMDesno As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontNaziv As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontMDesnoKolicina As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontMBold As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFontUkupno As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFontUkupnoGore As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFontUkupnoBroj As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFontUkupnoBrojGore As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontFiskal As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontFiskalGore As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontMKolone As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontMKoloneDesno As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeFakturaFontDodatno As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeNaslovCenter As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeNaslovDatumRacuna As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeNaslovDatum As NPOI.SS.UserModel.ICellStyle,
                                       ByVal stilCelijeNaslovLijevo As NPOI.SS.UserModel.ICellStyle,
                                       Optional JeHtml As Boolean = False) As NPOI.SS.UserModel.ISheet


        ' FiskalniBroj is used in the sheet name, the title and both template texts passed to
        ' DokumentDajKomentar. A DBNull value becomes an empty string here rather than raising an
        ' error.
        Dim FiskalniBroj As String = RedakRacun.Item("FiskalniBroj").ToString
        ' The base-currency id is looked up for the invoice date. Only the amount-in-words line
        ' near the end reads it. A DBNull Datum raises InvalidCastException here, before any sheet
        ' is created.
        Dim IDValute As Integer = kGlavna.DajParametarOsnovneValute("Id", CType(RedakRacun.Item("Datum"), Date))

        ' ZadnjiStupac is used as a column count. Every full-width merge ends at ZadnjiStupac - 1,
        ' the totals amounts sit in ZadnjiStupac - 2 and ZadnjiStupac - 1, and their labels end at
        ' ZadnjiStupac - 3. With ZadnjiStupac = 8, amounts take columns 6-7 and labels end at
        ' column 5.
        Dim ZadnjiStupac As Integer = FakturaBrojKolona()

        ' Regions are only collected here while cells are written, and all of them are added to
        ' the sheet in one pass at the end. The order of Add calls therefore has no effect on
        ' which cells exist.
        Dim _RangeAddresses As New List(Of NPOI.SS.Util.CellRangeAddress)
        _RangeAddresses.Clear()

        ' Once filled by the Select call before the item loop, this holds only this invoice's item
        ' rows, sorted by rbr.
        Dim _TablicaArtikliPomocna() As DataRow

        ' The title prefix comes from the wholesale template text when Sustav is 0 and from the
        ' retail text otherwise, and an empty text falls back to "RAČUN br. ". The number is
        ' appended with no separator, so a template text must carry its own trailing space. A text
        ' "Račun R1 br. " with FiskalniBroj "12/P1/1" gives "Račun R1 br. 12/P1/1".
        Dim OznakaFakture As String = String.Empty
        If kFakture.Sustav = 0 Then
            If bPredlozakFaktura.NaslovFaktura.Length = 0 Then
                OznakaFakture = "RAČUN br. " & FiskalniBroj
            Else
                OznakaFakture = bPredlozakFaktura.NaslovFaktura & FiskalniBroj
            End If
        Else
            If bPredlozakFaktura.NaslovFakturaMalo.Length = 0 Then
                OznakaFakture = "RAČUN br. " & FiskalniBroj
            Else
                OznakaFakture = bPredlozakFaktura.NaslovFakturaMalo & FiskalniBroj
            End If
        End If

        ' Slashes and backslashes are replaced because Excel does not allow them in sheet names.
        ' The name is cut to 30 characters to stay under Excel's 31-character limit. For example,
        ' FiskalniBroj "12/P1/1" with ID 345 gives "12_P1_1 (id345)". Sheet names must be unique
        ' within the workbook, so the cut is taken from the number and the id suffix is kept.
        Dim RadniListImePomocna As String = FiskalniBroj.Replace("/", "_").Replace("\", "_") & " (id" & RedakRacun.Item("ID").ToString & ")"
        ' The cut keeps 30 minus the suffix length from the front of the name. For ID 12345 the
        ' suffix " (id12345)" has 10 characters, so a 25-character number (35 in total) becomes
        ' its first 20 characters plus the suffix, 30 in all. Math.Max keeps the Substring length
        ' from going negative when the suffix alone is over 30 characters, and then only the
        ' suffix remains.
        If RadniListImePomocna.Length > 30 Then
            Dim strSufiks As String = " (id" & RedakRacun.Item("ID").ToString & ")"
            RadniListImePomocna = RadniListImePomocna.Substring(0, Math.Max(0, 30 - strSufiks.Length)) & strSufiks
        End If
        ' CreateSheet attaches the sheet to the workbook at once. Two invoices with different IDs
        ' get different suffixes, so their sheet names differ even when their numbers are cut to
        ' the same text.
        Dim RadniList As NPOI.SS.UserModel.ISheet = RadnaKnjiga.CreateSheet(RadniListImePomocna)

        ' IzvozFakturaRedniBroj is the zero-based row about to be written and starts at 1, so row
        ' 0 stays empty. IzvozFakturaPrviStupac is reused as the column cursor throughout the
        ' method.
        Dim IzvozFakturaRedniBroj As Integer = 1
        Dim IzvozFakturaPrviStupac As Integer = 0

        ' Row 1 names the sales system from kFakture.Sustav: 0 gives the wholesale label and any
        ' other value gives the retail one.
        Dim NoviRow As NPOI.SS.UserModel.IRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        Dim NovaCelija As NPOI.SS.UserModel.ICell = NoviRow.CreateCell(IzvozFakturaPrviStupac)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        If kFakture.Sustav = 0 Then
            NovaCelija.SetCellValue("Sustav : Veleprodaja")
        Else
            NovaCelija.SetCellValue("Sustav : Maloprodaja")
        End If
        NovaCelija.CellStyle = stilCelijeNaslovLijevo

        ' The header block starts after the visible RedniBroj and Sifra item columns. Its offset
        ' equals how many of those two columns are visible: column 2 when both are shown, column 0
        ' when neither is.
        IzvozFakturaRedniBroj += 1
        IzvozFakturaPrviStupac = 0
        If bPredlozakFaktura.ArtikliKolonaVidljiva("RedniBroj") Then
            IzvozFakturaPrviStupac += 1
        End If
        If bPredlozakFaktura.ArtikliKolonaVidljiva("Sifra") Then
            IzvozFakturaPrviStupac += 1
        End If
        ' Each header row from here follows one pattern. Buyer data goes in the offset column, a
        ' label at offset + 1 is merged with offset + 2, and its value runs from offset + 3 up to
        ' ZadnjiStupac - 1. With offset 2 and ZadnjiStupac 8, the label spans columns 3-4 and the
        ' value spans columns 5-7.
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)

        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
        ' The partner cell is created on every run but is filled and styled only when Partner is
        ' not empty; otherwise it stays a blank, unstyled cell.
        If RedakRacun.Item("Partner").ToString.Length > 0 Then
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.SetCellValue(RedakRacun.Item("Partner").ToString)
            NovaCelija.CellStyle = stilCelijeNaslovLijevo
        End If


        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        NovaCelija.SetCellValue("Datum računa :")
        NovaCelija.CellStyle = stilCelijeNaslovLijevo
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 1, IzvozFakturaPrviStupac + 2))

        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 3)
        ' Passing a Date stores an Excel serial number, and the visible date format comes from
        ' stilCelijeNaslovDatumRacuna. A style without a date format would show the bare number.
        NovaCelija.SetCellValue(CType(RedakRacun.Item("Datum"), Date))
        NovaCelija.CellStyle = stilCelijeNaslovDatumRacuna
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 3, ZadnjiStupac - 1))

        IzvozFakturaRedniBroj += 1
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        If RedakRacun.Item("Adresa").ToString.Length > 0 Then
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.SetCellValue(RedakRacun.Item("Adresa").ToString)
            NovaCelija.CellStyle = stilCelijeNaslovLijevo
        End If

        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        ' The payment-method label comes from the language settings in bTrenutniJezik, while its
        ' value at offset + 3 is the raw NacinPlacanja column.
        NovaCelija.SetCellValue(bTrenutniJezik.NacinPlacanja)
        NovaCelija.CellStyle = stilCelijeNaslovLijevo
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 1, IzvozFakturaPrviStupac + 2))

        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 3)
        NovaCelija.SetCellValue(RedakRacun.Item("NacinPlacanja").ToString)
        NovaCelija.CellStyle = stilCelijeNaslovLijevo
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 3, ZadnjiStupac - 1))

        IzvozFakturaRedniBroj += 1
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        ' The place cell is written only when Mjesto is not empty, and a country is put in front
        ' only when Drzava is neither DBNull nor empty. Drzava "Austria" with Mjesto "Graz" gives
        ' "Austria, Graz", while a Drzava without a Mjesto shows nothing.
        If RedakRacun.Item("Mjesto").ToString.Length > 0 Then
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            If IsDBNull(RedakRacun.Item("Drzava")) = False Then
                If RedakRacun.Item("Drzava").ToString.Length > 0 Then
                    NovaCelija.SetCellValue(RedakRacun.Item("Drzava").ToString & ", " & RedakRacun.Item("Mjesto").ToString)
                Else
                    NovaCelija.SetCellValue(RedakRacun.Item("Mjesto").ToString)
                End If
            Else
                NovaCelija.SetCellValue(RedakRacun.Item("Mjesto").ToString)
            End If
            NovaCelija.CellStyle = stilCelijeNaslovLijevo
        End If


        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        NovaCelija.SetCellValue("Datum valute :")
        NovaCelija.CellStyle = stilCelijeNaslovLijevo
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 1, IzvozFakturaPrviStupac + 2))

        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 3)
        ' The due date is the invoice date plus Odgoda whole days. Odgoda 30 gives a date 30 days
        ' after Datum, and Odgoda 0 gives the same day. A DBNull Odgoda raises
        ' InvalidCastException.
        NovaCelija.SetCellValue(CType(RedakRacun.Item("Datum"), Date).AddDays(CType(RedakRacun.Item("Odgoda"), Integer)))
        NovaCelija.CellStyle = stilCelijeNaslovDatum
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 3, ZadnjiStupac - 1))

        IzvozFakturaRedniBroj += 1
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        ' When PartnerIspisMBOIB is 0, the registry number is printed after a fixed "MB : "
        ' prefix. Any other value prints the OIB after the language-dependent OIB_TEXT prefix. In
        ' both cases the cell is skipped when its column is empty.
        If bOpcijeTvrtka.PartnerIspisMBOIB = 0 Then
            If RedakRacun.Item("Maticni").ToString.Length > 0 Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.SetCellValue("MB : " & RedakRacun.Item("Maticni").ToString)
                NovaCelija.CellStyle = stilCelijeNaslovLijevo
            End If
        Else
            If RedakRacun.Item("OIB").ToString.Length > 0 Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.SetCellValue(bTrenutniJezik.OIB_TEXT & RedakRacun.Item("OIB").ToString)
                NovaCelija.CellStyle = stilCelijeNaslovLijevo
            End If
        End If


        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        NovaCelija.SetCellValue("Datum isporuke :")
        NovaCelija.CellStyle = stilCelijeNaslovLijevo
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 1, IzvozFakturaPrviStupac + 2))

        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 3)
        ' A DBNull DatumIsporuke turns into an empty string, so the delivery date falls back to
        ' the invoice date. A non-empty value must convert to Date.
        If RedakRacun.Item("DatumIsporuke").ToString.Length > 0 Then
            NovaCelija.SetCellValue(CType(RedakRacun.Item("DatumIsporuke"), Date))
        Else
            NovaCelija.SetCellValue(CType(RedakRacun.Item("Datum"), Date))
        End If

        NovaCelija.CellStyle = stilCelijeNaslovDatum
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 3, ZadnjiStupac - 1))

        ' JeIspisanDodatno lets the buyer's Dodatno text appear at most once. It goes in this
        ' row's first cell when the PDV ID is not shown there, and otherwise in the following row.
        Dim JeIspisanDodatno As Boolean = False

        IzvozFakturaRedniBroj += 1
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        ' The PDV ID takes this cell first when PrimateljPDVID is on and PorezniBroj is present.
        ' In that case Dodatno is tried again on the next row.
        If bPredlozakFaktura.PrimateljPDVID = True AndAlso RedakRacun.Item("PorezniBroj").ToString.Length > 0 Then
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.SetCellValue(bTrenutniJezik.PDV_ID & RedakRacun.Item("PorezniBroj").ToString)
            NovaCelija.CellStyle = stilCelijeNaslovLijevo
        ElseIf bOpcijeTvrtka.PartnerIspisDodatno = True AndAlso RedakRacun.Item("Dodatno").ToString.Length > 0 Then
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.SetCellValue(RedakRacun.Item("Dodatno").ToString)
            NovaCelija.CellStyle = stilCelijeNaslovLijevo
            JeIspisanDodatno = True
        End If

        ' The author label text comes from bTrenutniJezik, and its value at offset + 3 is the
        ' Izradio column of the invoice row.
        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        NovaCelija.SetCellValue(bTrenutniJezik.FaktureIzradioTekst)
        NovaCelija.CellStyle = stilCelijeNaslovLijevo
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 1, IzvozFakturaPrviStupac + 2))

        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 3)
        NovaCelija.SetCellValue(RedakRacun.Item("Izradio").ToString)
        NovaCelija.CellStyle = stilCelijeNaslovLijevo
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac + 3, ZadnjiStupac - 1))

        ' This row is always created. The cursor moves an extra row only when the deferred Dodatno
        ' text is written into it, and that text goes at column 0 rather than at the header
        ' offset.
        IzvozFakturaRedniBroj += 1
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        If JeIspisanDodatno = False AndAlso bOpcijeTvrtka.PartnerIspisDodatno = True AndAlso RedakRacun.Item("Dodatno").ToString.Length > 0 Then
            NovaCelija = NoviRow.CreateCell(0)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.SetCellValue(RedakRacun.Item("Dodatno").ToString)
            NovaCelija.CellStyle = stilCelijeNaslovLijevo
            IzvozFakturaRedniBroj += 1
        End If

        ' NovaCelija here is either the Dodatno cell just written or the Izradio value cell of the
        ' previous row. Both already carry stilCelijeNaslovLijevo, so their look does not change.
        NovaCelija.CellStyle = stilCelijeNaslovLijevo

        ' The title sits two rows below the last header row, spans the full width from column 0 to
        ' ZadnjiStupac - 1, and uses the centered style.
        IzvozFakturaRedniBroj += 2
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        NovaCelija = NoviRow.CreateCell(0)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        NovaCelija.SetCellValue(OznakaFakture)
        NovaCelija.CellStyle = stilCelijeNaslovCenter
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, ZadnjiStupac - 1))

        IzvozFakturaRedniBroj += 2
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        ' The optional text before the items comes from the template and is passed to
        ' kGlavna.DokumentDajKomentar together with the invoice row and FiskalniBroj. The result
        ' fills one merged full-width row, which pushes the item header down by one row.
        If bPredlozakFaktura.FakturaTekstPrijeArtikala.Length > 0 Then
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
            NovaCelija = NoviRow.CreateCell(0)
            Dim Pomocna As String = kGlavna.DokumentDajKomentar(bPredlozakFaktura.FakturaTekstPrijeArtikala, RedakRacun, FiskalniBroj, Class1.ArtikalDodatnoParent.Racun)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.SetCellValue(Pomocna)
            NovaCelija.CellStyle = stilCelijeFakturaFontM
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, ZadnjiStupac - 1))
            IzvozFakturaRedniBroj += 1
        End If

        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        IzvozFakturaPrviStupac = 0

        ' Column widths come from the template fill weights. Razmjera is a column's share of
        ' KoloneFillUkupno in percent, and the width in 1/256-character units is 15 × Razmjera ×
        ' 256. A weight of 4 out of a total of 100 gives Razmjera 4 and 15360 units, which is 60
        ' characters wide.
        Dim BrojNaIzvozKolone As Single = 15
        IzvozFakturaPrviStupac = 0
        Dim FillUkupno As Single
        FillUkupno = bPredlozakFaktura.KoloneFillUkupno
        ' The header loop and the item loop list the same visible columns in the same RedniBroj
        ' order, so the n-th visible template column is sheet column n in both. Changing the
        ' filter or the order in one loop but not the other puts values under the wrong headings.
        For Each kol In bPredlozakFaktura.RedosljedKolona.Where(Function(k) k.Vidljiva = True).OrderBy(Function(k) k.RedniBroj).Select(Function(k) k)
            Dim Razmjera = kol.FillWeight / (FillUkupno / 100)
            RadniList.SetColumnWidth(IzvozFakturaPrviStupac, BrojNaIzvozKolone * Razmjera * 256)
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            ' Text columns get the left header style and numeric ones the right-aligned style.
            ' Dodatno8 appears in two lists and Select Case takes the first match, so it is
            ' left-aligned. A column name found in no list keeps the cell's default style.
            Select Case kol.NazivKolone
                Case "RedniBroj", "Mjera"
                    NovaCelija.CellStyle = stilCelijeFakturaFontMKolone
                Case "Sifra", "KataloskiBroj", "Naziv", "Dodatno8", "Dodatno7", "Dodatno6", "Dodatno5", "Dodatno4", "Dodatno3", "Dodatno2", "Dodatno1"
                    NovaCelija.CellStyle = stilCelijeFakturaFontMKolone
                Case "Kolicina", "Dodatno8", "Cijena", "Rabat", "RabatPosto", "CijenaRabat", "PopustPosto", "Popust", "PoreznaStopa", "Iznos", "Dodatno9", "Dodatno10", "NabavnaCijena"
                    NovaCelija.CellStyle = stilCelijeFakturaFontMKoloneDesno
            End Select

            ' The heading shows the template's DisplayName rather than NazivKolone, so renaming a
            ' heading does not change which values fill the column.
            NovaCelija.SetCellValue(kol.DisplayName)

            IzvozFakturaPrviStupac += 1
        Next kol

        IzvozFakturaRedniBroj += 1
        ' DataTable.Select filters the item table by the invoice ID, which is written into the
        ' filter expression as text, and sorts by rbr. An invoice with no items gives an empty
        ' array, so the loop writes nothing and the totals follow the header row.
        _TablicaArtikliPomocna = _TablicaArtikli.Select("IDFakture = " & RedakRacun.Item("ID").ToString, "rbr")

        ' Each item gets one sheet row and possibly a note row. IzvozFakturaRedniBroj advances
        ' once per item and once more for each note written.
        For I = 0 To _TablicaArtikliPomocna.Length - 1
            IzvozFakturaPrviStupac = 0
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
            For Each kol In bPredlozakFaktura.RedosljedKolona.Where(Function(k) k.Vidljiva = True).OrderBy(Function(k) k.RedniBroj).Select(Function(k) k)
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                Select Case kol.NazivKolone
                    Case "RedniBroj"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        ' The ordinal is the item's position in the sorted array plus one, written
                        ' as text such as "3.", not the stored rbr value.
                        NovaCelija.SetCellValue((I + 1).ToString & ".")
                    Case "Sifra"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Sifra").ToString)
                    Case "Naziv"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Naziv").ToString)
                    Case "KataloskiBroj"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Kataloski").ToString)
                    Case "Mjera"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Mjera").ToString)
                    Case "Kolicina"

                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesnoKolicina
                        ' NPOI numeric cells take a Double, so each value is read as Decimal and
                        ' then widened. A DBNull in any numeric column raises InvalidCastException
                        ' here.
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("Kolicina"), Decimal), Double))

                    Case "Cijena"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("Cijena"), Decimal), Double))

                    Case "NabavnaCijena"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("NabCijena"), Decimal), Double))

                    Case "Rabat"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        ' When the discounted-price column is visible, Rabat shows the per-unit
                        ' rebate as stored. Otherwise the rebate is multiplied by Kolicina into a
                        ' line total, so RabatIznos 2.50 with Kolicina 4 shows 10.
                        If bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") = True Then
                            NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("RabatIznos"), Decimal), Double))
                        Else
                            NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("RabatIznos"), Decimal) * CType(_TablicaArtikliPomocna(I).Item("Kolicina"), Decimal), Double))
                        End If

                    Case "RabatPosto"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("RabatPosto"), Decimal), Double))

                    Case "CijenaRabat"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("RabCijena"), Decimal), Double))

                    Case "PopustPosto"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("PopustPosto"), Decimal), Double))

                    Case "Popust"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("Popust"), Decimal), Double))

                    Case "PoreznaStopa"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        ' The tax column shows the PorezNaziv text rather than a rate number. It
                        ' therefore uses the left style, although its heading is right-aligned.
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("PorezNaziv").ToString)

                    Case "Iznos"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("Iznos"), Decimal), Double))

                    Case "Dodatno1"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno1").ToString)

                    Case "Dodatno2"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno2").ToString)

                    Case "Dodatno3"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno3").ToString)

                    Case "Dodatno4"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno4").ToString)

                    Case "Dodatno5"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno5").ToString)

                    Case "Dodatno6"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno6").ToString)

                    Case "Dodatno7"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno7").ToString)

                    Case "Dodatno8"
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                        NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno8").ToString)

                    Case "Dodatno9"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        ' Dodatno9 and Dodatno10 are the only numeric columns here checked for
                        ' emptiness. An empty value leaves a styled blank cell, and a non-empty
                        ' one must convert to Decimal.
                        If _TablicaArtikliPomocna(I).Item("Dodatno9").ToString.Length > 0 Then
                            NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("Dodatno9"), Decimal), Double))
                        End If
                    Case "Dodatno10"
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                        NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                        If _TablicaArtikliPomocna(I).Item("Dodatno10").ToString.Length > 0 Then
                            NovaCelija.SetCellValue(CType(CType(_TablicaArtikliPomocna(I).Item("Dodatno10"), Decimal), Double))
                        End If
                End Select
                ' The column cursor moves for every visible column, including names that no Case
                ' matches. Those leave a blank cell, which keeps later columns under their
                ' headings.
                IzvozFakturaPrviStupac += 1
            Next kol

            IzvozFakturaRedniBroj += 1
            ' With FakturaArtikliDodatno on, a non-empty item Dodatno gets its own row under the
            ' item, merged from column 0 to ZadnjiStupac - 2.
            If bPredlozakFaktura.FakturaArtikliDodatno = True Then
                If _TablicaArtikliPomocna(I).Item("Dodatno").ToString.Length > 0 Then
                    IzvozFakturaPrviStupac = 0
                    NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontDodatno
                    NovaCelija.SetCellValue(_TablicaArtikliPomocna(I).Item("Dodatno").ToString)
                    _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, IzvozFakturaPrviStupac, ZadnjiStupac - 2))
                    IzvozFakturaRedniBroj += 1
                End If
            End If

        Next

        ' The totals block starts right after the last item or note row. Fiscal codes go in
        ' columns 0-1, labels run from ZadnjaVidljivaKolona to ZadnjiStupac - 3, and amounts take
        ' ZadnjiStupac - 2 and ZadnjiStupac - 1.
        IzvozFakturaPrviStupac = 0
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)

        ' JeIspisaoFiskalniZapis and JeIspisaoZK make the JIR and ZKI lines appear once, next to
        ' the first and second totals rows. JeIspisaoZadnju records that a totals row with the
        ' top-border styles is already written, so later rows use the plain styles.
        Dim JeIspisaoFiskalniZapis As Boolean = False
        Dim JeIspisaoZK As Boolean = False
        Dim JeIspisaoZadnju As Boolean = False
        ' ZadnjaVidljivaKolona is 1 plus the number of visible RedniBroj and Sifra columns, so it
        ' ranges from 1 to 3. With both visible it is 3, and with ZadnjiStupac 9 each label spans
        ' columns 3-6 and each amount spans columns 7-8.
        Dim ZadnjaVidljivaKolona As Integer = 1

        If bPredlozakFaktura.ArtikliKolonaVidljiva("RedniBroj") Then
            ZadnjaVidljivaKolona = ZadnjaVidljivaKolona + 1
        End If
        If bPredlozakFaktura.ArtikliKolonaVidljiva("Sifra") Then
            ZadnjaVidljivaKolona = ZadnjaVidljivaKolona + 1
        End If

        ' One of three layouts is chosen. Any visible rebate column gives a gross row plus a
        ' rebate total, and also a discount total if discount columns show. Discount columns alone
        ' give a gross row plus a discount total. Neither leaves this block empty.
        If bPredlozakFaktura.ArtikliKolonaVidljiva("RabatPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Rabat") Or bPredlozakFaktura.ArtikliKolonaVidljiva("CijenaRabat") Then
            If JeIspisaoFiskalniZapis = False Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                ' JIR is printed only when present and different from the ten-dash string.
                ' Otherwise the styled cell stays empty, so the top border still runs across it.
                If RedakRacun.Item("JIR").ToString.Length > 0 Then
                    If RedakRacun.Item("JIR").ToString <> "----------" Then
                        NovaCelija.SetCellValue("JIR = " & RedakRacun.Item("JIR").ToString)
                    End If
                End If

                ' When ZadnjaVidljivaKolona is above 1, column 1 lies left of the labels, so
                ' columns 0-1 are merged for the code. At 1, column 1 is the label column and
                ' stays unmerged.
                If ZadnjaVidljivaKolona > 1 Then
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                    _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
                End If

                JeIspisaoFiskalniZapis = True
            End If

            ' The gross row below carries the top border, so every totals row after it switches to
            ' the plain styles.
            JeIspisaoZadnju = True

            IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFontUkupnoGore
            NovaCelija.SetCellValue(bTrenutniJezik.IznosIznos)

            ' The filler cells between label and amount also get the top-border style, so the
            ' border runs across the whole merged label. With ZadnjaVidljivaKolona 3 and
            ' ZadnjiStupac 9 the loop styles columns 4-6, and it runs zero times when the label
            ' column is already ZadnjiStupac - 3.
            For I = ZadnjaVidljivaKolona + 1 To ZadnjiStupac - 3
                NovaCelija = NoviRow.CreateCell(I)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFontUkupnoGore
            Next
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

            IzvozFakturaPrviStupac = ZadnjiStupac - 2
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
            NovaCelija.CellStyle = stilCelijeFontUkupnoBrojGore
            ' The gross value comes from IznosPlusRabat and the rebate value below it from Rabat.
            ' Both are read from the invoice row, not summed from the item cells.
            NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("IznosPlusRabat"), Decimal), Double))
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))

            IzvozFakturaRedniBroj += 1
            IzvozFakturaPrviStupac = 0
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)

            ' ZKI goes on the second totals row, in the place JIR took on the first. An empty ZK
            ' leaves JeIspisaoZK False, so later blocks test it again and skip it the same way.
            If JeIspisaoZK = False Then
                If RedakRacun.Item("ZK").ToString.Length > 0 Then
                    IzvozFakturaPrviStupac = 0

                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                    NovaCelija.SetCellValue("ZKI = " & RedakRacun.Item("ZK").ToString)

                    JeIspisaoZK = True


                    If ZadnjaVidljivaKolona > 1 Then
                        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                        NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
                    End If
                End If
            End If

            IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFontUkupno
            NovaCelija.SetCellValue(bTrenutniJezik.RabatUkupno)
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

            IzvozFakturaPrviStupac = ZadnjiStupac - 2
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
            NovaCelija.CellStyle = stilCelijeFontUkupnoBroj
            NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("Rabat"), Decimal), Double))
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))

            IzvozFakturaRedniBroj += 1

            ' The discount row is added under the rebate row only when discount columns are
            ' visible as well. Otherwise the cursor stays on the row after the rebate total.
            If bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") Then
                IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
                NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
                If bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") Then
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFontUkupno
                    NovaCelija.SetCellValue(bTrenutniJezik.PopustUkupno)
                    _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

                    IzvozFakturaPrviStupac = ZadnjiStupac - 2
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
                    NovaCelija.CellStyle = stilCelijeFontUkupnoBroj
                    NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("Popust"), Decimal), Double))
                    _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))
                    IzvozFakturaRedniBroj += 1
                End If
            End If

        ElseIf bPredlozakFaktura.ArtikliKolonaVidljiva("PopustPosto") Or bPredlozakFaktura.ArtikliKolonaVidljiva("Popust") Then

            IzvozFakturaPrviStupac = 0
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)

            If JeIspisaoFiskalniZapis = False Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                If RedakRacun.Item("JIR").ToString.Length > 0 Then
                    If RedakRacun.Item("JIR").ToString <> "----------" Then
                        NovaCelija.SetCellValue("JIR = " & RedakRacun.Item("JIR").ToString)
                    End If
                End If

                If ZadnjaVidljivaKolona > 1 Then
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                    _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
                End If

                JeIspisaoFiskalniZapis = True
            End If

            JeIspisaoZadnju = True

            If ZadnjaVidljivaKolona > 1 Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
            End If

            IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFontUkupnoGore
            NovaCelija.SetCellValue(bTrenutniJezik.IznosIznos)

            For I = ZadnjaVidljivaKolona + 1 To ZadnjiStupac - 3
                NovaCelija = NoviRow.CreateCell(I)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFontUkupnoGore
            Next
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

            IzvozFakturaPrviStupac = ZadnjiStupac - 2
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
            NovaCelija.CellStyle = stilCelijeFontUkupnoBrojGore
            NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("IznosPlusRabat"), Decimal), Double))

            ' Creating the right-hand cell of the merged amount pair with the top style makes the
            ' border span both columns of the merge.
            IzvozFakturaPrviStupac = ZadnjiStupac - 1
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFontUkupnoGore

            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))

            IzvozFakturaRedniBroj += 1
            IzvozFakturaPrviStupac = 0
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)

            If JeIspisaoZK = False Then
                If RedakRacun.Item("ZK").ToString.Length > 0 Then
                    IzvozFakturaPrviStupac = 0

                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                    NovaCelija.SetCellValue("ZKI = " & RedakRacun.Item("ZK").ToString)

                    JeIspisaoZK = True

                    If ZadnjaVidljivaKolona > 1 Then
                        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                        NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
                    End If
                End If
            End If


            IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFontUkupno
            NovaCelija.SetCellValue(bTrenutniJezik.PopustUkupno)
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

            IzvozFakturaPrviStupac = ZadnjiStupac - 2
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
            NovaCelija.CellStyle = stilCelijeFontUkupnoBroj
            NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("Popust"), Decimal), Double))
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))

            IzvozFakturaRedniBroj += 1
        End If

        ' The net-amount and VAT rows are written only when MaloprodajaIsipisRacun returns False
        ' for this template and system. Otherwise the totals go straight to the document total.
        If MaloprodajaIsipisRacun(bPredlozakFaktura, kFakture.Sustav) = False Then
            IzvozFakturaPrviStupac = 0
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)

            ' The JIR line lands here only when no rebate or discount columns are visible, because
            ' either branch above has already set the flag.
            If JeIspisaoFiskalniZapis = False Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                If RedakRacun.Item("JIR").ToString.Length > 0 Then
                    If RedakRacun.Item("JIR").ToString <> "----------" Then
                        NovaCelija.SetCellValue("JIR = " & RedakRacun.Item("JIR").ToString)
                    End If
                End If

                If ZadnjaVidljivaKolona > 1 Then
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                    _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
                End If

                JeIspisaoFiskalniZapis = True
            End If

            ' The net-amount row takes the top-border styles and the filler cells only when no
            ' discount or rebate row was written above it. Otherwise it gets stilCelijeFontUkupno
            ' and stilCelijeFontUkupnoBroj. JeIspisaoZadnju is set once this row is
            ' written.
            IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            If JeIspisaoZadnju = True Then
                NovaCelija.CellStyle = stilCelijeFontUkupno
            Else
                NovaCelija.CellStyle = stilCelijeFontUkupnoGore
            End If
            NovaCelija.SetCellValue(bTrenutniJezik.IznosUkupno)
            If JeIspisaoZadnju = False Then
                For I = ZadnjaVidljivaKolona + 1 To ZadnjiStupac - 3
                    NovaCelija = NoviRow.CreateCell(I)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFontUkupnoGore
                Next
            End If
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

            IzvozFakturaPrviStupac = ZadnjiStupac - 2
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
            If JeIspisaoZadnju = True Then
                NovaCelija.CellStyle = stilCelijeFontUkupnoBroj
            Else
                NovaCelija.CellStyle = stilCelijeFontUkupnoBrojGore
            End If
            ' The net amount is the Iznos column of the invoice row. Its right-hand cell below
            ' takes the same style, so the merged pair shows one border.
            NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("Iznos"), Decimal), Double))

            IzvozFakturaPrviStupac = ZadnjiStupac - 1
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            If JeIspisaoZadnju = True Then
                NovaCelija.CellStyle = stilCelijeFontUkupnoBroj
            Else
                NovaCelija.CellStyle = stilCelijeFontUkupnoBrojGore
            End If
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))

            JeIspisaoZadnju = True


            IzvozFakturaRedniBroj += 1
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)

            ' ZKI is written on this VAT row only when no earlier totals row took it, which means
            ' the net row was the first totals row.
            If JeIspisaoZK = False Then
                If RedakRacun.Item("ZK").ToString.Length > 0 Then
                    IzvozFakturaPrviStupac = 0

                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                    NovaCelija.SetCellValue("ZKI = " & RedakRacun.Item("ZK").ToString)

                    JeIspisaoZK = True


                    If ZadnjaVidljivaKolona > 1 Then
                        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                        NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
                    End If
                End If
            End If

            IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFontUkupno
            ' The VAT total comes from the Pdv column and uses plain styles, because the net row
            ' above already carries the top border.
            NovaCelija.SetCellValue(bTrenutniJezik.PorezUkupno)
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

            IzvozFakturaPrviStupac = ZadnjiStupac - 2
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
            NovaCelija.CellStyle = stilCelijeFontUkupnoBroj
            NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("Pdv"), Decimal), Double))
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))

            IzvozFakturaRedniBroj += 1
        End If

        ' The document total row is written on every run. If no earlier totals block ran,
        ' IzvozFakturaPrviStupac is still 0 from before the totals, so the JIR cell lands in
        ' column 0 as it does in the other blocks.
        NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
        If JeIspisaoFiskalniZapis = False Then
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
            If RedakRacun.Item("JIR").ToString.Length > 0 Then
                If RedakRacun.Item("JIR").ToString <> "----------" Then
                    NovaCelija.SetCellValue("JIR = " & RedakRacun.Item("JIR").ToString)
                End If
            End If

            If ZadnjaVidljivaKolona > 1 Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
            End If

            JeIspisaoFiskalniZapis = True

            If ZadnjaVidljivaKolona > 1 Then
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFakturaFontFiskalGore
                _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
            End If

        End If

        ' If no earlier totals row exists, this row becomes the first one: top-border label,
        ' filler cells and a right-hand amount cell. Otherwise it takes the plain styles and the
        ' right-hand cell is not created.
        IzvozFakturaPrviStupac = ZadnjaVidljivaKolona
        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
        If JeIspisaoZadnju = True Then
            NovaCelija.CellStyle = stilCelijeFontUkupno
        Else
            NovaCelija.CellStyle = stilCelijeFontUkupnoGore
        End If
        NovaCelija.SetCellValue(bTrenutniJezik.DokumentUkupno)
        If JeIspisaoZadnju = False Then
            For I = ZadnjaVidljivaKolona + 1 To ZadnjiStupac - 3
                NovaCelija = NoviRow.CreateCell(I)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFontUkupnoGore
            Next
        End If
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjaVidljivaKolona, ZadnjiStupac - 3))

        IzvozFakturaPrviStupac = ZadnjiStupac - 2
        NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.Numeric)
        If JeIspisaoZadnju = True Then
            NovaCelija.CellStyle = stilCelijeFontUkupnoBroj
        Else
            NovaCelija.CellStyle = stilCelijeFontUkupnoBrojGore
        End If
        ' Ukupno is the invoice row's grand total, and the amount-in-words line below also uses
        ' it.
        NovaCelija.SetCellValue(CType(CType(RedakRacun.Item("Ukupno"), Decimal), Double))

        If JeIspisaoZadnju = False Then
            IzvozFakturaPrviStupac = ZadnjiStupac - 1
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.CellStyle = stilCelijeFontUkupnoGore
        End If
        _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, ZadnjiStupac - 2, ZadnjiStupac - 1))

        IzvozFakturaRedniBroj += 1

        ' A non-empty ZK with JeIspisaoZK still False occurs only when the document total was the
        ' only totals row, because every earlier block writes ZKI whenever ZK is present.
        If JeIspisaoZK = False Then
            If RedakRacun.Item("ZK").ToString.Length > 0 Then
                NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
                IzvozFakturaPrviStupac = 0

                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                NovaCelija.SetCellValue("ZKI = " & RedakRacun.Item("ZK").ToString)

                JeIspisaoZK = True

                If ZadnjaVidljivaKolona > 1 Then
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac + 1)
                    NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                    NovaCelija.CellStyle = stilCelijeFakturaFontFiskal
                    _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, 1))
                End If
            End If
        End If

        ' The cursor advances again whether or not a ZKI row was written, which leaves one empty
        ' row when there is no ZKI line.
        IzvozFakturaRedniBroj += 1

        ' The amount in words is KuneString of Ukupno for the base currency found for the invoice
        ' date. It follows the "slovima : " prefix across the full width, and one empty row comes
        ' after it.
        If bPredlozakFaktura.FakturaIspisSlovima = True Then
            IzvozFakturaPrviStupac = 0
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
            NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
            NovaCelija.CellStyle = stilCelijeFakturaFontMBezBorder
            NovaCelija.SetCellValue("slovima : " & KuneString(CDec(RedakRacun.Item("Ukupno")), IDValute))
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, ZadnjiStupac - 1))
            IzvozFakturaRedniBroj += 2
        End If

        If bPredlozakFaktura.IspisRekapitulacijaPoreza = True Then

            ' Tax rows are filtered by the same invoice ID as the items. With no match, neither
            ' the heading row nor any tax row is written.
            Dim _TablicaPorezi_Filter() As DataRow = _TablicaPorezi.Select("IDFakture = " & RedakRacun.Item("ID").ToString)

            If _TablicaPorezi_Filter.Length > 0 Then
                ' The recap table takes three columns starting at ZadnjaVidljivaKolona - 1: tax
                ' name, base and tax amount. With ZadnjaVidljivaKolona 1 it fills columns 0-2, and
                ' with 3 it fills columns 2-4.
                IzvozFakturaPrviStupac = ZadnjaVidljivaKolona - 1
                NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.CellStyle = stilCelijeFakturaFontMKolone
                NovaCelija.SetCellValue("Porez")
                IzvozFakturaPrviStupac = IzvozFakturaPrviStupac + 1
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.CellStyle = stilCelijeFakturaFontMKolone
                NovaCelija.SetCellValue("Osnovica")
                IzvozFakturaPrviStupac = IzvozFakturaPrviStupac + 1
                NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                NovaCelija.CellStyle = stilCelijeFakturaFontMKolone
                NovaCelija.SetCellValue("Iznos")
                IzvozFakturaRedniBroj += 1

                For Each Porez As DataRow In _TablicaPorezi_Filter

                    IzvozFakturaPrviStupac = ZadnjaVidljivaKolona - 1
                    NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.CellStyle = stilCelijeFakturaFontM
                    NovaCelija.SetCellValue(Porez.Item("Naziv").ToString)
                    IzvozFakturaPrviStupac = IzvozFakturaPrviStupac + 1
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                    NovaCelija.SetCellValue(CType(CType(Porez.Item("Osnovica"), Decimal), Double))
                    IzvozFakturaPrviStupac = IzvozFakturaPrviStupac + 1
                    NovaCelija = NoviRow.CreateCell(IzvozFakturaPrviStupac)
                    NovaCelija.CellStyle = stilCelijeFakturaFontMDesno
                    NovaCelija.SetCellValue(CType(CType(Porez.Item("Porez"), Decimal), Double))
                    IzvozFakturaRedniBroj += 1

                Next

            End If
        End If

        ' The trailing template text is expanded the same way as the text before the items, and
        ' fills one row merged across the full width.
        If bPredlozakFaktura.RacunTXTDodatni.Length > 0 Then
            NoviRow = RadniList.CreateRow(IzvozFakturaRedniBroj)
            NovaCelija = NoviRow.CreateCell(0)
            Dim Pomocna As String = kGlavna.DokumentDajKomentar(bPredlozakFaktura.RacunTXTDodatni, RedakRacun, FiskalniBroj, Class1.ArtikalDodatnoParent.Racun)
            NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
            NovaCelija.SetCellValue(Pomocna)
            If bPredlozakFaktura.IspisRekapitulacijaPoreza = True Then
                If ZadnjaVidljivaKolona > 0 Then
                    NovaCelija.CellStyle = stilCelijeFakturaFontMBezBorder
                    ' These are the same three columns as the tax recap. GetCell returns the cell
                    ' when it exists, If creates it otherwise, and each cell gets the bordered
                    ' style. With ZadnjaVidljivaKolona 1 the loop covers column 0, the text cell
                    ' itself, so its borderless style is replaced by stilCelijeFakturaFontM.
                    For I = ZadnjaVidljivaKolona - 1 To ZadnjaVidljivaKolona + 1 ' SE MERŽA
                        NovaCelija = If(NoviRow.GetCell(I), NoviRow.CreateCell(I))
                        NovaCelija.SetCellType(NPOI.SS.UserModel.CellType.String)
                        NovaCelija.CellStyle = stilCelijeFakturaFontM
                    Next
                Else
                    NovaCelija.CellStyle = stilCelijeFakturaFontM
                End If
            Else
                NovaCelija.CellStyle = stilCelijeFakturaFontMBezBorder
            End If
            _RangeAddresses.Add(New NPOI.SS.Util.CellRangeAddress(IzvozFakturaRedniBroj, IzvozFakturaRedniBroj, 0, ZadnjiStupac - 1))
            IzvozFakturaRedniBroj += 1
        End If

        ' Merges are added only after every cell is written. Each call has its own Try, so an
        ' exception NPOI raises for one region is discarded, that region stays unmerged, and the
        ' remaining regions are still added.
        For I = 0 To _RangeAddresses.Count - 1
            Try
                RadniList.AddMergedRegion(_RangeAddresses(I))
            Catch ex As Exception

            End Try
        Next
        IzvozFakturaPrviStupac = 0

        ' The sheet is already part of RadnaKnjiga, so the caller needs the return value only to
        ' work further on this sheet.
        Return RadniList

    End Function


End Class
