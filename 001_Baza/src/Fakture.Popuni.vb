Option Compare Text

Imports System.Data.SQLite

Partial Public Class Fakture

    ''' <summary>
    ''' Looks up the invoices that have at least one goods line matching strArtikli or at least one
    ''' service line matching strUsluge. It then turns them into a DataTable filter expression that
    ''' also restricts by the m_DatumOd..m_DatumDo range and, optionally, by m_Partner. The
    ''' expression is stored in m_StringFilter and returned. Both arguments are raw SQL conditions
    ''' over the FakturaArtikli/Fakture join. When both are empty, nothing is queried,
    ''' m_StringFilter is left unchanged and an empty string is returned.
    ''' </summary>
    Public Function PopuniFilter(ByVal strArtikli As String, ByVal strUsluge As String) As String

        ' Starts False, so the first ID found is written without the " OR " prefix that every
        ' later ID gets.
        Dim prviZapis As Boolean
        Dim strFilter As String = String.Empty

        ' Nothing is treated as an empty condition, so the Length checks below cannot throw.
        If strArtikli Is Nothing Then strArtikli = String.Empty
        If strUsluge Is Nothing Then strUsluge = String.Empty

        If strArtikli.Length > 0 Or strUsluge.Length > 0 Then

            Dim strFilterFakture As String = String.Empty

            Using lokalnaBaza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    lokalnaBaza.Open()
                    Dim strSQL As String = String.Empty
                    If strArtikli.Length > 0 Then
                        ' The caller's condition is appended verbatim after "artikal = 1 AND", so
                        ' it must be a complete SQLite expression over the joined columns; artikal
                        ' = 1 limits the match to goods lines.
                        strSQL &= "SELECT Fakture.ID FROM FakturaArtikli LEFT JOIN Fakture ON FakturaArtikli.IDFaktura = Fakture.ID WHERE artikal = 1 AND " & strArtikli
                    End If
                    ' UNION also removes duplicates, so an invoice that matches on both a goods
                    ' line and a service line yields its ID only once.
                    If strArtikli.Length > 0 And strUsluge.Length > 0 Then strSQL &= " UNION "
                    If strUsluge.Length > 0 Then
                        strSQL &= "SELECT Fakture.ID FROM FakturaArtikli LEFT JOIN Fakture ON FakturaArtikli.IDFaktura = Fakture.ID WHERE artikal = 0 AND " & strUsluge
                    End If
                    ' The replacements also touch any "Fakture" or "FakturaArtikli" inside the
                    ' caller's conditions. "FakturaArtikli" does not contain "Fakture", so neither
                    ' replacement interferes with the other.
                    If _Sustav = 1 Then
                        strSQL = strSQL.Replace("Fakture", "FaktureMalo")
                        strSQL = strSQL.Replace("FakturaArtikli", "FakturaArtikliMalo")
                    End If
                    ' CloseConnection closes lokalnaBaza as soon as the reader is closed on the
                    ' next lines.
                    Dim FilterFakture As SQLiteDataReader = New SQLite.SQLiteCommand(strSQL, lokalnaBaza).ExecuteReader(CommandBehavior.CloseConnection)
                    While FilterFakture.Read
                        If prviZapis = False Then
                            ' IDs 4 and 9 build "ID = 4 OR ID = 9".
                            strFilterFakture = "ID = " & FilterFakture.Item(0).ToString
                            prviZapis = True
                        Else
                            strFilterFakture &= " OR ID = " & FilterFakture.Item(0).ToString
                        End If
                    End While
                    FilterFakture.Close()
                    FilterFakture = Nothing
                Catch ex As Exception
                    ' The error is only shown and not rethrown, so execution continues with
                    ' whatever IDs were collected before the failure, possibly none.
                    MsgBox(ex.Message)
                Finally
                    lokalnaBaza.Close()
                End Try
            End Using

            ' Both date bounds come from the class fields m_DatumOd and m_DatumDo, not from the
            ' arguments. Vratidatum turns them into literals usable in the filter expression.
            strFilter = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND " & "Datum <= " & Vratidatum(m_DatumDo, True, True)

            ' A partner value of -1 means no partner restriction.
            If m_Partner > -1 Then
                strFilter = strFilter & " AND Partner = " & m_Partner.ToString
            End If

            ' The parentheses are needed. Without them, "Datum ... AND ID = 4 OR ID = 9" would let
            ' invoice 9 through regardless of date or partner.
            If strFilterFakture.Length > 0 Then
                strFilter = strFilter & " AND (" & strFilterFakture & ")"
            Else
                ' When nothing matched, this clause keeps the item criterion in force. The filter
                ' then shows no invoices instead of every invoice in the date range.
                strFilter = strFilter & " AND ID = -1"
            End If

            ' m_StringFilter is assigned before Tabla_RowChanged runs, so anything that method
            ' reads sees the new filter.
            m_StringFilter = strFilter

            Tabla_RowChanged()

        End If

        Return strFilter

    End Function

    ''' <summary>
    ''' Removes the cached row for one invoice from Tablica. It returns True only when exactly one
    ''' row has that ID. With zero or several matches, or on an exception, the result stays at the
    ''' default False and the table is unchanged. NotifyPropertyChanged("Tablica") is raised in
    ''' every case through Finally.
    ''' </summary>
    Public Function MrezaBrisiFakturu(ByVal _id_faktura As Integer) As Boolean
        Try
            ' The length check ensures that only a unique match is removed. The Select is then
            ' repeated to fetch that row.
            If Tablica.Select("ID = " & _id_faktura.ToString).Length = 1 Then
                Dim Red As DataRow = Tablica.Select("ID = " & _id_faktura.ToString)(0)
                Tablica.Rows.Remove(Red)
                MrezaBrisiFakturu = True

            End If
        Catch ex As Exception
            ' Exit Function inside Catch still runs the Finally block, so the notification is sent
            ' even on failure.
            Exit Function
        Finally
            NotifyPropertyChanged("Tablica")
        End Try
    End Function

    ''' <summary>
    ''' Loads invoices into Tablica in one of three modes. With no arguments, it clears the table
    ''' and reloads every invoice dated between _StariDatumOd and _StariDatumDo. With _id_racun, it
    ''' refreshes or adds that single invoice. With StrIDPopuniFilter, it refreshes or adds every
    ''' invoice in that ID list. It returns the last row written, or Nothing when the query returns
    ''' no rows.
    ''' </summary>
    Public Function Popuni(Optional ByVal _id_racun As Integer = -1, Optional StrIDPopuniFilter As String = "") As DataRow

        Dim novired As DataRow = Nothing

        Using lokalnaBaza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)

            ' The bounds span the whole first and last days, from 00:00:00 to 23:59:59, whatever
            ' time of day the stored dates carry.
            Dim datumod As New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
            Dim datumdo As New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)

            ' Only the full-reload mode clears the table and raises _Popunjavam. The other modes
            ' update rows in place.
            If _id_racun = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                _Popunjavam = True
                m_Tablica.Rows.Clear()
            End If

            ' This literal becomes the SQL fallback for a missing currency code. An empty
            ' OznakaValuta is later replaced by the base-currency code.
            Dim defValuta As String = ""

            lokalnaBaza.Open()

            Dim strSQL As String

            ' The CTEs reduce each related table to one row per invoice. RUC sums (price ×
            ' quantity − Skonto) − purchase price × quantity over the invoice lines. The
            ' attachment, delivery-note and payment CTEs supply a count or total. The e-invoice,
            ' instalment and periodic CTEs keep only the highest-ID row through ROW_NUMBER with rn
            ' = 1. The periodic ID is negated, so the shared column reads 7 for instalment 7, and
            ' −12 for an invoice with no instalment but periodic run 12. Status codes not listed
            ' in the CASE give NULL.
            strSQL = "WITH ArtikliCTE AS (
                                                SELECT IDFaktura,
                                                        ifnull(SUM( ( (Cijena * Kolicina) - Skonto) - (ifnull(CijenaNabava, 0) * Kolicina) ), 0) AS RUC
                                                    FROM FakturaArtikli
                                                    GROUP BY IDFaktura
                                            ),
                                            PrivitciCTE AS (
                                                SELECT IDFaktura,
                                                        COUNT( * ) AS RowCount
                                                    FROM FakturePrivitci
                                                    GROUP BY IDFaktura
                                            ),
                                            OtpremniceCTE AS (
                                                SELECT IDFaktura,
                                                        COUNT( * ) AS RowCount
                                                    FROM FakturaDostavnice
                                                    GROUP BY IDFaktura
                                            ),
                                            ERacuniCTE AS (
                                                SELECT IDDokument AS IDFaktura,
                                                        ElectronicID,
                                                        StatusDokumenta,
                                                        ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                                    FROM ERacuni
                                                    WHERE ERacuni.VrstaDokumenta = 1
                                            ),
                                            RateCTE AS (
                                                SELECT IDDokument AS IDFaktura,
                                                        ID AS RateID,
                                                        ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                                    FROM Rate
                                                    WHERE Rate.VrstaDokumenta = 1
                                            ),
                                            PeriodicniCTE AS (
                                                SELECT IDDokument AS IDFaktura,
                                                        0 - ID AS PeriodicniID,
                                                        ROW_NUMBER() OVER (PARTITION BY IDDokument ORDER BY ID DESC) AS rn
                                                    FROM PeriodicniIzvrseno
                                                    WHERE PeriodicniIzvrseno.VrstaDokumenta = 1
                                            ),
                                            PlacanjeCTE AS (
                                                SELECT IDFakture AS IDFaktura,
                                                        SUM(Iznos) AS Placeno
                                                    FROM FakturePlacanje
                                                    GROUP BY IDFakture
                                            )
                                            SELECT Fakture.ID,
                                                    Fakture.Broj,
                                                    Fakture.Datum,
                                                    Fakture.Partner,
                                                    Fakture.Iznos + Fakture.Rabat,
                                                    Fakture.Rabat,
                                                    Fakture.Skonto,
                                                    Fakture.Ukupno,
                                                    Fakture.Porez,
                                                    Fakture.Sveukupno,
                                                    Fakture.storno,
                                                    Fakture.Broj,
                                                    Fakture.Placeno,
                                                    Fakture.PlacenoDatum,
                                                    Fakture.Odgoda,
                                                    Fakture.BrojDodatno,
                                                    IFNULL(OtpremniceCTE.RowCount ,0),
                                                    Fakture.Komentar,
                                                    ifnull(RateCTE.RateID, PeriodicniCTE.PeriodicniID),
                                                    ifnull( Fakture.IDValuta, -1) AS IDValuta,
                                                    FiskalizacijaRacuni.ID AS IDFiskal,
                                                    FiskalizacijaRacuni.JIR AS JIR,
                                                    PlacanjeCTE.Placeno,
                                                    Fakture.IDOperater,
                                                    Fakture.Izradio,
                                                    Fakture.Model,
                                                    Fakture.PozivBroj,
                                                    Fakture.Prolazna,
                                                    Fakture.IDNacPlac,
                                                    Fakture.StornoREF,
                                                    Fakture.DatumOtpreme,
                                                    PrivitciCTE.RowCount,
                                                    Fakture.MailCheck,
                                                    Fakture.Jedinica,
                                                    Fakture.Tecaj,
                                                    ifnull(Valute.Oznaka, '" & defValuta & "') AS OznakaValuta,
                                                    ERacuniCTE.ElectronicID,
                                                    CASE ERacuniCTE.StatusDokumenta WHEN 10 THEN 'U pripremi' WHEN 30 THEN 'Poslan' WHEN 40 THEN 'Dostavljen' WHEN 45 THEN 'Ispisan' WHEN 50 THEN 'Neuspjelo slanje' WHEN 60 THEN 'Storniran' END,
                                                    OtpremniceCTE.RowCount AS CountDostavnice,
                                                    IFNULL(ArtikliCTE.RUC, 0) as RUC,
                                                    Fakture.IspisJezik
                                                FROM Fakture
                                                    LEFT OUTER JOIN
                                                    Valute ON Fakture.IDValuta = Valute.ID
                                                    LEFT OUTER JOIN
                                                    FiskalizacijaRacuni ON Fakture.ID = FiskalizacijaRacuni.IDRacun AND 
                                                                            FiskalizacijaRacuni.VrstaRacun = " & _Sustav.ToString & "
                                                    LEFT JOIN
                                                    ArtikliCTE ON Fakture.ID = ArtikliCTE.IDFaktura
                                                    LEFT JOIN
                                                    PrivitciCTE ON Fakture.ID = PrivitciCTE.IDFaktura
                                                    LEFT JOIN
                                                    OtpremniceCTE ON Fakture.ID = OtpremniceCTE.IDFaktura
                                                    LEFT JOIN
                                                    ERacuniCTE ON Fakture.ID = ERacuniCTE.IDFaktura AND ERacuniCTE.rn = 1
                                                    LEFT JOIN
                                                    RateCTE ON Fakture.ID = RateCTE.IDFaktura AND RateCTE.rn = 1
                                                    LEFT JOIN
                                                    PeriodicniCTE ON Fakture.ID = PeriodicniCTE.IDFaktura AND PeriodicniCTE.rn = 1
                                                    LEFT JOIN
                                                    PlacanjeCTE ON Fakture.ID = PlacanjeCTE.IDFaktura "

            ' A single ID takes priority over the ID list. The list is appended raw after IN, so
            ' it must carry its own parentheses, for example "(3,8,15)".
            If _id_racun > -1 Then
                strSQL &= " WHERE  Fakture.ID = " & _id_racun.ToString
            ElseIf StrIDPopuniFilter.Length > 0 Then
                strSQL &= " WHERE Fakture.ID IN " & StrIDPopuniFilter
            Else
                strSQL &= " WHERE Fakture.Datum >= @DatumOd AND Fakture.Datum <= @DatumDo "
            End If

            ' Date order also fixes which row is returned in the list mode, namely the
            ' latest-dated one.
            strSQL &= " ORDER BY Fakture.Datum"

            ' Each search string starts with a space, so only table names preceded by a space are
            ' renamed. "FROM Fakture" and "ON Fakture.ID" change, while identifiers such as
            ' IDFaktura or StornoREF are untouched. The retail system also switches the e-invoice,
            ' instalment and periodic lookups to VrstaDokumenta 2.
            If _Sustav = 1 Then
                strSQL = strSQL.Replace(" Fakture", " FaktureMalo")
                strSQL = strSQL.Replace(" Dostavnice", " DostavniceMalo")
                strSQL = strSQL.Replace(" FakturePlacanje", " FaktureMaloPlacanje")
                strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                strSQL = strSQL.Replace(" FakturaDostavnice", " FakturaMaloDostavnice")
                strSQL = strSQL.Replace(" FakturePrivitci", " FaktureMaloPrivitci")
                strSQL = strSQL.Replace(" ERacuni.VrstaDokumenta = 1", " ERacuni.VrstaDokumenta = 2")
                strSQL = strSQL.Replace(" Rate.VrstaDokumenta = 1", " Rate.VrstaDokumenta = 2")
                strSQL = strSQL.Replace(" PeriodicniIzvrseno.VrstaDokumenta = 1", " PeriodicniIzvrseno.VrstaDokumenta = 2")
            End If

            Dim command As New SQLiteCommand(strSQL, lokalnaBaza)
            ' The date parameters are bound whenever no single ID is given. They are consumed by
            ' the date WHERE clause of the full reload.
            If _id_racun = -1 Then
                command.Parameters.AddWithValue("@DatumOd", datumod)
                command.Parameters.AddWithValue("@DatumDo", datumdo)
            End If

            Dim RacunFakture As SQLiteDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
            Dim nadiredposotojece As Boolean

            While RacunFakture.Read

                Dim i As Integer
                Dim j As Integer

                ' After a full reload has cleared the table, every row is new. In the other modes
                ' an existing row with the same ID is edited inside BeginEdit/EndEdit rather than
                ' duplicated.
                If _id_racun = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                    novired = Tablica.NewRow
                Else
                    If m_Tablica.Select("ID = " & RacunFakture.Item(0).ToString).Length = 1 Then
                        nadiredposotojece = True
                        novired = Tablica.Select("ID = " & RacunFakture.Item(0).ToString)(0)
                        novired.BeginEdit()
                    Else
                        nadiredposotojece = False
                        novired = Tablica.NewRow
                    End If
                End If

                ' Values are copied by position, so the SELECT column order must match Tablica's
                ' column order. FieldCount − 4 as the last index skips the final three fields,
                ' CountDostavnice, RUC and IspisJezik, which are assigned by name below.
                For i = 0 To RacunFakture.FieldCount - 4
                    ' Column 1 holds the displayed invoice number instead of the raw Broj. "00#"
                    ' pads to at least three digits, so Broj 7 gives "007" and Broj 1234 stays
                    ' "1234". Any other NumeriranjeRacuna value leaves column 1 unassigned.
                    If i = 1 Then
                        'broj fakture
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                ' Broj 7 gives "007/" followed by the four-digit year.
                                novired(i) = Format(RacunFakture.Item("Broj"), "00#") & "/" & Format(RacunFakture.Item("Datum"), "yyyy")
                            Case 1
                                ' Broj 5 dated in March gives the year, a hyphen, then "03005".
                                novired(i) = Format(RacunFakture.Item("Datum"), "yyyy") & "-" & Format(RacunFakture.Item("Datum"), "MM") & Format(RacunFakture.Item("Broj"), "00#")
                            Case 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim strTemp As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    ' Each placeholder sits in its own angle brackets, so
                                    ' replacing <G> cannot alter <GG>. The "%" prefix lets a
                                    ' single-letter custom format be used on its own.
                                    strTemp = strTemp.Replace("<G>", Format(RacunFakture.Item("Datum"), "%y"))
                                    strTemp = strTemp.Replace("<GG>", Format(RacunFakture.Item("Datum"), "yy"))
                                    strTemp = strTemp.Replace("<GGG>", Format(RacunFakture.Item("Datum"), "yyy"))
                                    strTemp = strTemp.Replace("<GGGG>", Format(RacunFakture.Item("Datum"), "yyyy"))
                                    strTemp = strTemp.Replace("<M>", Format(RacunFakture.Item("Datum"), "%M"))
                                    strTemp = strTemp.Replace("<MM>", Format(RacunFakture.Item("Datum"), "MM"))
                                    strTemp = strTemp.Replace("<MMM>", Format(RacunFakture.Item("Datum"), "MMM"))
                                    strTemp = strTemp.Replace("<MMMM>", Format(RacunFakture.Item("Datum"), "MMMM"))
                                    strTemp = strTemp.Replace("<D>", Format(RacunFakture.Item("Datum"), "%d"))
                                    strTemp = strTemp.Replace("<DD>", Format(RacunFakture.Item("Datum"), "dd"))
                                    strTemp = strTemp.Replace("<DDD>", Format(RacunFakture.Item("Datum"), "ddd"))
                                    strTemp = strTemp.Replace("<DDDD>", Format(RacunFakture.Item("Datum"), "dddd"))
                                    ' <B> inserts the number unpadded.
                                    strTemp = strTemp.Replace("<B>", RacunFakture.Item("Broj").ToString)
                                    ' On pass n the token has n+1 B's and the format has n zeros
                                    ' plus "#", giving at least n+1 digits. For example, <BBB>
                                    ' with Broj 7 gives "007". The loop bound is taken once, from
                                    ' the length after the earlier replacements.
                                    For n = 1 To (strTemp.Length - 1)
                                        Dim strBrojFind As String = "<"
                                        For j = 0 To n
                                            strBrojFind &= "B"
                                        Next
                                        strBrojFind &= ">"
                                        Dim strBrojFormat As String = String.Empty
                                        For j = 0 To (n - 1)
                                            strBrojFormat &= "0"
                                        Next
                                        strBrojFormat &= "#"
                                        strTemp = strTemp.Replace(strBrojFind, Format(RacunFakture.Item("Broj"), strBrojFormat))
                                    Next
                                    ' When BrojDodatno is NULL, the <DODATNO> placeholder stays in
                                    ' the text literally.
                                    If Not IsDBNull(RacunFakture.Item("BrojDodatno")) Then strTemp = strTemp.Replace("<DODATNO>", RacunFakture.Item("BrojDodatno").ToString)
                                    novired(i) = strTemp

                                Else
                                    ' An empty template falls back to the same layout as numbering
                                    ' mode 0.
                                    novired(i) = Format(RacunFakture.Item("Broj"), "00#") & "/" & Format(RacunFakture.Item("Datum"), "yyyy")
                                End If
                        End Select
                    Else
                        ' NULL values are stored as DBNull.
                        novired(i) = RacunFakture.Item(i)
                    End If

                Next

                ' CountDostavnice reads as an empty string when the invoice has no delivery notes.
                ' In that case Dostavnice is left as copied.
                If RacunFakture.Item("CountDostavnice").ToString.Length > 0 Then
                    If novired("Dostavnice").ToString.Length > 0 Then
                        ' A Dostavnice value of 0 is raised to 2 only when delivery notes actually
                        ' exist.
                        If CInt(novired("Dostavnice")) = 0 And CInt(RacunFakture.Item("CountDostavnice")) > 0 Then
                            novired("Dostavnice") = 2
                        End If
                    End If
                End If
                novired("RUC") = RacunFakture.Item("RUC")
                novired("IspisJezik") = RacunFakture.Item("IspisJezik")
                ' A NULL or empty MailCheck gives 0; any other text gives 1.
                If novired("MailCheck").ToString.Length = 0 Then novired("MailCheckBOOL") = 0 Else novired("MailCheckBOOL") = 1

                If novired("OznakaValuta").ToString.Length = 0 Then novired("OznakaValuta") = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(novired("Datum")))

                ' The base currency is looked up as of the invoice date, so the comparison below
                ' follows the currency in force on that day.
                Dim decIdValuta As Integer = CInt(kGlavna.DajParametarOsnovneValute("Id", CDate(novired("Datum"))))

                ' Ino is reset on every pass, because a reused row could still hold 1 from an
                ' earlier load.
                novired("Ino") = 0
                ' The −1 from ifnull(IDValuta, −1) marks an invoice without a currency, which is
                ' treated as base currency.
                If novired("IDValute").ToString = "-1" Then novired("IDValute") = decIdValuta

                ' And binds tighter than Or. The row is foreign when a non-zero print language
                ' differs from the base language, or when the currency differs from the base
                ' currency. Language 0 with a foreign currency still gives Ino = 1.
                If novired("IspisJezik").ToString <> "0" And CInt(novired("IspisJezik")) <> bTrenutniJezik.DajIDJezikOsnovni Or CInt(novired("IDValute")) <> decIdValuta Then
                    novired("Ino") = 1
                End If

                ' The due date is the invoice date plus Odgoda days, for example 30 days after the
                ' invoice date.
                novired("DatumValute") = CDate(novired("Datum")).AddDays(CInt(novired("Odgoda")))

                ' Amounts are converted with the rate per unit, Tecaj / Jedinica. With Tecaj 750
                ' and Jedinica 100 the rate is 7.5, so Iznos 750 becomes 100 when dividing and
                ' 5625 when multiplying. A zero Tecaj makes the division branch throw.
                If novired("IDValute").ToString.Length > 0 AndAlso novired("IDValute").ToString <> decIdValuta.ToString Then
                    ' The result decides, for every amount below, whether to divide or multiply by
                    ' the per-unit rate.
                    Dim blnManjaOdOsnove As Boolean = kGlavna.ValutaJeManjaOdOSnovne(CInt(novired("IDValute")))
                    If Not blnManjaOdOsnove Then
                        novired("IznosValuta") = CDec(novired("Iznos")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    Else
                        novired("IznosValuta") = CDec(novired("Iznos")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    End If
                    If Not blnManjaOdOsnove Then
                        novired("RabatValuta") = CDec(novired("Rabat")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    Else
                        novired("RabatValuta") = CDec(novired("Rabat")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    End If
                    If Not blnManjaOdOsnove Then
                        novired("PopustValuta") = CDec(novired("Popust")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    Else
                        novired("PopustValuta") = CDec(novired("Popust")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    End If
                    If Not blnManjaOdOsnove Then
                        novired("UkupnoValuta") = CDec(novired("Ukupno")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    Else
                        novired("UkupnoValuta") = CDec(novired("Ukupno")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    End If
                    If Not blnManjaOdOsnove Then
                        novired("PorezValuta") = CDec(novired("Porez")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    Else
                        novired("PorezValuta") = CDec(novired("Porez")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    End If
                    If Not blnManjaOdOsnove Then
                        novired("SveukupnoValuta") = CDec(novired("Sveukupno")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    Else
                        novired("SveukupnoValuta") = CDec(novired("Sveukupno")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    End If
                    ' The amount paid is converted only when present; otherwise PlacenoIznosValuta
                    ' is not assigned here.
                    If novired("PlacenoIznos").ToString.Length > 0 Then
                        If Not blnManjaOdOsnove Then
                            novired("PlacenoIznosValuta") = CDec(novired("PlacenoIznos")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                        Else
                            novired("PlacenoIznosValuta") = CDec(novired("PlacenoIznos")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                        End If

                    End If
                    If Not blnManjaOdOsnove Then
                        novired("RUCValuta") = CDec(novired("RUC")) / (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    Else
                        novired("RUCValuta") = CDec(novired("RUC")) * (CDec(novired("Tecaj")) / CDec(novired("Jedinica")))
                    End If

                Else
                    ' For base-currency invoices the currency columns simply mirror the base
                    ' amounts, NULLs included.
                    novired("IznosValuta") = novired("Iznos")
                    novired("RabatValuta") = novired("Rabat")
                    novired("PopustValuta") = novired("Popust")
                    novired("UkupnoValuta") = novired("Ukupno")
                    novired("PorezValuta") = novired("Porez")
                    novired("SveukupnoValuta") = novired("Sveukupno")
                    novired("PlacenoIznosValuta") = novired("PlacenoIznos")
                    novired("RUCValuta") = novired("RUC")
                End If

                ' Rows reused through BeginEdit are committed with EndEdit. The flag is cleared,
                ' so the next record starts from a fresh lookup.
                If _id_racun = -1 AndAlso StrIDPopuniFilter.Length = 0 Then
                    Tablica.Rows.Add(novired)
                Else
                    If nadiredposotojece Then
                        novired.EndEdit()
                        nadiredposotojece = False
                    Else
                        Tablica.Rows.Add(novired)
                    End If
                End If

            End While
            RacunFakture.Close()
            RacunFakture = Nothing
            lokalnaBaza.Close()

            ' Cleared in every mode, although only the full reload sets it.
            _Popunjavam = False

            Tabla_RowChanged()

        End Using
        ' The value of novired after the loop is the last row processed, which is the invoice
        ' itself in single-ID mode.
        Return novired
    End Function

#Region "Properties"

#End Region

End Class
