' Builds a new invoice's header and line table from an existing offer or from one or more delivery
' notes, and checks whether the invoice number is the next free one. Both loaders follow the same
' path. They read the source header to fill partner, extra number, comment and payment fields,
' then read the source lines into m_Tablica. While rows are added the mjenjam flag is held True,
' and at the end the row-changed handler is invoked once. When the source's year is below the year
' test and the invoice's year above it, and kGlavna.UcitajEuroIzKune is set, the SQL divides money
' columns by 7.5345 and rounds them to two places.
Imports System.Data.SQLite
Imports Baza.Tipovi
Imports ExcelExportLib

Imports System.ComponentModel
Imports System.Text
Imports Baza.Jezik
Imports Baza.clsRevizija
Imports Baza.Validacija

Partial Public Class NovaFaktura
    Inherits Object
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Fills this invoice from the offer whose ID is given and remembers that ID in m_PonudaID.
    ''' Uredi is reset to 0 before loading. Any exception is shown in a message box rather than
    ''' raised, and the Finally block still runs the row-changed handler. Lines are appended to
    ''' m_Tablica, so rows already in the table stay in place.
    ''' </summary>
    Public Function UcitajFakturuIzPonude(ID_Fakture As Integer) As Integer
        Uredi = 0
        Using kon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                m_PonudaID = ID_Fakture
                mjenjam = True

                kon.Open()
                Dim mIDArtikana As String = String.Empty
                Dim qr As New SQLiteCommand("SELECT Partner, Odgoda, BrojDodatno, Komentar, Model, PozivBroj, Datum " &
                                            " FROM Ponude WHERE ID = @ID", kon)
                qr.Parameters.AddWithValue("@ID", ID_Fakture)
                Dim rdr As SQLiteDataReader
                ' SingleRow is enough because the lookup is by the offer's ID. If no offer
                ' matches, the header fields keep their current values and prikaziEur stays False.
                rdr = qr.ExecuteReader(CommandBehavior.SingleRow)
                Dim prikaziEur As Boolean
                If rdr.Read Then
                    With rdr
                        Partner = .GetInt32(0)
                        ' Only the delay is reset, and only when the company option asks for it.
                        ' The Odgoda column is selected but not read here.
                        If bOpcijeTvrtka.FakturaPonudaOdgodaNula Then m_Odgoda = 0
                        If Not rdr.IsDBNull(2) Then _BrojDodatno = .GetString(2)
                        If bOpcijeTvrtka.FakturaPonudaKomentar AndAlso Not rdr.IsDBNull(3) Then _Komentar = .GetString(3)
                        ' With the option on, the offer's model and reference number are copied.
                        ' Otherwise provjeriPozivNaBroj builds them for this invoice.
                        If bOpcijeTvrtka.FakturaPonudaPozivNaBroj Then
                            If Not rdr.IsDBNull(4) Then _Model = .GetString(4)
                            If Not rdr.IsDBNull(5) Then _PozivNaBroj = .GetString(5)
                        Else
                            provjeriPozivNaBroj()
                        End If
                        Dim zDatum As Date = rdr.Item("Datum")
                        ' The offer's own date is compared with the invoice's _Datum, which must
                        ' already be set. Both year conditions and the global flag must hold, so
                        ' an offer and an invoice from the same year never switch to the divided
                        ' query.
                        prikaziEur = zDatum.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                    End With
                End If
                rdr.Close()

                Dim sqlUpit As String = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena," &
                    " Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto," &
                    " Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 " &
                    " FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID " &
                    " WHERE IDPonuda = @ID ORDER BY rbr"

                If prikaziEur Then
                    ' Same columns as the query above, but each money column is divided and
                    ' rounded in SQL. For example, Cijena 75.345 becomes 10.00. Quantity and
                    ' percentage columns are left as stored.
                    sqlUpit = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto," &
                    " round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto," &
                    " Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 " &
                    " FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID " &
                    " WHERE IDPonuda = @ID ORDER BY rbr"
                End If
                qr.CommandText = sqlUpit
                ' CloseConnection closes kon as soon as this reader is closed. The second reader
                ' reuses qr, so the @ID parameter still applies.
                rdr = qr.ExecuteReader(CommandBehavior.CloseConnection)
                Dim novired As DataRow = Nothing
                Dim i As Integer = 1
                With rdr
                    Do While .Read
                        novired = m_Tablica.NewRow
                        novired.Item("IDArtikal") = .Item("IDArtikal")
                        novired.Item("Sifra") = .Item("Sifra")
                        novired.Item("Naziv") = .Item("Naziv")
                        novired.Item("Mjera") = .Item("Mjera")
                        novired.Item("TBP") = .Item("TBP")
                        novired.Item("PorezStopa") = .Item("PorezStopa")
                        novired.Item("CijenaNabava") = .Item("CijenaNabava")
                        novired.Item("DodatniTekst") = .Item("DodatniTekst")
                        novired.Item("PorezIznos") = .Item("PorezIznos")
                        novired.Item("Kolicina") = .Item("Kolicina")
                        novired.Item("Cijena") = CType(.Item("Cijena"), Decimal)
                        novired.Item("Rabat") = .Item("Rabat")
                        ' The price before rebate is rebuilt from the net price plus the per-unit
                        ' rebate. For example, Cijena 90 and Rabat 10 give NabCijena 100.
                        novired.Item("NabCijena") = CType(.Item("Cijena"), Decimal) + CType(.Item("Rabat"), Decimal)       'dodano 6.11.06
                        ' For example, Cijena 90 and Kolicina 3 give Iznos 270. Both values come
                        ' from the reader, so under prikaziEur they are already divided.
                        novired.Item("Iznos") = CType(.Item("Cijena"), Decimal) * CType(.Item("Kolicina"), Decimal)     '23.02.09.
                        novired.Item("RabatPosto") = .Item("RabatPosto")
                        novired.Item("PopustPosto") = .Item("SkontoPosto")
                        novired.Item("Popust") = .Item("Skonto")
                        ' The amount without tax is the line total minus its tax. For example,
                        ' Ukupno 125 and PorezIznos 25 give 100.
                        novired.Item("IznosMinusPopust") = CType(.Item("Ukupno"), Decimal) - CType(.Item("PorezIznos"), Decimal)
                        novired.Item("Ukupno") = .Item("Ukupno")
                        novired.Item("rbr") = .Item("rbr")
                        novired.Item("artikal") = .Item("artikal")

                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' Under strict calculation, per-line totals are rounded to the
                            ' company's price decimals using its midpoint mode. For example, Rabat
                            ' 0.333 × Kolicina 3 = 0.999 becomes 1.00 with two decimals.
                            novired.Item("RabatIznos") = Math.Round(CType(novired.Item("Rabat"), Decimal) * CType(novired.Item("Kolicina"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                            novired.Item("NabavaIznos") = Math.Round(CType(novired.Item("NabCijena"), Decimal) * CType(novired.Item("Kolicina"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                        Else
                            novired.Item("RabatIznos") = CType(novired.Item("Rabat"), Decimal) * CType(novired.Item("Kolicina"), Decimal) '22.08.09.
                            novired.Item("NabavaIznos") = CType(novired.Item("NabCijena"), Decimal) * CType(novired.Item("Kolicina"), Decimal)   '23.02.09.
                        End If


                        ' This overwrites the rbr copied from the offer. Lines are numbered 1, 2,
                        ' 3… in the order the query returns them, which is the offer's rbr order.
                        novired.Item("rbr") = i
                        For ii As Integer = 1 To 10
                            ' Copies the ten optional extra columns. They come from a left join,
                            ' so they are DBNull when an offer line has no extra row.
                            novired.Item("Dodatno" & ii.ToString) = .Item("Dodatno" & ii.ToString)
                        Next
                        i += 1
                        m_Tablica.Rows.Add(novired)
                    Loop
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' The flag is cleared first, and then the row-changed handler runs once with a
                ' null row and the Add action. This happens even after an exception, so totals
                ' reflect whatever rows were loaded.
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try

        End Using
    End Function

    '' Pomocne varijable za Dostavnice

    ReadOnly Property IndexiDostavnice As Integer()
        Get
            ' Holds the delivery-note IDs passed to the last UcitajFakturuIzDostavnica call.
            ' Before such a call it is whatever the field was initialised to.
            Return _IndexiDostavnice
        End Get
    End Property

    '' Postavlja se kada se fakturira dostavnica
    '' Inace je false
    Property JeDostavnica() As Boolean
        Get
            Return _JeDostavnica
        End Get
        Set(value As Boolean)
            _JeDostavnica = value
        End Set
    End Property


    ''' <summary>
    ''' Fills this invoice from the delivery notes whose IDs are given. SustavDostavnica 1 selects
    ''' the tables with Malo in their names; any other value selects the plain tables. With
    ''' Grupiraj, identical lines from all notes are merged into one with summed quantity, tax and
    ''' total. Without it, every note line becomes an invoice line. Errors are shown in a message
    ''' box, and the handler still runs at the end.
    ''' </summary>
    Function UcitajFakturuIzDostavnica(ByVal indexiDostavnica() As Integer, ByVal SustavDostavnica As Integer, ByVal Grupiraj As Boolean) As Integer
        _IndexiDostavnice = indexiDostavnica
        JeDostavnica = True
        _SustavDostavnica = SustavDostavnica
        Uredi = 0
        Using kon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                kon.Open()
                Dim sqlUpit As String = String.Empty
                Dim qr As New SQLiteCommand(sqlUpit, kon)
                Dim rdr As SQLiteDataReader
                ' The text returned here is placed directly after IN in both queries, so it must
                ' be a complete SQL list for the given IDs.
                Dim mdIndexi As String = DajIndexiSqlIn(indexiDostavnica)
                sqlUpit = "SELECT Partner, BrojDodatno, Komentar, Datum " &
                    " FROM Dostavnice WHERE ID IN " & mdIndexi
                ' Swaps the header table for SustavDostavnica 1. The SQL is otherwise the same.
                If _SustavDostavnica = 1 Then sqlUpit = sqlUpit.Replace("Dostavnice", "DostavniceMalo")
                qr.CommandText = sqlUpit
                rdr = qr.ExecuteReader

                Dim ucitano As Boolean
                Dim prikaziEurZaDostavnicu As Boolean
                With rdr
                    Do While .Read
                        ' Partner, extra number, currency test and dispatch date are taken from
                        ' the first header row the reader returns. There is no ORDER BY, so which
                        ' note that is depends on the database.
                        If ucitano = False Then
                            ucitano = True
                            Partner = .GetInt32(0)
                            If bOpcijeTvrtka.FakturaDostavnicaOdgodaNula Then m_Odgoda = 0
                            ' ToString on a DBNull is empty, so a missing BrojDodatno leaves
                            ' _BrojDodatno unchanged instead of failing in GetString.
                            If .Item(1).ToString.Length > 0 Then _BrojDodatno = .GetString(1)
                            Dim zDatum As Date = rdr.Item("Datum")
                            prikaziEurZaDostavnicu = zDatum.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                            ' Column 3 is Datum, so the dispatch date is the date of that same
                            ' first note.
                            _DatumOtpreme = .GetDateTime(3)
                        End If
                        If bOpcijeTvrtka.FakturaDostavnicaKomentar _
                            AndAlso .Item("Komentar").ToString.Length > 0 Then
                            ' The first non-empty comment is taken. Later ones are appended on new
                            ' lines only when the summing option is on; otherwise they are
                            ' dropped. For example, with three notes commented A, empty and C, the
                            ' option gives "A", new line, "C", and without it just "A".
                            If _Komentar.Length = 0 Then
                                _Komentar = .GetString(2)
                            ElseIf bOpcijeTvrtka.FakturaDostavnicaKomentarZbirno Then
                                _Komentar &= vbNewLine & .GetString(2)
                            End If
                        End If
                    Loop
                End With
                rdr.Close()

                If Grupiraj Then

                    ' Lines agreeing on every grouped column merge, and PorezIznos, Kolicina and
                    ' Ukupno are summed. Lines that differ in price, rebate or any extra column
                    ' stay separate. ID comes from the subquery as the first line ID with the same
                    ' Sifra among the chosen notes, and rows are ordered by name.
                    sqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, SUM(PorezIznos) AS PorezIznos, 
                                                    SUM(Kolicina) AS Kolicina, SUM(Ukupno) AS Ukupno, artikal, DodatniTekst, Skonto, SkontoPosto, 
                                                    (SELECT ID FROM DostavnicaArtikli t2 
                                                    WHERE IDDostavnica IN " & mdIndexi & " AND t1.Sifra = t2.Sifra LIMIT 1) AS ID, 
                                                    Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli t1 LEFT OUTER JOIN DostavnicaArtikliDodatno ON t1.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & mdIndexi & "
                                                    GROUP BY  IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, artikal, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  ORDER BY Naziv"
                    If prikaziEurZaDostavnicu Then
                        ' In the grouped divided query, the sums are formed first and rounded once
                        ' after dividing, so per-line rounding does not add up.
                        sqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((SUM(PorezIznos)/7.5345),2) AS PorezIznos, 
                                                    SUM(Kolicina) AS Kolicina, round((SUM(Ukupno)/7.5345),2) AS Ukupno, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, 
                                                    (SELECT ID FROM DostavnicaArtikli t2 
                                                    WHERE IDDostavnica IN " & mdIndexi & " AND t1.Sifra = t2.Sifra LIMIT 1) AS ID, 
                                                    Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli t1 LEFT OUTER JOIN DostavnicaArtikliDodatno ON t1.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & mdIndexi & "
                                                    GROUP BY  IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, artikal, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  ORDER BY Naziv"
                    End If
                Else

                    ' Without grouping, lines keep their own ID and are ordered by note ID and
                    ' then by each note's rbr.
                    sqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, 
                                                    artikal, DodatniTekst, Skonto, SkontoPosto, DostavnicaArtikli.ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, 
                                                    Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & mdIndexi & "
                                                    ORDER BY IDDostavnica,rbr"
                    If prikaziEurZaDostavnicu Then
                        sqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, 
                                                    artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, DostavnicaArtikli.ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, 
                                                    Dodatno7, Dodatno8, Dodatno9, Dodatno10 
                                                    FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID 
                                                    WHERE IDDostavnica IN " & mdIndexi & "
                                                    ORDER BY IDDostavnica,rbr"
                    End If
                End If

                ' Replace works on substrings, so DostavnicaArtikliDodatno also becomes
                ' DostavnicaMaloArtikliDodatno. The subquery table t2 is renamed too.
                If _SustavDostavnica = 1 Then sqlUpit = sqlUpit.Replace("DostavnicaArtikli", "DostavnicaMaloArtikli")

                qr.CommandText = sqlUpit
                rdr = qr.ExecuteReader

                Dim novired As DataRow = Nothing
                Dim i As Integer = 1
                With rdr
                    Do While .Read
                        novired = m_Tablica.NewRow
                        novired.Item("IDArtikal") = .Item("IDArtikal")
                        novired.Item("Sifra") = .Item("Sifra")
                        novired.Item("Naziv") = .Item("Naziv")
                        novired.Item("Mjera") = .Item("Mjera")
                        novired.Item("TBP") = .Item("TBP")
                        novired.Item("PorezStopa") = .Item("PorezStopa")
                        novired.Item("CijenaNabava") = .Item("CijenaNabava")
                        novired.Item("PorezIznos") = .Item("PorezIznos")
                        novired.Item("DodatniTekst") = .Item("DodatniTekst")

                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' Quantity is rounded to the quantity decimals with Math.Round's
                            ' default midpoint mode, not the company's price rounding mode.
                            novired.Item("Kolicina") = Math.Round(CType(.Item("Kolicina"), Decimal), bOpcijeTvrtka.FakturaKolicinaDecimala)    '04.09.09.
                            novired.Item("Cijena") = Math.Round(CType(.Item("Cijena"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                            novired.Item("Rabat") = Math.Round(CType(.Item("Rabat"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                            ' NabCijena is built from the already rounded Cijena and Rabat and
                            ' then rounded again. For example, Cijena 9.996 and Rabat 0.004 round
                            ' to 10.00 and 0.00, giving 10.00.
                            novired.Item("NabCijena") = Math.Round(CType(novired.Item("Cijena"), Decimal) + CType(novired.Item("Rabat"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)    '06.11.06. 
                            novired.Item("RabatPosto") = .Item("RabatPosto")
                            ' Iznos uses the unrounded reader values, not the rounded Cijena and
                            ' Kolicina stored just above.
                            novired.Item("Iznos") = Math.Round(CType(.Item("Cijena"), Decimal) * CType(.Item("Kolicina"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                            novired.Item("PopustPosto") = .Item("SkontoPosto")
                            novired.Item("Popust") = .Item("Skonto")
                            novired.Item("IznosMinusPopust") = Math.Round(CType(.Item("Ukupno"), Decimal) - CType(.Item("PorezIznos"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                            novired.Item("Ukupno") = .Item("Ukupno")
                            novired.Item("artikal") = .Item("artikal")
                            novired.Item("RabatIznos") = Math.Round(CType(novired.Item("Rabat"), Decimal) * CType(novired.Item("Kolicina"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                            novired.Item("NabavaIznos") = Math.Round(CType(novired.Item("NabCijena"), Decimal) * CType(novired.Item("Kolicina"), Decimal), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) '22.08.09.
                        Else
                            novired.Item("Kolicina") = CType(.Item("Kolicina"), Decimal)
                            novired.Item("IznosMinusPopust") = CType(.Item("Ukupno"), Decimal) - CType(.Item("PorezIznos"), Decimal)
                            novired.Item("Cijena") = CType(.Item("Cijena"), Decimal)
                            novired.Item("Rabat") = CType(.Item("Rabat"), Decimal)
                            novired.Item("NabCijena") = CType(novired.Item("Cijena"), Decimal) + CType(novired.Item("Rabat"), Decimal)   '06.11.06.
                            novired.Item("RabatPosto") = .Item("RabatPosto")
                            novired.Item("PopustPosto") = .Item("SkontoPosto")
                            novired.Item("Popust") = .Item("Skonto")
                            novired.Item("Iznos") = CType(.Item("Cijena"), Decimal) * CType(.Item("Kolicina"), Decimal)
                            novired.Item("Ukupno") = .Item("Ukupno")
                            novired.Item("artikal") = .Item("artikal")
                            novired.Item("RabatIznos") = CType(novired.Item("Rabat"), Decimal) * CType(novired.Item("Kolicina"), Decimal) '22.08.09.
                            novired.Item("NabavaIznos") = CType(novired.Item("NabCijena"), Decimal) * CType(novired.Item("Kolicina"), Decimal) '22.08.09.
                        End If

                        ' Links each invoice line to its source delivery-note line. In grouped
                        ' mode this is the ID chosen by the subquery.
                        novired.Item("IDArtikalDostavnica") = .Item("ID")
                        ' Lines are renumbered sequentially from 1 across all notes, replacing
                        ' each note's own numbering.
                        novired.Item("rbr") = i

                        For ii As Integer = 1 To 10
                            novired.Item("Dodatno" & ii.ToString) = .Item("Dodatno" & ii.ToString)
                        Next

                        i += 1
                        m_Tablica.Rows.Add(novired)
                    Loop
                    .Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Returns True when m_Broj equals the next number for the invoice's system (_Sustav 0 or 1)
    ''' and year. If the query fails, the message is shown and sljedeci stays 0, so only m_Broj 0
    ''' would match.
    ''' </summary>
    Function provjeriBrojJeSljedeci() As Boolean
        Dim fiskalizacija As Boolean
        ' Without a fiscalisation object, the flag stays False and the database path is used.
        If Not kFiskalizacija Is Nothing Then
            If _Sustav = 0 Then
                fiskalizacija = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                fiskalizacija = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If

        Dim sljedeci As Integer
        If Not kFiskalizacija Is Nothing AndAlso
                kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso fiskalizacija Then
            ' With fiscalisation on for this system and a business unit set, the next number comes
            ' from the fiscalisation object for _Sustav and _Datum instead of the database.
            sljedeci = kFiskalizacija.DajBrojRacuna(_Sustav, _Datum)
        Else
            Using kon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    kon.Open()
                    ' Takes the highest Broj in the invoice's calendar year plus one. For example,
                    ' if that year's highest Broj is 41, the result is 42.
                    Dim sqlUpit As String = "SELECT MAX(Broj) +1 FROM Fakture" _
                            & " WHERE strftime('%Y',Datum) = '" & _Datum.Year.ToString & "'"
                    If _Sustav = 1 Then
                        sqlUpit = sqlUpit.Replace("Fakture", "FaktureMalo")
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            ' When numbering restarts from one for this system, only invoices on
                            ' or after the configured start date are counted. The same conditions
                            ' below decide whether @Datum is bound, so the text and parameters
                            ' must be changed together.
                            sqlUpit &= " AND Datum >= @Datum"
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            sqlUpit &= " AND Datum >= @Datum"
                        End If
                    End If
                    Dim qr As New SQLiteCommand(sqlUpit, kon)
                    If _Sustav = 1 Then
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            qr.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            qr.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                        End If
                    End If
                    Dim rez As Object
                    rez = qr.ExecuteScalar
                    ' No matching invoices makes MAX return NULL. The first number is then 1, or
                    ' _NumerStart when _Numeriranje is not 0.
                    If Not rez Is Nothing Then
                        If Not rez.Equals(DBNull.Value) Then
                            sljedeci = CInt(rez)
                        Else
                            If _Numeriranje = 0 Then
                                sljedeci = 1
                            Else
                                sljedeci = _NumerStart
                            End If
                        End If
                    Else
                        If _Numeriranje = 0 Then
                            sljedeci = 1
                        Else
                            sljedeci = _NumerStart
                        End If
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    kon.Close()
                End Try
            End Using
        End If

        ' For example, with sljedeci 42, m_Broj 42 gives True and m_Broj 43 gives False.
        provjeriBrojJeSljedeci = (m_Broj = sljedeci)
    End Function


End Class
