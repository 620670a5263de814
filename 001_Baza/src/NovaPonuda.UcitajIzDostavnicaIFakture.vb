' Loads the items of this NovaPonuda from SQLite into m_Tablica and fills header fields such as
' Partner, m_Odgoda, _BrojDodatno and _Komentar. UcitajFakturuIzDostavnica takes them from one or
' more Dostavnice and can merge equal item lines. UcitajFakturu takes them from a single Fakture
' row. Each method opens its own connection and reads the header first, because the header date
' decides whether money columns are divided by 7.5345 and rounded to 2 places inside the SQL. Both
' keep mjenjam True while loading and end by calling m_TablaArtikli_RowChanged once. Rows are
' appended to whatever m_Tablica already holds.
Imports System.Data.SQLite
Imports System.Text

Partial Public Class NovaPonuda



    ''' <summary>
    ''' Builds one IN list from indexiDostavnica and reads header fields from the matching
    ''' Dostavnice rows, then appends one m_Tablica row per item line, or per merged group when
    ''' Grupiraj is True. When _SustavDostavnica is 1, table names are switched by text replacement.
    ''' Errors are shown in a message box and are not rethrown.
    ''' </summary>
    Public Function UcitajFakturuIzDostavnica(ByVal indexiDostavnica As Integer(), ByVal _SustavDostavnica As Integer, Grupiraj As Boolean) As Integer


        Dim Registriran As Boolean
        Uredi = 0


        Using ConnFaktura As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' mjenjam stays True for the whole load and is reset only in Finally, so anything
                ' that checks it sees the load as one batch.
                mjenjam = True
                ConnFaktura.Open()
                Dim CmdDostavnice As New SQLiteCommand(String.Empty, ConnFaktura)
                Dim r As DataRow, rbr As Integer
                Dim Citac As SQLiteDataReader 'Ispunjavam zaglavlje fakture
                Dim zaEuro As Boolean = False

                ' The returned text is placed straight after IN here and twice more in the item
                ' queries, so it must be valid SQL list text for all three places.
                Dim IDIN As String = DajIndexiSqlIn(indexiDostavnica)

                Dim SQLinoString As String = "SELECT Partner, BrojDodatno, Komentar, Datum  FROM Dostavnice WHERE ID IN " & IDIN
                ' Replace works on the whole query text, and Dostavnice appears only once in it,
                ' so only the table name changes.
                If _SustavDostavnica = 1 Then  'malo
                    SQLinoString = SQLinoString.Replace("Dostavnice", "DostavniceMalo")
                End If
                CmdDostavnice.CommandText = SQLinoString
                Citac = CmdDostavnice.ExecuteReader
                r = Nothing

                ' In summary mode, Partner, BrojDodatno and the date test come from the first row
                ' read, while every non-empty Komentar is joined with line breaks. Comments "A",
                ' "" and "B" give "A", a new line, then "B".
                If bOpcijeOperater.DostavniceKomentarZbirno Then
                    Dim citacR As SQLiteDataReader
                    citacR = Citac
                    While citacR.Read()
                        ' Registriran starts as False, so this block runs only for the first row.
                        If Registriran = False Then
                            Registriran = True
                            Partner = citacR.GetInt32(0)
                            m_Odgoda = 0
                            If citacR(1).ToString.Length > 0 Then
                                _BrojDodatno = citacR.GetString(1)
                            End If

                            Dim datumDos As Date = CDate(citacR.Item("Datum"))
                            ' And does not short-circuit, so all three parts are evaluated. A
                            ' source year of 2022 with a _Datum year of 2023 and the flag set
                            ' gives True. A source year of 2023 gives False.
                            zaEuro = datumDos.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                        End If

                        If citacR.Item(2).ToString.Length > 0 Then
                            ' If _Komentar already held text before this call, the first comment
                            ' is appended to it rather than replacing it.
                            If _Komentar.Length = 0 Then
                                _Komentar = citacR.GetString(2)
                            Else
                                _Komentar = _Komentar & vbNewLine & citacR.GetString(2)
                            End If
                        End If
                    End While
                    citacR = Nothing

                Else ' ne treba zbirno dostavnice

                    ' Without summary mode only the first row is read, so the other Dostavnice add
                    ' nothing to the header.
                    If Citac.Read Then
                        Dim citacR As SQLiteDataReader
                        citacR = Citac
                        Partner = citacR.GetInt32(0)
                        m_Odgoda = 0
                        If citacR(1).ToString.Length > 0 Then
                            _BrojDodatno = citacR.GetString(1)
                        End If
                        If citacR(2).ToString.Length > 0 Then
                            _Komentar = citacR.GetString(2)
                        End If

                        Dim datumDos As Date = CDate(citacR.Item("Datum"))
                        zaEuro = datumDos.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune

                        citacR = Nothing

                    End If
                End If

                ' The reader is closed before the same command object is given the item query.
                Citac.Close()

                ' Grouping merges lines that match in every GROUP BY column and sums PorezIznos,
                ' Kolicina and Ukupno. Two lines of one item with Kolicina 2 and 3 and equal
                ' prices become one row with Kolicina 5. A price difference keeps them as two
                ' rows. ID comes from the first line with that Sifra, and rows are ordered by
                ' Naziv.
                If Grupiraj Then
                    SQLinoString = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, SUM(PorezIznos) AS PorezIznos, 
                                                    SUM(Kolicina) AS Kolicina, SUM(Ukupno) AS Ukupno, artikal, DodatniTekst, Skonto, SkontoPosto, 
                                                    (SELECT ID FROM DostavnicaArtikli t2 
                                                    WHERE IDDostavnica IN " & IDIN & " AND t1.Sifra = t2.Sifra LIMIT 1) AS ID, 
                                                    Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli t1 LEFT OUTER JOIN DostavnicaArtikliDodatno ON t1.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & IDIN & "
                                                    GROUP BY  IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, artikal, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  ORDER BY Naziv"

                    ' Same query, but money columns are divided by 7.5345 and rounded to 2 places
                    ' after summing. Sums of 100 and 50.69 give 150.69, which becomes 20.00.
                    ' Kolicina, RabatPosto and SkontoPosto are not converted.
                    If zaEuro Then
                        SQLinoString = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((SUM(PorezIznos)/7.5345),2) AS PorezIznos, 
                                                    SUM(Kolicina) AS Kolicina, round((SUM(Ukupno)/7.5345),2) AS Ukupno, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, 
                                                    (SELECT ID FROM DostavnicaArtikli t2 
                                                    WHERE IDDostavnica IN " & IDIN & " AND t1.Sifra = t2.Sifra LIMIT 1) AS ID, 
                                                    Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli t1 LEFT OUTER JOIN DostavnicaArtikliDodatno ON t1.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & IDIN & "
                                                    GROUP BY  IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, artikal, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  ORDER BY Naziv"
                    End If
                Else
                    ' Without grouping, every item line is kept, in order of IDDostavnica and then
                    ' the stored rbr.
                    SQLinoString = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, 
                                                    artikal, DodatniTekst, Skonto, SkontoPosto, DostavnicaArtikli.ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, 
                                                    Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & IDIN & "
                                                    ORDER BY IDDostavnica,rbr"

                    If zaEuro Then
                        ' Here each line is converted and rounded on its own, so a total of
                        ' converted lines can differ from a converted total.
                        SQLinoString = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, 
                                                    artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, DostavnicaArtikli.ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, 
                                                    Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & IDIN & "
                                                    ORDER BY IDDostavnica,rbr"
                    End If

                End If
                ' Replace also turns DostavnicaArtikliDodatno into DostavnicaMaloArtikliDodatno,
                ' because the longer name contains the shorter one.
                If _SustavDostavnica = 1 Then  'malo
                    SQLinoString = SQLinoString.Replace("DostavnicaArtikli", "DostavnicaMaloArtikli")
                End If
                CmdDostavnice.CommandText = SQLinoString
                Citac = CmdDostavnice.ExecuteReader
                r = Nothing
                ' Numbering restarts at 1 and ignores the source rbr, so rows from several
                ' Dostavnice are numbered 1 to n in read order.
                rbr = 1

                While Citac.Read

                    r = m_Tablica.NewRow
                    r("IDArtikal") = Citac("IDArtikal")
                    r("Sifra") = Citac("Sifra")
                    r("Naziv") = Citac("Naziv")
                    r("Mjera") = Citac("Mjera")
                    r("TBP") = Citac("TBP")
                    r("PorezStopa") = Citac("PorezStopa")
                    r("CijenaNabava") = Citac("CijenaNabava") '_>posloveno na osnovnoj valuti
                    r("PorezIznos") = Citac("PorezIznos")
                    r("DodatniTekst") = Citac("DodatniTekst")

                    ' In strict mode, Kolicina is rounded to FakturaKolicinaDecimala and prices to
                    ' FakturaCijenaDecimala, using the midpoint rule in ZaokruzivanjeDecimala.
                    If bOpcijeTvrtka.StriktnoRacunanje Then
                        r("Kolicina") = Math.Round(CDec(Citac("Kolicina")), bOpcijeTvrtka.FakturaKolicinaDecimala)
                        r("Cijena") = Math.Round(CDec(Citac("Cijena")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        r("Rabat") = Math.Round(CDec(Citac("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        ' NabCijena is built from the already rounded Cijena and Rabat. For
                        ' example, 9.50 plus 0.50 gives 10.00.
                        r("NabCijena") = Math.Round(CDec(r("Cijena")) + CDec(r("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        r("RabatPosto") = Citac("RabatPosto")
                        ' Iznos multiplies the unrounded reader values, not the rounded ones
                        ' stored in r. Cijena 12.5 with Kolicina 4 gives 50.
                        r("Iznos") = Math.Round(CDec(Citac("Cijena")) * CDec(Citac("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        r("PopustPosto") = Citac("SkontoPosto")
                        r("Popust") = Citac("Skonto")


                        ' The net amount is total minus tax. Ukupno 125 with PorezIznos 25 gives
                        ' 100.
                        r("IznosMinusPopust") = Math.Round(CDec(Citac("Ukupno")) - CDec(Citac("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        ' Ukupno and Popust are copied without rounding, even in strict mode.
                        r("Ukupno") = Citac("Ukupno")
                        r("artikal") = Citac("artikal")

                        ' Both products use the rounded row values. Rabat 0.5 with Kolicina 4
                        ' gives RabatIznos 2.
                        r("RabatIznos") = Math.Round(CDec(r("Rabat")) * CDec(r("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        r("NabavaIznos") = Math.Round(CDec(r("NabCijena")) * CDec(r("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Else
                        ' These are the same formulas without rounding. CDec on a DBNull column
                        ' throws, which ends the loop in the Catch and leaves rows added so far in
                        ' m_Tablica.
                        r("Kolicina") = CDec(Citac("Kolicina"))
                        r("IznosMinusPopust") = CDec(Citac("Ukupno")) - CDec(Citac("PorezIznos"))

                        r("Cijena") = CDec(Citac("Cijena"))
                        r("Rabat") = CDec(Citac("Rabat"))
                        r("NabCijena") = CDec(r("Cijena")) + CDec(r("Rabat"))

                        r("RabatPosto") = Citac("RabatPosto")

                        r("PopustPosto") = Citac("SkontoPosto")
                        r("Popust") = Citac("Skonto")


                        r("Iznos") = CDec(Citac("Cijena")) * CDec(Citac("Kolicina"))
                        r("Ukupno") = Citac("Ukupno")
                        r("artikal") = Citac("artikal")

                        r("RabatIznos") = CDec(r("Rabat")) * CDec(r("Kolicina"))
                        r("NabavaIznos") = CDec(r("NabCijena")) * CDec(r("Kolicina"))

                    End If

                    r("rbr") = rbr
                    ' The LEFT OUTER JOIN returns DBNull for Dodatno1 to Dodatno10 when a line has
                    ' no extras row, and DBNull is stored as is.
                    For i As Integer = 1 To 10
                        r("Dodatno" & i.ToString) = Citac("Dodatno" & i.ToString)
                    Next
                    rbr += 1
                    m_Tablica.Rows.Add(r)

                End While
                Citac.Close()
                Citac = Nothing


            Catch ex As Exception
                ' The message is shown and execution continues to Finally, so a failed load still
                ' resets mjenjam and raises the change handler.
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                ' The handler is called once with no sender and no row, after all rows are added
                ' and also after an error, in place of one call per row while mjenjam was True.
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Reads the Fakture row with ID_Fakture for the header, then appends its item lines to
    ''' m_Tablica in stored rbr order, recomputing amounts from Ukupno, PorezIznos and Skonto. When
    ''' _Sustav is 1, the Malo tables are used.
    ''' </summary>
    Public Function UcitajFakturu(ByVal ID_Fakture As Integer, ByVal _Sustav As Integer) As Integer

        Dim zaEuro As Boolean
        Using ConnFaktura As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                ConnFaktura.Open()
                Dim SQLinoString As String = String.Empty

                ' @ID appears twice but is bound once. Columns are read by position: 2 for
                ' Partner, 3 for Odgoda, 4 for BrojDodatno, 5 for Komentar and 10 for Izradio.
                SQLinoString = "SELECT Datum, Broj, Partner, Odgoda, BrojDodatno, Komentar, IDNacPlac, IDPonuda, DatumOtpreme, (SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = @ID), Izradio, Model, PozivBroj FROM Fakture WHERE ID = @ID"
                If _Sustav = 1 Then
                    SQLinoString = SQLinoString.Replace("Fakture", "FaktureMalo")
                    SQLinoString = SQLinoString.Replace("Dostavnice", "DostavniceMalo")
                End If

                Dim CmdFaktura As New SQLiteCommand(SQLinoString, ConnFaktura)
                CmdFaktura.Parameters.AddWithValue("@ID", ID_Fakture)
                ' SingleRow reads at most one header row. If no row exists, the header fields keep
                ' their values and zaEuro stays False.
                Dim Citac As SQLiteDataReader = CmdFaktura.ExecuteReader(CommandBehavior.SingleRow)

                'Ispunjavam zaglavlje fakture
                If Citac.Read Then
                    Dim citacR As SQLiteDataReader
                    citacR = Citac
                    ' GetInt32 throws on DBNull, unlike the guarded text columns below, so a null
                    ' Partner or Odgoda ends the load in the Catch.
                    Partner = citacR.GetInt32(2)
                    m_Odgoda = citacR.GetInt32(3)

                    If Not citacR.IsDBNull(4) Then
                        _BrojDodatno = citacR.GetString(4)
                    End If

                    If Not citacR.IsDBNull(5) Then
                        _Komentar = citacR.GetString(5)
                    End If

                    If Not citacR.IsDBNull(10) Then
                        _Izradio = citacR.GetString(10)
                    End If

                    Dim datumFakture As Date = CDate(citacR.Item("Datum"))
                    ' This is the same three-part date test as when loading from Dostavnice, but
                    ' it uses the Fakture date.
                    zaEuro = datumFakture.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune

                    citacR = Nothing

                End If
                Citac.Close()


                ' The command still holds the @ID parameter from the header query, so the item
                ' query reuses it without binding it again.
                SQLinoString = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID WHERE IDFaktura = @ID ORDER BY rbr"
                If zaEuro Then
                    SQLinoString = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID WHERE IDFaktura = @ID ORDER BY rbr"
                End If

                ' The Malo name is a suffix here, and Replace also turns FakturaArtikliDodatno
                ' into FakturaArtikliMaloDodatno.
                If _Sustav = 1 Then  'Malo
                    SQLinoString = SQLinoString.Replace("FakturaArtikli", "FakturaArtikliMalo")
                End If
                CmdFaktura.CommandText = SQLinoString
                ' CloseConnection makes closing this reader close the connection as well, before
                ' Using disposes it.
                Citac = CmdFaktura.ExecuteReader(CommandBehavior.CloseConnection)
                'Ispunjavam Artikle
                Dim r As DataRow, rbr As Integer
                r = Nothing
                rbr = 1
                Dim citacT As SQLiteDataReader
                citacT = Citac
                While citacT.Read
                    r = m_Tablica.NewRow
                    r("IDArtikal") = citacT("IDArtikal")
                    r("Sifra") = citacT("Sifra")
                    r("Naziv") = citacT("Naziv")
                    r("Mjera") = citacT("Mjera")
                    r("TBP") = citacT("TBP")
                    r("PorezStopa") = citacT("PorezStopa")
                    r("CijenaNabava") = citacT("CijenaNabava")

                    r("Ukupno") = citacT("Ukupno")
                    r("PorezIznos") = citacT("PorezIznos")

                    ' Strict mode here rounds with the Ponuda decimal settings, not the Faktura
                    ' ones, and it rebuilds Iznos and Cijena instead of reading them.
                    If bOpcijeTvrtka.StriktnoRacunanje Then
                        r("Kolicina") = Math.Round(CDec(citacT("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)

                        ' Ukupno 125 with PorezIznos 25 gives 100. Adding Popust 5 on the line
                        ' below gives Iznos 105.
                        r("IznosMinusPopust") = Math.Round(CDec(citacT("Ukupno")) - CDec(citacT("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        r("RabatPosto") = citacT("RabatPosto")

                        r("PopustPosto") = citacT("SkontoPosto")
                        r("Popust") = Math.Round(CDec(citacT("Skonto")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        r("DodatniTekst") = citacT("DodatniTekst")

                        r("Iznos") = Math.Round(CDec(r("IznosMinusPopust")) + CDec(r("Popust")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)



                        ' Unit price is derived, not read. With Iznos 105 and Kolicina 3 it is 35.
                        ' A zero Kolicina keeps the stored price.
                        r("Cijena") = If(CDec(citacT("Kolicina")) = 0, CDec(citacT("Cijena")), Math.Round(CDec(r("Iznos")) / CDec(citacT("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala))

                        r("Rabat") = Math.Round(CDec(citacT("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        ' NabCijena adds Rabat to the derived Cijena, so with Cijena 35 and Rabat
                        ' 5 it is 40.
                        r("NabCijena") = Math.Round(CDec(r("Cijena")) + CDec(r("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        r("rbr") = citacT("rbr")
                        r("artikal") = citacT("artikal")

                        r("RabatIznos") = Math.Round(CDec(r("Rabat")) * CDec(r("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        r("NabavaIznos") = Math.Round(CDec(r("NabCijena")) * CDec(r("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Else
                        r("Kolicina") = CDec(citacT("Kolicina"))
                        r("IznosMinusPopust") = CDec(citacT("Ukupno")) - CDec(citacT("PorezIznos"))
                        r("RabatPosto") = citacT("RabatPosto")

                        r("PopustPosto") = citacT("SkontoPosto")
                        r("Popust") = citacT("Skonto")

                        r("Iznos") = CDec(r("IznosMinusPopust")) + CDec(r("Popust"))

                        ' Without rounding, the decimal division keeps every digit, so Iznos 100
                        ' with Kolicina 3 gives 33.333… rather than 33.33.
                        r("Cijena") = If(CDec(citacT("Kolicina")) = 0, CDec(citacT("Cijena")), CDec(r("Iznos")) / CDec(citacT("Kolicina")))

                        r("Rabat") = CDec(citacT("Rabat"))
                        r("NabCijena") = CDec(r("Cijena")) + CDec(r("Rabat"))
                        r("DodatniTekst") = citacT("DodatniTekst")
                        r("rbr") = citacT("rbr")
                        r("artikal") = citacT("artikal")


                        r("RabatIznos") = CDec(r("Rabat")) * CDec(r("Kolicina"))
                        r("NabavaIznos") = CDec(r("NabCijena")) * CDec(r("Kolicina"))

                    End If

                    ' The stored rbr copied above is overwritten by the counter, so rows are
                    ' numbered 1 to n in the order they were read.
                    r("rbr") = rbr
                    For i As Integer = 1 To 10
                        r("Dodatno" & i.ToString) = citacT("Dodatno" & i.ToString)
                    Next
                    rbr += 1
                    m_Tablica.Rows.Add(r)
                End While
                ' Because of CloseConnection, this also closes ConnFaktura.
                citacT.Close()
                citacT = Nothing

            Catch ex As Exception
                ' Rows added before the error stay in m_Tablica, and the method returns normally
                ' after Finally.
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try

        End Using
    End Function

End Class
