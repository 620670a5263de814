' Loads a saved invoice and its item lines from SQLite into this object's fields and the item
' table m_Tablica, either to edit it (UcitajFakturu) or to copy its content into the current
' invoice (UcitajFakturuLIKE). Both methods use the same order of steps. They read the header row,
' then read the items ordered by rbr into new DataRows, then pass the still-open command to
' UcitajERacunDodatno. When _Sustav is 1, each query is rewritten to use the "Malo" tables. The
' mjenjam flag is true while rows are added and is cleared in Finally, just before the one
' explicit call to m_TablaArtikli_RowChanged.
Option Compare Text
Option Strict On

Imports System.ComponentModel
Imports System.Text
Imports System.Data.SQLite
Partial Public Class NovaFaktura : Implements IDisposable, INotifyPropertyChanged
#Region "DEKLARACIJE"

#End Region


    ''' <summary>
    ''' Copies the partner, delay, comment, payment method, dispatch date and items of invoice
    ''' ID_LIKE into the current invoice. It does not set m_IDFakture, the number or _Datum, so the
    ''' current invoice keeps its own identity and date. Uredi is set to 0 here and to 1 in
    ''' UcitajFakturu. No value is returned, so the result is the Int32 default of 0.
    ''' </summary>
    Public Function UcitajFakturuLIKE(ByVal ID_LIKE As Int32) As Int32
        Uredi = 0
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim dr As SQLiteDataReader
                Dim artikl As DataRow

                Dim brojac As Int32
                mjenjam = True
                veza.Open()
                Dim odgovor As String = String.Empty
                Dim SQL_naredba As String = "SELECT Partner, Odgoda, Komentar, IDNacPlac, DatumOtpreme, Datum FROM Fakture WHERE ID = @ID"
                Dim EURO2023 As Boolean
                ' String.Replace is ordinal, so Option Compare Text does not affect it. "Fakture"
                ' becomes "FaktureMalo" wherever it appears in the query text.
                If _Sustav = 1 Then SQL_naredba = SQL_naredba.Replace("Fakture", "FaktureMalo")
                Dim naredba As New SQLiteCommand(SQL_naredba, veza)
                naredba.Parameters.AddWithValue("@ID", ID_LIKE)
                ' SingleRow reads at most one header row. If the ID does not exist, no field
                ' changes and EURO2023 stays False, so the item query later runs without
                ' conversion.
                dr = naredba.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read Then
                    With dr
                        Partner = .GetInt32(0)


                        m_Odgoda = .GetInt32(1)
                        If Not .IsDBNull(2) Then _Komentar = .GetString(2)
                        If Not .IsDBNull(3) Then _NacinPlacanja = .GetInt32(3)
                        If Not .IsDBNull(4) Then _DatumOtpreme = CDate(.Item(4))
                        ' The Datum column is read by name. A NULL here makes CDate throw, and the
                        ' Catch block shows that error in a message box.
                        Dim dDatumRacuna As Date = CDate(.Item("Datum"))
                        ' Compares the source invoice's date with the current invoice's _Datum,
                        ' which this method never loads. `And` does not short-circuit, so
                        ' kGlavna.UcitajEuroIzKune() is called on every header read. Example: a
                        ' source dated 2022 copied into an invoice dated 2023 gives True only if
                        ' that call also returns True.
                        EURO2023 = dDatumRacuna.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()
                    End With
                End If
                dr.Close()

                SQL_naredba = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, " +
                            "Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, " +
                            "Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, " +
                            "Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID WHERE IDFaktura = @ID ORDER BY rbr"

                ' In this variant of the query, every money column is divided by 7.5345 and
                ' rounded to 2 decimals in SQL. Quantities and percentages pass through unchanged.
                ' The aliases keep the column names that the row-filling code below reads by name.
                If EURO2023 = True Then
                    SQL_naredba = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, " +
                            "round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, " +
                            "Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, " +
                            "Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID WHERE IDFaktura = @ID ORDER BY rbr"
                End If


                ' This also renames the joined table FakturaArtikliDodatno to
                ' FakturaArtikliMaloDodatno and the join key FakturaArtikli.ID, because both
                ' contain the replaced text.
                If _Sustav = 1 Then SQL_naredba = SQL_naredba.Replace("FakturaArtikli", "FakturaArtikliMalo")
                ' The same command object is reused, so the @ID parameter bound earlier still
                ' applies to the item query.
                naredba.CommandText = SQL_naredba
                dr = naredba.ExecuteReader
                artikl = Nothing
                brojac = 1
                With dr

                    While .Read
                        artikl = m_Tablica.NewRow
                        artikl.Item("IDArtikal") = .Item("IDArtikal")
                        artikl.Item("Sifra") = .Item("Sifra")
                        artikl.Item("Naziv") = .Item("Naziv")
                        artikl.Item("Mjera") = .Item("Mjera")
                        artikl.Item("TBP") = .Item("TBP")
                        artikl.Item("PorezStopa") = .Item("PorezStopa")
                        artikl.Item("CijenaNabava") = .Item("CijenaNabava")
                        artikl.Item("Ukupno") = .Item("Ukupno")
                        artikl.Item("PorezIznos") = .Item("PorezIznos")
                        ' In strict mode, the line is rebuilt from its stored totals rather than
                        ' its stored unit price. Example with 2 price decimals: Ukupno 125,
                        ' PorezIznos 25, Skonto 10 and Kolicina 4 give IznosMinusPopust 100 and
                        ' Iznos 110. Then Cijena = 110/4 = 27.50, and with Rabat 2.50, NabCijena =
                        ' 30.00, RabatIznos = 10.00 and NabavaIznos = 120.00.
                        If bOpcijeTvrtka.StriktnoRacunanje = True Then
                            artikl.Item("Kolicina") = Math.Round(CDec(.Item("Kolicina")), bOpcijeTvrtka.FakturaKolicinaDecimala)

                            artikl.Item("IznosMinusPopust") = Math.Round(CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            artikl.Item("RabatPosto") = .Item("RabatPosto")
                            artikl.Item("PopustPosto") = .Item("SkontoPosto")
                            artikl.Item("Popust") = Math.Round(CDec(.Item("Skonto")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            artikl.Item("DodatniTekst") = .Item("DodatniTekst")
                            artikl.Item("Iznos") = Math.Round(CDec(artikl.Item("IznosMinusPopust")) + CDec(artikl.Item("Popust")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' This divides by the stored Kolicina, while RabatIznos and
                            ' NabavaIznos multiply by the rounded copy from above. A stored
                            ' Kolicina of zero takes the stored Cijena instead.
                            artikl.Item("Cijena") = Math.Round(If(CDec(.Item("Kolicina")) = 0D, CDec(.Item("Cijena")), CDec(artikl.Item("Iznos")) / CDec(.Item("Kolicina"))), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            artikl.Item("Rabat") = Math.Round(CDec(.Item("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            artikl.Item("NabCijena") = Math.Round(CDec(artikl.Item("Cijena")) + CDec(artikl.Item("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            artikl.Item("rbr") = .Item("rbr")
                            artikl.Item("artikal") = .Item("artikal")
                            artikl.Item("RabatIznos") = Math.Round(CDec(artikl.Item("Rabat")) * CDec(artikl.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                            artikl.Item("NabavaIznos") = Math.Round(CDec(artikl.Item("NabCijena")) * CDec(artikl.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            ' This branch applies the same formulas without rounding. For example,
                            ' Iznos 110 with Kolicina 3 leaves Cijena at 36.666… with all the
                            ' decimals that Decimal keeps.
                            artikl.Item("Kolicina") = CDec(.Item("Kolicina"))
                            artikl.Item("IznosMinusPopust") = CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos"))
                            artikl.Item("RabatPosto") = .Item("RabatPosto")
                            artikl.Item("PopustPosto") = .Item("SkontoPosto")
                            artikl.Item("Popust") = .Item("Skonto")
                            artikl.Item("Iznos") = CDec(artikl.Item("IznosMinusPopust")) + CDec(artikl.Item("Popust"))
                            artikl.Item("Cijena") = If(CDec(.Item("Kolicina")) = 0D, CDec(.Item("Cijena")), CDec(artikl.Item("Iznos")) / CDec(.Item("Kolicina")))
                            artikl.Item("Rabat") = CDec(.Item("Rabat"))
                            artikl.Item("NabCijena") = CDec(artikl.Item("Cijena")) + CDec(artikl.Item("Rabat"))
                            artikl.Item("DodatniTekst") = .Item("DodatniTekst")
                            artikl.Item("rbr") = .Item("rbr")
                            artikl.Item("artikal") = .Item("artikal")
                            artikl.Item("RabatIznos") = CDec(artikl.Item("Rabat")) * CDec(artikl.Item("Kolicina"))
                            artikl.Item("NabavaIznos") = CDec(artikl.Item("NabCijena")) * CDec(artikl.Item("Kolicina"))
                        End If

                        ' This overwrites the rbr copied above, so lines are renumbered 1, 2, 3…
                        ' in the query's rbr order. For example, stored rbr values 2, 5 and 9
                        ' become 1, 2 and 3.
                        artikl.Item("rbr") = brojac


                        ' Dodatno1 to Dodatno10 come from the LEFT OUTER JOIN. An item without a
                        ' matching extra row receives DBNull in all ten columns.
                        For i As Int32 = 1 To 10
                            artikl.Item("Dodatno" & i.ToString) = .Item("Dodatno" & i.ToString)
                        Next
                        brojac = brojac + 1
                        m_Tablica.Rows.Add(artikl)
                    End While
                    .Close()
                End With
                ' The command is passed with its connection still open and @ID still bound. This
                ' call must stay inside the Using block, before the connection is disposed.
                Call UcitajERacunDodatno(naredba, ID_LIKE)

            Catch ex As Exception
                ' Errors are shown and not rethrown. Any rows already added to m_Tablica before
                ' the failure remain there.
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                ' This runs whether or not loading succeeded. The null row and the Add action
                ' reach the handler as one call after all rows are in place.
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Loads invoice ID_Fakture for editing. It keeps its ID, number and date, and remembers the
    ''' loaded date and partner in _StariDatum and m_StariPartner. It also loads the invoice's
    ''' attached files into _TablicaDatoteke. No value is returned, so the result is the Int32
    ''' default of 0.
    ''' </summary>
    Public Function UcitajFakturu(ByVal ID_Fakture As Int32) As Int32
        Uredi = 1
        m_IDFakture = ID_Fakture
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim dr As SQLiteDataReader
                Dim artikl As DataRow

                Dim brojac As Int32
                mjenjam = True
                veza.Open()
                Dim odgovor As String = String.Empty
                ' The subquery counts the linked delivery notes. The JIR subquery matches on the
                ' outer Fakture.ID, and _Sustav is written straight into the text as the
                ' VrstaRacun number. With _Sustav 1, the Replace below also turns Fakture.ID into
                ' FaktureMalo.ID, so the correlation stays consistent.
                Dim SQL_naredba As String = "SELECT Datum, Broj, Partner, Odgoda, BrojDodatno, Komentar, IDNacPlac, IDPonuda, DatumOtpreme, (SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = @ID), Izradio, Model, PozivBroj, IDOperater ,(SELECT JIR FROM FiskalizacijaRacuni WHERE IDRacun = Fakture.ID AND VrstaRacun = " + _Sustav.ToString + ") AS JIR FROM Fakture WHERE ID = @ID"
                If _Sustav = 1 Then
                    SQL_naredba = SQL_naredba.Replace("Fakture", "FaktureMalo")
                    SQL_naredba = SQL_naredba.Replace("Dostavnice", "DostavniceMalo")
                End If
                Dim naredba As New SQLiteCommand(SQL_naredba, veza)
                naredba.Parameters.AddWithValue("@ID", m_IDFakture)
                dr = naredba.ExecuteReader(CommandBehavior.SingleRow)
                If dr.Read() Then
                    With dr
                        _Datum = .GetDateTime(0)
                        _StariDatum = _Datum
                        m_Broj = .GetInt32(1)
                        Partner = .GetInt32(2)
                        m_StariPartner = m_Partner
                        m_Odgoda = .GetInt32(3)

                        If Not .IsDBNull(4) Then _BrojDodatno = .GetString(4)
                        If Not .IsDBNull(5) Then _Komentar = .GetString(5)
                        If Not .IsDBNull(6) Then _NacinPlacanja = .GetInt32(6)
                        If Not .IsDBNull(7) Then m_PonudaID = .GetInt32(7)
                        If Not .IsDBNull(8) Then _DatumOtpreme = CDate(.Item(8))
                        ' The flag is only ever set to True here. If no delivery note exists,
                        ' _JeDostavnica keeps whatever value it had before the call.
                        If (Not .IsDBNull(9) AndAlso CInt(.Item(9)) > 0) Then _JeDostavnica = True
                        If Not .IsDBNull(10) Then _Izradio = .GetString(10)
                        If Not .IsDBNull(11) Then _Model = .GetString(11)
                        If Not .IsDBNull(12) Then _PozivNaBroj = .GetString(12)
                        If Not .IsDBNull(13) Then _IDOperater = .GetInt32(13)
                        ' A NULL JIR leaves JE_FISKALIZIRAN unchanged. A non-empty JIR counts as
                        ' fiscalized unless it is exactly "----------". The comparison is read as
                        ' (JIR = "----------") = False.
                        If Not .IsDBNull(.GetOrdinal("JIR")) Then
                            If .Item("JIR").ToString.Length > 0 AndAlso .Item("JIR").ToString = "----------" = False Then
                                JE_FISKALIZIRAN = True
                            Else
                                JE_FISKALIZIRAN = False
                            End If
                        End If
                    End With
                End If
                dr.Close()



                SQL_naredba = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, " +
                            "CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, " +
                            "PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, FakturaArtikli.ID AS ID, " +
                            "Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, " +
                            "Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID  WHERE IDFaktura = @ID ORDER BY rbr"
                If _Sustav = 1 Then SQL_naredba = SQL_naredba.Replace("FakturaArtikli", "FakturaArtikliMalo")
                naredba.CommandText = SQL_naredba
                dr = naredba.ExecuteReader
                artikl = Nothing
                brojac = 1
                With dr

                    While .Read
                        artikl = m_Tablica.NewRow
                        artikl.Item("IDArtikal") = .Item("IDArtikal")

                        artikl.Item("Sifra") = .Item("Sifra")
                        artikl.Item("Naziv") = .Item("Naziv")
                        artikl.Item("Mjera") = .Item("Mjera")
                        artikl.Item("TBP") = .Item("TBP")
                        artikl.Item("PorezStopa") = .Item("PorezStopa")
                        artikl.Item("CijenaNabava") = .Item("CijenaNabava")
                        artikl.Item("DodatniTekst") = .Item("DodatniTekst")
                        artikl.Item("PorezIznos") = .Item("PorezIznos")
                        ' Unlike UcitajFakturuLIKE, this takes the stored Cijena as it is and
                        ' derives Iznos from it. For example, Cijena 27.5 × Kolicina 4 gives Iznos
                        ' 110, and with Rabat 2.5, NabCijena is 30. Only RabatIznos and
                        ' NabavaIznos are rounded in strict mode.
                        artikl.Item("Kolicina") = .Item("Kolicina")
                        artikl.Item("Cijena") = CDec(.Item("Cijena"))
                        artikl.Item("Rabat") = .Item("Rabat")
                        artikl.Item("NabCijena") = CDec(.Item("Cijena")) + CDec(.Item("Rabat"))
                        artikl.Item("Iznos") = CDec(.Item("Cijena")) * CDec(.Item("Kolicina"))
                        artikl.Item("RabatPosto") = .Item("RabatPosto")
                        artikl.Item("PopustPosto") = .Item("SkontoPosto")
                        artikl.Item("Popust") = .Item("Skonto")
                        artikl.Item("IznosMinusPopust") = CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos"))
                        artikl.Item("Ukupno") = .Item("Ukupno")
                        artikl.Item("rbr") = brojac
                        brojac = brojac + 1
                        artikl.Item("artikal") = .Item("artikal")
                        ' The stored line ID is kept here but not in UcitajFakturuLIKE, so rows
                        ' loaded for editing stay linked to their existing database lines.
                        artikl.Item("ID") = .Item("ID")
                        If bOpcijeTvrtka.StriktnoRacunanje = True Then
                            artikl.Item("RabatIznos") = Math.Round(CDec(artikl.Item("Rabat")) * CDec(artikl.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            artikl.Item("NabavaIznos") = Math.Round(CDec(artikl.Item("NabCijena")) * CDec(artikl.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            artikl.Item("RabatIznos") = CDec(artikl.Item("Rabat")) * CDec(artikl.Item("Kolicina"))
                            artikl.Item("NabavaIznos") = CDec(artikl.Item("NabCijena")) * CDec(artikl.Item("Kolicina"))
                        End If

                        For i As Int32 = 1 To 10
                            artikl.Item("Dodatno" & i.ToString) = .Item("Dodatno" & i.ToString)
                        Next
                        m_Tablica.Rows.Add(artikl)
                    End While
                    .Close()
                End With
                Call UcitajERacunDodatno(naredba, m_IDFakture)

                '==================== UCITAJ datoteke
                SQL_naredba = "SELECT ID, [FileName] FROM FakturePrivitci WHERE IDFaktura = " + m_IDFakture.ToString
                If _Sustav = 1 Then SQL_naredba = SQL_naredba.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                naredba.CommandText = SQL_naredba
                ' CloseConnection makes closing this reader also close veza. For that reason, this
                ' must stay the last query run on the connection in this method.
                dr = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                With dr

                    While .Read
                        artikl = _TablicaDatoteke.NewRow
                        ' Columns are copied by position: 0 is ID and 1 is FileName, in the order
                        ' the SELECT lists them.
                        artikl(0) = .Item(0)
                        artikl(1) = .Item(1)
                        _TablicaDatoteke.Rows.Add(artikl)
                    End While
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                ' This value is taken after the explicit handler call on the line above. Moving it
                ' earlier would capture m_SveUkupno as it was before that call.
                m_StariSveUkupno = m_SveUkupno
            End Try
        End Using
    End Function

End Class
