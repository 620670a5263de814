' Fills a NovaInoFaktura from stored data and assigns its document number, using short-lived
' SQLite connections built from bOpcijeLokalno.ConnectionString. UcitajFakturuIzPonude copies an
' offer's header into the object's fields and its item lines into m_Tablica. UcitajRobuIzUlaznih
' appends item lines from selected incoming invoices to the same table. Both loaders can divide
' stored amounts by 7.5345 and round to two decimals when _Datum is after 2022, the source is
' dated before 2023 and kGlavna.UcitajEuroIzKune() is true. NoviBroj writes the next number into
' m_Broj, and provjeriBrojJeSljedeci recomputes it and compares, so the two must keep identical
' rules.
Imports System.Data.SQLite

Partial Public Class NovaInoFaktura

    ''' <summary>
    ''' Loads the offer with ID ID_Fakture in two reads: one header row from Ponude, then its item
    ''' lines from PonudaArtikli in rbr order, appended to m_Tablica. If no header row exists, the
    ''' header fields stay as they were and jeUcitanaEura stays False, but the item query still
    ''' runs.
    ''' </summary>
    Public Function UcitajFakturuIzPonude(ByVal ID_Fakture As Integer) As Integer
        Dim jeUcitanaEura As Boolean
        Uredi = 0

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' m_PonudaID keeps the source offer ID. mjenjam stays True for the whole load and
                ' is reset only in Finally.
                m_PonudaID = ID_Fakture
                mjenjam = True
                veza.Open()

                Dim PopustJe As String = String.Empty

                ' Column order here fixes the ordinals used below (0 = Partner, 2 = BrojDodatno …
                ' 9 = PozivBroj). Adding or moving a column shifts every GetXxx index.
                Dim naredba As New SQLiteCommand("SELECT Partner, Odgoda, BrojDodatno, Komentar, IspisJezik, IDValuta, Jedinica, Tecaj, Model, PozivBroj, Datum FROM Ponude WHERE ID = @ID", veza)
                naredba.Parameters.AddWithValue("@ID", ID_Fakture)

                Dim citac As SQLiteDataReader

                citac = naredba.ExecuteReader(CommandBehavior.SingleRow)

                If citac.Read Then

                    With citac
                        Me.Partner = .GetInt32(0)

                        ' Column 1 (Odgoda) is selected but never read. The delay becomes 0 only
                        ' when this company option is set; otherwise m_Odgoda keeps its current
                        ' value.
                        If bOpcijeTvrtka.FakturaPonudaOdgodaNula Then
                            m_Odgoda = 0
                        End If

                        If Not .IsDBNull(2) Then _BrojDodatno = .GetString(2)

                        If bOpcijeTvrtka.FakturaPonudaKomentar Then
                            If Not .IsDBNull(3) Then _Komentar = .GetString(3)
                        End If

                        If Not .IsDBNull(4) Then _IspisJezik = .GetInt32(4)
                        If Not .IsDBNull(5) Then _IDValuta = .GetInt32(5)
                        If Not .IsDBNull(6) Then _TecajJedinica = .GetDecimal(6)
                        If Not .IsDBNull(7) Then _Tecaj = .GetDecimal(7)
                        ' With the option set, model and reference number come from the offer.
                        ' Otherwise provjeriPozivNaBroj is called and the offer's values are
                        ' ignored.
                        If bOpcijeTvrtka.FakturaPonudaPozivNaBroj Then
                            If Not .IsDBNull(8) Then _Model = .GetString(8)
                            If Not .IsDBNull(9) Then _PozivNaBroj = .GetString(9)
                        Else
                            provjeriPozivNaBroj()
                        End If

                        ' Datum is read without a DBNull check, so a null date throws and lands in
                        ' the Catch below.
                        Dim DatumPonude As Date = .Item("Datum")
                        ' And does not short-circuit, so kGlavna.UcitajEuroIzKune() is evaluated
                        ' on every load. Example: offer dated in 2022 and _Datum in 2023 gives
                        ' True if that call returns True.
                        jeUcitanaEura = (DatumPonude.Year < 2023) And (_Datum.Year > 2022) And kGlavna.UcitajEuroIzKune()

                    End With
                End If
                ' The single-row reader must be closed before the same command runs its second
                ' reader.
                citac.Close()

                ' Each subquery fetches the stored original name and extra text from
                ' PonudaArtikliIno, or NULL when there is none. The LEFT OUTER JOIN leaves
                ' Dodatno1 to Dodatno10 as DBNull for lines without a PonudaArtikliDodatno row.
                Dim upit As String = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, " &
                    "Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, " &
                    "(SELECT Naziv FROM PonudaArtikliIno WHERE IDPonudaArtikal = PonudaArtikli.ID) AS OriginalNaziv, " &
                    "(SELECT DodatniTekst FROM PonudaArtikliIno WHERE IDPonudaArtikal = PonudaArtikli.ID) AS OriginalDodatniTekst, " &
                    "Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM PonudaArtikli " &
                    "LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID " &
                    "WHERE IDPonuda = @ID ORDER BY rbr"

                ' This form uses the same column aliases, so the row-filling loop below works
                ' unchanged. Money columns are divided by 7.5345 and rounded to 2 places (75.345
                ' becomes 10.00), while RabatPosto, SkontoPosto and Kolicina stay as stored.
                If jeUcitanaEura Then
                    upit = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, " &
                    "round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, " &
                    "round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, " &
                    "round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, " &
                    "(SELECT Naziv FROM PonudaArtikliIno WHERE IDPonudaArtikal = PonudaArtikli.ID) AS OriginalNaziv, " &
                    "(SELECT DodatniTekst FROM PonudaArtikliIno WHERE IDPonudaArtikal = PonudaArtikli.ID) AS OriginalDodatniTekst, " &
                    "round((Skonto/7.5345),2) AS Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM PonudaArtikli " &
                    "LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID " &
                    "WHERE IDPonuda = @ID ORDER BY rbr"
                End If

                Dim counter As Integer = 1
                naredba.CommandText = upit
                ' CloseConnection closes veza when this reader closes. The @ID parameter from the
                ' header query is reused as is.
                citac = naredba.ExecuteReader(CommandBehavior.CloseConnection)

                Dim red As DataRow = Nothing
                With citac
                    While .Read

                        'bez potvrdjivanja uvrstavamo podatke u tablicu
                        red = m_Tablica.NewRow
                        red = m_Tablica.NewRow
                        red("IDArtikal") = .Item("IDArtikal")
                        red("Sifra") = .Item("Sifra")
                        red("Naziv") = .Item("Naziv")
                        red("Mjera") = .Item("Mjera")
                        red("TBP") = .Item("TBP")
                        red("PorezStopa") = .Item("PorezStopa")
                        red("CijenaNabava") = .Item("CijenaNabava")
                        red("PorezIznos") = .Item("PorezIznos")
                        red("Kolicina") = .Item("Kolicina")

                        red("Cijena") = .Item("Cijena")
                        red("Rabat") = .Item("Rabat")
                        ' NabCijena is rebuilt from price plus discount, not taken from the
                        ' selected NabCijena column. Example: Cijena 90, Rabat 10 gives 100.
                        red("NabCijena") = CDec(.Item("Cijena")) + CDec(.Item("Rabat"))
                        red("RabatPosto") = .Item("RabatPosto")
                        ' Iznos is the line amount before discount handling: Cijena 10 × Kolicina
                        ' 3 = 30.
                        red("Iznos") = CDec(.Item("Cijena")) * CDec(.Item("Kolicina"))

                        red("PopustPosto") = .Item("SkontoPosto")
                        red("Popust") = .Item("Skonto")

                        ' Net amount is total minus tax: Ukupno 125, PorezIznos 25 gives 100.
                        red("IznosMinusPopust") = CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos"))

                        red("Ukupno") = .Item("Ukupno")
                        red("rbr") = .Item("rbr")
                        red("artikal") = .Item("artikal")

                        'izracunati predefinirane vrijednosti

                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' Strict mode rounds the line discount and purchase totals to
                            ' PonudaKolicinaDecimala places. Otherwise the full decimal product is
                            ' kept.
                            red("RabatIznos") = Math.Round(CDec(red("Rabat")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)
                            red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)
                        Else
                            red("RabatIznos") = CDec(red("Rabat")) * CDec(red("Kolicina"))
                            red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))
                        End If
                        red("DodatniTekst") = citac.Item("DodatniTekst")

                        ' Falls back to the line's own text when the offer has no stored original,
                        ' so NazivOsnovni and DodatniTekstOsnovni are always filled.
                        If Not IsDBNull(citac.Item("OriginalNaziv")) Then
                            red("NazivOsnovni") = citac.Item("OriginalNaziv")
                        Else
                            red("NazivOsnovni") = red("Naziv")
                        End If
                        If Not IsDBNull(citac.Item("OriginalDodatniTekst")) Then
                            red("DodatniTekstOsnovni") = citac.Item("OriginalDodatniTekst")
                        Else
                            red("DodatniTekstOsnovni") = red("DodatniTekst")
                        End If
                        ' Replaces the stored rbr written above with a gapless 1, 2, 3… sequence
                        ' in reading order.
                        red("rbr") = counter

                        ' Copies the ten extra columns by name. DbNull values from the outer join
                        ' pass through unchanged.
                        For i = 1 To 10
                            red("Dodatno" & i.ToString) = .Item("Dodatno" & i.ToString)
                        Next

                        counter += 1

                        m_Tablica.Rows.Add(red)
                    End While
                End With
                citac.Close()
                citac = Nothing

                ' The currency comparison runs only when an IDValuta was set, here or earlier.
                If _IDValuta > -1 Then
                    _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_IDValuta)
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                ' Runs even after a failure, raising the row-changed handler once with a Nothing
                ' row as an Add. RedoviValuteZaArtikle then runs on whatever rows were added.
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                RedoviValuteZaArtikle()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Computes the number NoviBroj would assign now and returns whether m_Broj equals it. On a
    ''' database error brojSljedeci stays 0, so the result is m_Broj = 0.
    ''' </summary>
    Public Function provjeriBrojJeSljedeci() As Boolean

        ' Despite the variable's name, it takes the retail flag when _Sustav is not 0. It stays
        ' False when kFiskalizacija is Nothing.
        Dim JeFiskalizacijaVeleprodaja As Boolean
        If kFiskalizacija IsNot Nothing Then
            If _Sustav = 0 Then
                JeFiskalizacijaVeleprodaja = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                JeFiskalizacijaVeleprodaja = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If


        Dim brojSljedeci As Integer
        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso JeFiskalizacijaVeleprodaja Then

            ' Fiscal numbering is used only when kFiskalizacija exists, its business unit is set
            ' and the flag for this _Sustav is on.
            brojSljedeci = kFiskalizacija.DajBrojRacuna(_Sustav, _Datum)

        Else

            Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    veza.Open()
                    ' MAX over the document year gives the last number plus one. Example: highest
                    ' Broj in 2024 is 41, so the result is 42. With no matching rows MAX yields
                    ' NULL, handled below.
                    Dim upit As String = "SELECT MAX(Broj) +1 FROM Fakture WHERE strftime('%Y',Datum) = @Godina"

                    'ako maloprodaja
                    If _Sustav = 1 Then
                        ' Only the one table name in the query differs for _Sustav = 1.
                        upit = upit.Replace("Fakture", "FaktureMalo")

                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                                ' The date filter is added only when restart-from-one and the
                                ' matching system's numbering option are both set, so numbering
                                ' counts only documents from FiskalizacijaPocetakNumeracijaDatum
                                ' on.
                                upit &= " AND Datum >= @Datum"
                            End If
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                                upit &= " AND Datum >= @Datum"
                            End If
                        End If
                    End If

                    Dim naredba As New SQLiteCommand(upit, veza)
                    ' strftime('%Y') yields a four-digit year string, so the year is passed as
                    ' text.
                    naredba.Parameters.AddWithValue("@Godina", _Datum.Year.ToString)

                    ' These conditions must stay identical to the ones that appended " AND Datum
                    ' >= @Datum". Otherwise the query has a parameter with no value, or a value
                    ' with no parameter.
                    If _Sustav = 1 Then
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                                naredba.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                                naredba.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        End If
                    End If

                    Dim rez As Object = naredba.ExecuteScalar
                    ' Both Nothing and DBNull mean no prior number. Automatic numbering
                    ' (_Numeriranje = 0) then starts at 1; otherwise it starts at _NumerStart.
                    If rez Is Nothing Then
                        If _Numeriranje = 0 Then
                            'ako numeriramo automatski
                            brojSljedeci = 1

                        Else
                            'numeriramo sami, ali ovo nam mora dati sljedeći broj
                            brojSljedeci = _NumerStart
                        End If
                    Else
                        If Not rez.Equals(DBNull.Value) Then
                            brojSljedeci = CInt(rez)
                        Else
                            If _Numeriranje = 0 Then
                                'ako numeriramo automatski
                                brojSljedeci = 1

                            Else
                                'numeriramo sami, ali ovo nam mora dati sljedeći broj
                                brojSljedeci = _NumerStart
                            End If
                        End If
                    End If

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    veza.Close()
                End Try
            End Using

        End If

        Return m_Broj = brojSljedeci

    End Function
    ''' <summary>
    ''' Assigns the next document number to m_Broj by the same rules as provjeriBrojJeSljedeci, then
    ''' calls provjeriPozivNaBroj. Any change to the numbering rules must be made in both methods.
    ''' </summary>
    Public Function NoviBroj() As Byte
        Dim JeFiskalizacijaVeleprodaja As Boolean
        If kFiskalizacija IsNot Nothing Then
            If _Sustav = 0 Then
                JeFiskalizacijaVeleprodaja = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                JeFiskalizacijaVeleprodaja = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If


        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso JeFiskalizacijaVeleprodaja Then
            ' In the fiscal branch the number comes from kFiskalizacija.DajBrojRacuna for this
            ' system and date.
            Me.m_Broj = kFiskalizacija.DajBrojRacuna(_Sustav, _Datum)
            provjeriPozivNaBroj()
        Else

            Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    veza.Open()
                    ' Same year-scoped MAX(Broj) + 1 query as in provjeriBrojJeSljedeci, with the
                    ' same table and date-filter choices.
                    Dim upit As String = "SELECT MAX(Broj) +1 FROM Fakture WHERE strftime('%Y',Datum) = @Godina"

                    'ako maloprodaja
                    If _Sustav = 1 Then
                        upit = upit.Replace("Fakture", "FaktureMalo")
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                                upit &= " AND Datum >= @Datum"
                            End If
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                                upit &= " AND Datum >= @Datum"
                            End If
                        End If
                    End If

                    Dim naredba As New SQLiteCommand(upit, veza)
                    naredba.Parameters.AddWithValue("@Godina", _Datum.Year.ToString)

                    If _Sustav = 1 Then
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                                naredba.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan Then
                            If bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                                naredba.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        End If
                    End If

                    ' A NULL result (no documents in the year, or none after the start date) falls
                    ' back to 1 or _NumerStart, depending on _Numeriranje.
                    Dim rez As Object = naredba.ExecuteScalar
                    If rez Is Nothing Then
                        If _Numeriranje = 0 Then
                            'ako numeriramo automatski
                            Me.m_Broj = 1
                        Else
                            'numeriramo sami, ali ovo nam mora dati sljedeći broj
                            Me.m_Broj = _NumerStart
                        End If
                    Else
                        If Not rez.Equals(DBNull.Value) Then
                            Me.m_Broj = CInt(rez)
                        Else
                            If _Numeriranje = 0 Then
                                'ako numeriramo automatski
                                Me.m_Broj = 1
                            Else
                                'numeriramo sami, ali ovo nam mora dati sljedeći broj
                                Me.m_Broj = _NumerStart
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' On error m_Broj keeps its previous value, but provjeriPozivNaBroj still runs
                    ' in Finally.
                    MsgBox(ex.Message)
                Finally
                    veza.Close()
                    provjeriPozivNaBroj()
                End Try
            End Using

        End If
    End Function

    ''' <summary>
    ''' Nothing adds no rows. An empty array throws at mIndexi(0), the Catch shows the message and no
    ''' rows are added.
    ''' </summary>
    Public Function UcitajRobuIzUlaznih(mIndexi As Integer()) As Byte

        ' Appends to m_Tablica and does not clear rows already there.
        If mIndexi IsNot Nothing Then

            Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim upit As String = "SELECT Datum FROM UFakture WHERE ID = @ID"
                    veza.Open()

                    Dim naredba As New SQLiteCommand(upit, veza)
                    ' The parameter is created once with the first ID, then reassigned per invoice
                    ' in the loop.
                    naredba.Parameters.AddWithValue("@ID", mIndexi(0))
                    ' Each selected invoice's own date decides conversion for its lines.
                    Dim jeEuro As Boolean = (_Datum.Year > 2022) And kGlavna.UcitajEuroIzKune()
                    ' AndAlso runs the date lookup only when conversion is possible. stari
                    ' collects the IDs of invoices dated before 2023.
                    Dim stari As New List(Of Integer)
                    For Each mID As Integer In mIndexi
                        naredba.Parameters("@ID").Value = mID
                        If jeEuro AndAlso CDate(naredba.ExecuteScalar()).Year < 2023 Then stari.Add(mID)
                    Next
                    Dim jeUcitanaEura As Boolean = stari.Count > 0

                    ' Columns are read by position below: 6 Kolicina, 7 NabCijena, 8 ProdCijena,
                    ' then two literal zeros. Both query forms must keep this order. Only lines
                    ' with artikal = 1 are loaded.
                    upit = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), " &
                        "Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno  " &
                        " FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "

                    If jeUcitanaEura Then
                        ' Conversion applies per line: only lines whose IDUFaktura is in stari are
                        ' divided by 7.5345 and rounded to 2 places. Lines of later invoices keep
                        ' stored prices.
                        upit = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), " &
                        "Kolicina, CASE WHEN IDUFaktura IN " & DajIndexiSqlIn(stari.ToArray) & " THEN round((NabCijena/7.5345),2) ELSE NabCijena END AS NabCijena, CASE WHEN IDUFaktura IN " & DajIndexiSqlIn(stari.ToArray) & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END AS ProdCijena, 0, 0, CASE WHEN IDUFaktura IN " & DajIndexiSqlIn(stari.ToArray) & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno  " &
                        " FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "
                    End If

                    Dim uvjet As String = DajIndexiSqlIn(mIndexi)
                    ' Lines are grouped by invoice in ID order, then by each invoice's rbr.
                    upit &= uvjet & " ORDER BY IDUFaktura, rbr"

                    'radi popunjavanja
                    naredba.Parameters.Clear()
                    naredba.CommandText = upit

                    Dim citac As SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)

                    Dim rbr = 1

                    Dim red As DataRow = Nothing

                    With citac
                        While .Read

                            red = m_Tablica.NewRow

                            red("IDArtikal") = .Item(0)
                            red("Sifra") = .Item(1)
                            red("Naziv") = .Item(2)

                            If bPredlozakPonuda.PonudaArtikliDodatno Then
                                red("DodatniTekst") = .Item("Dodatno")
                                red("DodatniTekstOsnovni") = .Item("Dodatno")
                            End If

                            red("Mjera") = .Item(3)
                            red("TBP") = .Item(4)
                            red("PorezStopa") = .Item(5)
                            red("Kolicina") = .Item(6)
                            ' The selected NabCijena goes to CijenaNabava, and ProdCijena (ordinal
                            ' 8) becomes the row's NabCijena and, below, its Cijena.
                            red("CijenaNabava") = .Item(7)
                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                ' Strict mode rounds to FakturaCijenaDecimala places using the
                                ' company's ZaokruzivanjeDecimala rounding mode.
                                red("NabCijena") = Math.Round(CDec(.Item(8)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("NabCijena") = CDec(.Item(8))
                            End If

                            ' Lines from incoming invoices carry no discount, so price equals the
                            ' rounded or raw sale price.
                            red("RabatPosto") = 0
                            red("Rabat") = 0
                            red("Cijena") = red("NabCijena")
                            ' Tax = Cijena × Kolicina / 100 × PorezStopa, never rounded here.
                            ' Example: 20 × 2 / 100 × 25 = 10.
                            red("PorezIznos") = CDec(red("Cijena")) * CDec(red("Kolicina")) / 100 * CDec(red("PorezStopa"))

                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                red("RabatIznos") = Math.Round(CDec(red("Rabat")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                red("Iznos") = Math.Round(CDec(red("Cijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("RabatIznos") = CDec(red("Rabat")) * CDec(red("Kolicina"))
                                red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))
                                red("Iznos") = CDec(red("Cijena")) * CDec(red("Kolicina"))
                            End If

                            red("artikal") = 1

                            red("NazivOsnovni") = red("Naziv")

                            ' rbr runs continuously across all selected invoices, starting at 1
                            ' for this call. It is not continued from rows already in the table.
                            red("rbr") = rbr

                            rbr += 1

                            m_Tablica.Rows.Add(red)
                        End While
                    End With
                    citac.Close()
                    citac = Nothing

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    veza.Close()
                End Try
            End Using
        End If

    End Function

    ''' <summary>
    ''' A plain pass-through to _MojID with no validation.
    ''' </summary>
    Public Property MojID() As String
        Get
            Return _MojID
        End Get
        Set(ByVal value As String)
            _MojID = value
        End Set
    End Property

End Class
