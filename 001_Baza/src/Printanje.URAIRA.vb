' Fills in-memory DataTables with year-long invoice listings read from the local SQLite database.
' One pass lists incoming supplier invoices with base and tax sums per rate. Another lists
' outgoing invoices with their tax breakdown and, optionally, credit notes. IRA and IRAAvansi copy
' their arguments into class fields, rebuild the table schemas through InicijalizirajIRA and then
' call a fill routine that reads those fields, so the fields must be set before filling. Only the
' year of the start date selects records. SQL is assembled as text and adjusted by string
' replacement, and any exception is shown in a message box and swallowed, leaving the tables
' partly filled.
Option Compare Text

Imports System.Data.SQLite
Imports Tipovi.Partner

Partial Public Class Printanje
    Implements IDisposable

    ''' <summary>
    ''' Builds the supplier-invoice listing in mTablica: one row per non-cancelled invoice in the
    ''' start date's year, with the partner label composed in code and the remaining query columns
    ''' copied by position.
    ''' </summary>
    Private Function PopuniURA() As Byte
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                ' Existing rows are cleared rather than the tables rebuilt, so mTablica must
                ' already hold a suitable schema; if it is Nothing, NewRow below throws and the
                ' error ends up in the message box.
                If Not mTablica Is Nothing Then mTablica.Rows.Clear()

                If Not mTablicaArtikli Is Nothing Then mTablicaArtikli.Rows.Clear()
                If Not mTablicaArtikli1 Is Nothing Then mTablicaArtikli1.Rows.Clear()

                veza.Open()

                Dim naredba As New SQLiteCommand(String.Empty, veza)
                Dim citac As SQLiteDataReader = Nothing
                Dim red As DataRow = Nothing
                Dim redPorez As DataRow
                With naredba.Parameters
                    .Clear()
                    ' Only @DatumOd is bound and _datumDo plays no part here, so the range is the
                    ' whole calendar year of the start date, compared via strftime('%Y').
                    .AddWithValue("@DatumOd", _DatumOd)

                End With

                Dim StrSQL As String

                ' Each correlated subquery sums one tax rate for the current invoice. A rate with
                ' no lines yields NULL rather than 0, and that NULL is copied into the row as
                ' DBNull. Rates other than 0, 10, 22, 23 and 25 land in no per-rate column.
                StrSQL = "SELECT DobavljacBroj, Datum, Naziv, Mjesto, MB, OIB, " _
                        & "(SELECT SUM(NabCijena * Kolicina) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 0) AS OSNOVICA_0, " _
                        & "(SELECT SUM(NabCijena * Kolicina) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 10) AS OSNOVICA_10," _
                        & "(SELECT SUM(NabCijena * Kolicina) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 22) AS OSNOVICA_22," _
                        & "(SELECT SUM(NabCijena * Kolicina) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 23) AS OSNOVICA_23," _
                        & "(SELECT SUM(NabCijena * Kolicina) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 25) AS OSNOVICA_25, " _
                    & "Sveukupno, Porez, " _
                        & "(SELECT SUM(PorezNabava) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 10) AS POREZ_10," _
                        & "(SELECT SUM(PorezNabava) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 22) AS POREZ_22," _
                        & "(SELECT SUM(PorezNabava) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 23) AS POREZ_23," _
                        & "(SELECT SUM(PorezNabava) FROM UFaktureArtikli WHERE IDUFaktura = UFakture.ID AND PorezStopaNabava = 25) AS POREZ_25, Placeno " _
                    & "FROM UFakture LEFT OUTER JOIN Partneri ON UFakture.Partner = Partneri.ID " _
                    & "WHERE storno = 0 AND strftime('%Y',Datum) = strftime('%Y',@DatumOd) " _
                    & "ORDER BY Datum, Broj"

                naredba.CommandText = StrSQL

                ' CloseConnection closes the connection when the reader is closed, and the Finally
                ' block closes it again on every path.
                citac = naredba.ExecuteReader(CommandBehavior.CloseConnection)


                Dim strIme As String
                Do While citac.Read()
                    red = mTablica.NewRow()
                    ' A missing supplier document number is shown as three dashes, so the column
                    ' is never empty.
                    If citac.IsDBNull(0) Then
                        red.Item("Broj") = "---"
                    Else
                        red.Item("Broj") = citac(0)
                    End If

                    red.Item("Datum") = citac(1)

                    ' The partner label is the name, followed by ", " and the place only when the
                    ' place is present and non-empty. For example, name "A" with place "B" gives
                    ' "A, B", and with no place just "A". No partner at all gives an empty string.
                    If Not citac.IsDBNull(2) Then
                        strIme = citac.GetString(2)

                        If Not citac.IsDBNull(3) Then
                            If citac(3).ToString.Length > 0 Then
                                strIme = strIme & ", " & citac.GetString(3)
                            End If
                        End If

                        red.Item("Partner") = strIme
                    Else
                        red.Item("Partner") = String.Empty
                    End If

                    ' Query column 4 onward (MB, OIB, the base sums, totals, tax sums and Placeno)
                    ' is written one position lower, so MB lands at table index 3. mTablica needs
                    ' its columns in exactly that order and at least FieldCount - 1 of them, or
                    ' the assignment throws.
                    For index As Integer = 4 To citac.FieldCount - 1
                        red.Item(index - 1) = citac(index)
                    Next

                    mTablica.Rows.Add(red)
                Loop
                citac.Close()
                citac = Nothing


            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                veza.Close()
            End Try

        End Using
    End Function
    ''' <summary>
    ''' Public entry for the outgoing-invoice listing: it stores the filter options in class fields,
    ''' recreates the three tables and fills them. The partner filter must be a non-null SQL list
    ''' text that includes its own parentheses, such as "(3,8)", because it is appended directly
    ''' after IN.
    ''' </summary>
    Public Function IRA(DatumOd As Date, datumDo As Date, SviZapisi As Boolean, Fifo As Boolean, _KnjiznaOdobrenja As Boolean, _DatumIzrade As Byte, _FilterPartneri As String) As Byte
        _StrPartneriDugujeFilter = _FilterPartneri
        _SviZapisi = SviZapisi
        _datumDo = datumDo
        _DatumOd = DatumOd

        ' _Sustav selects the data set later. With 0 the queries keep the Fakture tables and
        ' VrstaRacun 0; with 1 they switch to FaktureMalo, VrstaRacun 1 and credit notes with
        ' Temelj 1.
        If Fifo = True Then
            _Sustav = 0
        Else
            _Sustav = 1
        End If

        m_KnjiznaOdobrenja = _KnjiznaOdobrenja
        m_DatumIzrade = _DatumIzrade
        InicijalizirajIRA()
        PopuniIRA()
    End Function

    ''' <summary>
    ''' Creates fresh DataTables on each call: the invoice list, the per-invoice tax lines and a
    ''' distinct list of the taxes used. Tables previously held in mTablica and the other two fields
    ''' are replaced, not cleared.
    ''' </summary>
    Private Function InicijalizirajIRA() As Byte
        'incijaliziranje datatable robno racuni
        mTablica = New DataTable("IRA")
        With mTablica.Columns
            .Clear()
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("Maticni", GetType(String))
            .Add("OIB", GetType(String))
            .Add("IznosUkupno", GetType(Decimal))
            .Add("ID", GetType(Integer))
            .Add("Storno", GetType(Integer))
            .Add("StornoREF", GetType(Integer))
            .Add("Komentar", GetType(String))
            ' rbr numbers rows from 1 in insertion order; PopuniIRA renumbers it by date only when
            ' credit notes are added.
            .Add("rbr", GetType(Integer))
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AllowDBNull = False
            .Item("rbr").AutoIncrementSeed = 1
        End With

        mTablicaArtikli = New DataTable("PoreziRacuni")
        ' These six columns mirror, in order, the six columns of the tax query in PopuniIRA, which
        ' copies values by index.
        With mTablicaArtikli.Columns
            .Add("IDFakture", GetType(Integer))
            .Add("IDPorez", GetType(Integer))
            .Add("Stopa", GetType(Decimal))
            .Add("Osnovica", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Datum", GetType(Date))
        End With

        mTablicaArtikli1 = New DataTable("Porezi")
        With mTablicaArtikli1.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Stopa", GetType(Decimal))
        End With
    End Function


    ''' <summary>
    ''' Reads the outgoing invoices for the year into mTablica and formats each display number. It
    ''' then loads the matching tax lines and, if requested, appends credit notes with negated
    ''' amounts and reassigns row numbers.
    ''' </summary>
    Private Function PopuniIRA() As Byte
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                If Not mTablica Is Nothing Then mTablica.Rows.Clear()

                If Not mTablicaArtikli Is Nothing Then mTablicaArtikli.Rows.Clear()
                If Not mTablicaArtikli1 Is Nothing Then mTablicaArtikli1.Rows.Clear()

                veza.Open()

                Dim naredba As New SQLiteCommand(String.Empty, veza)
                Dim citac As SQLiteDataReader = Nothing
                Dim red As DataRow = Nothing
                Dim redPorez As DataRow = Nothing
                With naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", _DatumOd)

                End With

                Dim redovi() As DataRow
                Dim StrSQL As String

                ' The fiscal subquery joins number, business unit and device into one text. When
                ' no fiscal record exists, the subquery returns NULL and the whole concatenation
                ' becomes NULL, which later reads as an empty string.
                StrSQL = "SELECT Broj, Datum, Naziv, Mjesto, MB, OIB, Sveukupno, " _
                & "Fakture.ID AS ID,Fakture.Storno AS Storno, StornoREF, " _
                            & "Broj || (SELECT '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE VrstaRacun = 0 AND IDRacun= Fakture.ID) AS FiskalniBroj, " _
                            & "BrojDodatno,Komentar " _
                        & "FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner = Partneri.ID " _
                        & "WHERE strftime('%Y',Datum) = strftime('%Y',@DatumOd) "

                If _SviZapisi = False Then
                    StrSQL += " AND Placeno > 0 "
                End If

                ' Mode 1 reports by DatumOtpreme, and any value above 1 reports by Datum plus
                ' Odgoda days. Both the year filter and the selected Datum column are rewritten by
                ' plain text replacement, so the search patterns must match the SQL text exactly,
                ' spacing included.
                If m_DatumIzrade > 0 Then
                    If m_DatumIzrade = 1 Then
                        StrSQL = StrSQL.Replace("strftime('%Y',Datum)", "strftime('%Y',DatumOtpreme)")
                        StrSQL = StrSQL.Replace(", Datum,", ", DatumOtpreme AS Datum, ")
                    Else
                        StrSQL = StrSQL.Replace("strftime('%Y',Datum)", "strftime('%Y',DATE(Datum,'+' || Odgoda || ' day'))")
                        StrSQL = StrSQL.Replace(", Datum,", ", DATE(Datum,'+' || Odgoda || ' day') AS Datum,")
                    End If
                End If

                If _StrPartneriDugujeFilter.Length > 0 Then
                    StrSQL += " AND Fakture.Partner IN" + _StrPartneriDugujeFilter
                End If


                ' The second branch adds, a second time and with a negated amount, each cancelled
                ' invoice that has a positive total and is not named in any row's StornoREF. The
                ' first branch has no storno filter, so such an invoice appears once positive and
                ' once negative. For example, cancelled invoice 15 totalling 100 yields rows of
                ' 100 and -100.
                StrSQL += " UNION " _
                    & "SELECT Broj, Datum, Naziv, Mjesto, MB, OIB, 0- Sveukupno AS Sveukupno, " _
                        & "Fakture.ID AS ID,Fakture.Storno AS Storno, StornoREF, " _
                        & "Broj || (SELECT '/' || PoslovnaJedinica || '/' || NaplatniUredjaj FROM FiskalizacijaRacuni WHERE VrstaRacun = 0 AND IDRacun= Fakture.ID) AS FiskalniBroj, " _
                        & "BrojDodatno, Komentar " _
                    & "FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner = Partneri.ID " _
                    & "WHERE storno =1 AND strftime('%Y',Datum) = strftime('%Y',@DatumOd) AND Fakture.ID NOT IN (SELECT StornoREF FROM Fakture WHERE StornoREF IS NOT NULL) " _
                    & " AND Sveukupno > 0 "


                If _SviZapisi = False Then
                    StrSQL += " AND Placeno > 0 "
                End If

                If _StrPartneriDugujeFilter.Length > 0 Then
                    StrSQL += " AND Fakture.Partner IN" + _StrPartneriDugujeFilter
                End If

                ' The same rewrite runs over the full text again but changes only the appended
                ' branch. The first branch's rewritten text no longer contains
                ' "strftime('%Y',Datum)" or ", Datum,".
                If m_DatumIzrade > 0 Then
                    If m_DatumIzrade = 1 Then
                        StrSQL = StrSQL.Replace("strftime('%Y',Datum)", "strftime('%Y',DatumOtpreme)")
                        StrSQL = StrSQL.Replace(", Datum,", ", DatumOtpreme AS Datum,")
                    Else
                        StrSQL = StrSQL.Replace("strftime('%Y',Datum)", "strftime('%Y',DATE(Datum,'+' || Odgoda || ' day'))")
                        StrSQL = StrSQL.Replace(", Datum,", ", DATE(Datum,'+' || Odgoda || ' day') AS Datum,")
                    End If
                End If

                ' Sveukupno DESC places an invoice before its negated counterpart when date and
                ' number are equal.
                If m_DatumIzrade > 0 Then
                    If m_DatumIzrade = 1 Then
                        StrSQL += " ORDER BY DatumOtpreme, Broj ASC, Sveukupno DESC "
                    Else
                        StrSQL += " ORDER BY DATE(Datum,'+' || Odgoda || ' day'), Broj ASC, Sveukupno DESC "
                    End If
                Else
                    StrSQL += " ORDER BY Datum, Broj ASC, Sveukupno DESC "
                End If

                ' The replacement renames every occurrence of Fakture to the FaktureMalo set,
                ' including qualified names such as Fakture.ID and Fakture.Partner.
                If _Sustav = 1 Then
                    StrSQL = StrSQL.Replace("Fakture", "FaktureMalo")
                    StrSQL = StrSQL.Replace("FakturaArtikli", "FakturaArtikliMalo")
                    StrSQL = StrSQL.Replace(" VrstaRacun = 0 ", " VrstaRacun = 1 ")

                End If

                ' SqlIDFakture repeats the year, payment and partner filters as an ID subquery for
                ' the tax lines. It receives the date-mode rewrite here, and the FaktureMalo
                ' rewrite only after it is embedded in the tax query below.
                Dim SqlIDFakture As String = "SELECT ID FROM Fakture  WHERE strftime('%Y',Datum) = strftime('%Y',@DatumOd) "

                If _SviZapisi = False Then
                    SqlIDFakture += " AND Placeno > 0 "
                End If

                If _StrPartneriDugujeFilter.Length > 0 Then
                    SqlIDFakture += " AND Fakture.Partner IN" + _StrPartneriDugujeFilter
                End If

                SqlIDFakture += " UNION " _
                    & "SELECT ID FROM Fakture WHERE storno =1 AND strftime('%Y',Datum) = strftime('%Y',@DatumOd) AND StornoREF IS NULL"

                If _SviZapisi = False Then
                    SqlIDFakture += " AND Placeno > 0 "
                End If

                If _StrPartneriDugujeFilter.Length > 0 Then
                    SqlIDFakture += " AND Fakture.Partner IN" + _StrPartneriDugujeFilter
                End If

                If m_DatumIzrade > 0 Then
                    If m_DatumIzrade = 1 Then
                        SqlIDFakture = SqlIDFakture.Replace("strftime('%Y',Datum)", "strftime('%Y',DatumOtpreme)")
                    Else
                        SqlIDFakture = SqlIDFakture.Replace("strftime('%Y',Datum)", "strftime('%Y',DATE(Datum,'+' || Odgoda || ' day'))")
                    End If
                End If

                naredba.CommandText = StrSQL

                citac = naredba.ExecuteReader()
                Dim strIme As String
                With citac
                    Dim Broj As String = String.Empty
                    Do While citac.Read()
                        red = mTablica.NewRow()

                        ' NumeriranjeRacuna picks the display number pattern. Mode 0 is the number
                        ' padded to three digits, a slash and the four-digit year, so number 7
                        ' gives "007/" plus the year. Mode 1 is the year, a dash, the two-digit
                        ' month and the padded number, so number 7 in March gives the year, then
                        ' "-03", then "007". Mode 2 uses the custom template.
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                Broj = Format(.Item("Broj"), "00#") + "/" + Format(CDate(.Item("Datum")), "yyyy")
                            Case 1
                                Broj = Format(CDate(.Item("Datum")), "yyyy") + "-" + Format(CDate(.Item("Datum")), "MM") + Format(CInt(.Item("Broj")), "00#")
                            Case 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then

                                    Dim StrNumeracija As String = bOpcijeTvrtka.NumeriranjeCustomString

                                    ' Each token is replaced separately. A shorter token such as
                                    ' <G> never matches inside <GG>, because its closing bracket
                                    ' must follow directly.
                                    StrNumeracija = StrNumeracija.Replace("<G>", Format(CDate(.Item("Datum")), "%y"))
                                    StrNumeracija = StrNumeracija.Replace("<GG>", Format(CDate(.Item("Datum")), "yy"))
                                    StrNumeracija = StrNumeracija.Replace("<GGG>", Format(CDate(.Item("Datum")), "yyy"))
                                    StrNumeracija = StrNumeracija.Replace("<GGGG>", Format(CDate(.Item("Datum")), "yyyy"))

                                    StrNumeracija = StrNumeracija.Replace("<M>", Format(CDate(.Item("Datum")), "%M"))
                                    StrNumeracija = StrNumeracija.Replace("<MM>", Format(CDate(.Item("Datum")), "MM"))
                                    StrNumeracija = StrNumeracija.Replace("<MMM>", Format(CDate(.Item("Datum")), "MMM"))
                                    StrNumeracija = StrNumeracija.Replace("<MMMM>", Format(CDate(.Item("Datum")), "MMMM"))

                                    StrNumeracija = StrNumeracija.Replace("<D>", Format(CDate(.Item("Datum")), "%d"))
                                    StrNumeracija = StrNumeracija.Replace("<DD>", Format(CDate(.Item("Datum")), "dd"))
                                    StrNumeracija = StrNumeracija.Replace("<DDD>", Format(CDate(.Item("Datum")), "ddd"))
                                    StrNumeracija = StrNumeracija.Replace("<DDDD>", Format(CDate(.Item("Datum")), "dddd"))

                                    StrNumeracija = StrNumeracija.Replace("<B>", .Item("Broj").ToString)

                                    ' Replaces <BB>, <BBB> and longer tokens with Broj padded to
                                    ' as many digits as the token has B's. For example, <BBBB>
                                    ' with Broj 7 gives "0007". The loop bound only caps token
                                    ' length by the template length.
                                    For m = 1 To StrNumeracija.Length - 1
                                        Dim StrBroj As String = "<"
                                        For n = 0 To m
                                            StrBroj += "B"
                                        Next
                                        StrBroj += ">"
                                        Dim StrNuliBroj As String = String.Empty
                                        For n = 0 To m - 1
                                            StrNuliBroj += "0"
                                        Next
                                        StrNuliBroj += "#"

                                        StrNumeracija = StrNumeracija.Replace(StrBroj, Format(.Item("Broj"), StrNuliBroj))
                                    Next

                                    If citac.IsDBNull(6) = False Then
                                        StrNumeracija = StrNumeracija.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                    End If

                                    Broj = StrNumeracija
                                Else
                                    ' An empty custom template falls back to the mode 0 pattern.
                                    Broj = Format(.Item("Broj"), "00#") + "/" + Format(CDate(.Item("Datum")), "yyyy")
                                End If
                        End Select
                        red("Broj") = Broj
                        red.Item("Datum") = citac(1)
                        strIme = If(citac.IsDBNull(2), String.Empty, citac.GetString(2))
                        If citac.IsDBNull(3) = False Then
                            If citac(3).ToString.Length > 0 Then

                                strIme = strIme & ", " & citac.GetString(3)
                            End If
                        End If
                        red.Item("Partner") = strIme
                        red.Item("Maticni") = .Item("MB")
                        red.Item("OIB") = .Item("OIB")
                        red.Item("IznosUkupno") = .Item("Sveukupno")

                        red.Item("ID") = .Item("ID")
                        red.Item("Storno") = .Item("Storno")
                        red.Item("StornoREF") = .Item("StornoREF")
                        red.Item("Komentar") = .Item("Komentar")

                        ' A stored fiscal number replaces the formatted one outright. Otherwise,
                        ' when fiscal printing is enabled and the row date is on or after the
                        ' fiscal numbering start date, the number is built from the raw number and
                        ' the configured business unit and device. The Veleprodaja settings are
                        ' used for _Sustav 0 and the Maloprodaja settings otherwise.
                        If .Item("FiskalniBroj").ToString.Length > 0 Then
                            red("Broj") = .Item("FiskalniBroj")
                        Else
                            If bOpcijeTvrtka.FakturaIspisFiskal = True Then
                                If _Sustav = 0 Then
                                    If CDate(red("Datum")).Date >= bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum.Date Then
                                        red("Broj") = .Item("Broj").ToString + "/" + bOpcijeTvrtka.FakturaNazivPoslovneVeleprodaja + "/" + bOpcijeTvrtka.FakturaBrojUredjajaVeleprodaja
                                    End If
                                Else
                                    If CDate(red("Datum")).Date >= bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum.Date Then
                                        red("Broj") = .Item("Broj").ToString + "/" + bOpcijeTvrtka.FakturaNazivPoslovneMaloprodaja + "/" + bOpcijeTvrtka.FakturaBrojUredjajaMaloprodaja
                                    End If
                                End If

                            End If
                        End If


                        Broj = red("Broj").ToString
                        ' Only a negated cancelled row without its own StornoREF gets the "STORNO
                        ' - " prefix. For example, the -100 row for invoice 15 shows "STORNO - "
                        ' before its number, while the +100 row keeps the plain number.
                        If .Item("Storno").ToString = "1" Then
                            If CDec(red.Item("IznosUkupno")) < 0 Then
                                If .Item("StornoREF").ToString.Length = 0 Then
                                    red("Broj") = "STORNO - " + Broj
                                Else
                                    red("Broj") = Broj
                                End If
                            Else
                                red("Broj") = Broj
                            End If

                        Else
                            red("Broj") = Broj

                        End If
                        mTablica.Rows.Add(red)


                    Loop
                    .Close()
                End With

                If SqlIDFakture.Length > 1 Then
                    ' Tax lines are fetched for every invoice ID the subquery yields, ordered by
                    ' rate. They are copied column by column into mTablicaArtikli in the order
                    ' InicijalizirajIRA defined.
                    StrSQL = "SELECT IDFaktura, IDPorez, FakturePorezi.Stopa, Osnovica, FakturePorezi.Iznos, Datum " _
                          & "FROM FakturePorezi INNER JOIN Fakture ON FakturePorezi.IDFaktura = Fakture.ID " _
                          & " WHERE IDFaktura IN (" + SqlIDFakture + ") order by FakturePorezi.Stopa"

                    If _Sustav = 1 Then
                        StrSQL = StrSQL.Replace("Fakture", "FaktureMalo")
                    End If

                    naredba.CommandText = StrSQL

                    citac = naredba.ExecuteReader()
                    With citac
                        Do While citac.Read()

                            redPorez = mTablicaArtikli.NewRow()
                            For i = 0 To citac.FieldCount - 1
                                redPorez.Item(i) = citac(i)
                            Next
                            mTablicaArtikli.Rows.Add(redPorez)

                            ' The distinct tax list gets one row per IDPorez, named through
                            ' kGlavna.DajPorezNaziv and taking its rate from the first tax line
                            ' seen. IDPorez must not be null, because an empty value turns the
                            ' filter text into "ID =", which cannot be parsed.
                            redovi = mTablicaArtikli1.Select("ID =" + redPorez("IDPorez").ToString)

                            If redovi.Length = 0 Then
                                mTablicaArtikli1.Rows.Add(redPorez("IDPorez"), kGlavna.DajPorezNaziv(redPorez("IDPorez")), redPorez("Stopa"))
                            End If


                        Loop
                        .Close()
                    End With
                End If

                ' Credit notes use the plain Datum year filter and ignore the partner filter,
                ' _SviZapisi and the date mode; their Temelj must equal _Sustav.
                If m_KnjiznaOdobrenja Then
                    naredba.CommandText = "SELECT Broj, Datum, Naziv, Mjesto, MB, OIB, 0-Sveukupno AS Sveukupno, 0-Ukupno AS Ukupno, 0-Porez AS Porez, IDPorez, PovratKupcima.ID AS ID, storno " _
                                              & " FROM PovratKupcima LEFT OUTER JOIN Partneri ON PovratKupcima.Partner = Partneri.ID WHERE storno =0 " _
                                              & " AND strftime('%Y',Datum) = strftime('%Y',@DatumOd) AND Temelj = " + _Sustav.ToString

                    citac = naredba.ExecuteReader()
                    With citac
                        Do While citac.Read()
                            red = mTablica.NewRow()
                            red.Item("Broj") = "Knjižno odobrenje br." & citac("Broj")
                            red.Item("Datum") = citac("Datum")
                            strIme = If(citac.IsDBNull(2), String.Empty, citac.GetString(2))
                            If citac.IsDBNull(3) = False Then
                                If citac(3).ToString.Length > 0 Then
                                    strIme = strIme & ", " & citac.GetString(3)
                                End If
                            End If
                            red.Item("Partner") = strIme
                            red.Item("Maticni") = citac("MB")
                            red.Item("OIB") = citac("OIB")
                            ' The ID is negated to keep credit notes apart from invoice IDs in
                            ' mTablica. The tax line negates it back, so credit note 12 appears as
                            ' ID -12 in the list and as IDFakture 12 in the tax lines.
                            red.Item("ID") = -CInt(citac("ID"))
                            ' DataRow column lookup ignores case when no two columns differ only
                            ' by case, so "storno" writes the Storno column.
                            red.Item("storno") = citac("storno")

                            red.Item("IznosUkupno") = citac("Sveukupno")

                            redPorez = mTablicaArtikli.NewRow
                            redPorez.Item("IDFakture") = -CInt(red.Item("ID"))
                            redPorez.Item("IDPorez") = citac("IDPorez")
                            ' The rate comes from kGlavna.DajPorezStopa for the tax ID, not from
                            ' the credit note row. Osnovica and Porez come from the negated Ukupno
                            ' and Porez columns.
                            redPorez.Item("Stopa") = kGlavna.DajPorezStopa(citac("IDPorez"))
                            redPorez.Item("Osnovica") = citac("Ukupno")
                            redPorez.Item("Porez") = citac("Porez")
                            redPorez.Item("Datum") = citac("Datum")

                            mTablicaArtikli.Rows.Add(redPorez)

                            redovi = mTablicaArtikli1.Select("ID =" + redPorez("IDPorez").ToString)
                            If redovi.Length = 0 Then
                                mTablicaArtikli1.Rows.Add(redPorez("IDPorez"), kGlavna.DajPorezNaziv(redPorez("IDPorez")), redPorez("Stopa"))
                            End If

                            mTablica.Rows.Add(red)

                        Loop
                        .Close()
                    End With

                    ' Credit notes were appended after all invoices, so rbr is reassigned from 1
                    ' in Datum order. For example, invoices on days 1 and 5 and a credit note on
                    ' day 3 first hold 1, 2 and 3 in insertion order; afterwards the credit note
                    ' gets 2 and the day-5 invoice gets 3.
                    redovi = mTablica.Select(String.Empty, "Datum")
                    For n = 0 To redovi.Length - 1
                        redovi(n).Item("rbr") = n + 1
                    Next
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                veza.Close()
            End Try

        End Using
    End Function


    ''' <summary>
    ''' Entry for the advance-payment listing: it sets only the partner filter and the dates,
    ''' rebuilds the tables and calls PopuniIRAAvansi. _SviZapisi, _Sustav and the date mode keep
    ''' whatever values earlier calls left.
    ''' </summary>
    Public Function IRAAvansi(DatumOd As Date, datumDo As Date, _FilterPartneri As String) As Byte
        _StrPartneriDugujeFilter = _FilterPartneri
        _datumDo = datumDo

        _DatumOd = DatumOd

        InicijalizirajIRA()
        PopuniIRAAvansi()
    End Function


End Class
