' Loads offer line items into the DataTable m_Tablica from SQLite, either by copying an existing
' offer or by collecting the items of one or more delivery notes, and releases the instance's
' resources on disposal. Each loader first reads one header row to set the partner, comment and
' related fields, and decides from its date whether money columns must be divided by a fixed
' divisor inside the SQL. It then maps every reader row into a new DataRow, derives the amounts,
' and appends the rows numbered 1, 2, 3 in query order. When StriktnoRacunanje is on, each derived
' amount is rounded with the company decimal settings; otherwise it is kept unrounded. The mjenjam
' flag stays True for the whole load and is cleared in Finally before the row-changed handler is
' run once.
Imports System.ComponentModel
Imports System.Data.SQLite

Partial Public Class NovaInoPonuda
    Implements System.IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' True only while a loader is filling m_Tablica; each loader clears it in its Finally block,
    ''' so it is False again even after an exception.
    ''' </summary>
    Private mjenjam As Boolean

    ''' <summary>
    ''' Refreshed only at the end of UcitajPonuduLIKE, from kGlavna.ValutaJeManjaOdOSnovne, and only
    ''' when _IDValuta is above -1.
    ''' </summary>
    Private _ValutaJeManjaOdOsnovne As Boolean

    ''' <summary>
    ''' Key under which this instance is listed in kGlavna.IntegeriPonude; Dispose takes it out of
    ''' that collection.
    ''' </summary>
    Private _MojID As String

    ''' <summary>
    ''' The disposing argument is never checked. Cleanup runs once, guarded by disposedValue: it
    ''' disposes the table, removes _MojID from the shared collection if present, then disposes
    ''' _UnosProdajeRate when it exists.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Me.m_Tablica.Dispose()
            If kGlavna.IntegeriPonude.Contains(Me._MojID) Then
                kGlavna.IntegeriPonude.Remove(Me._MojID)
            End If
            If Not Me._UnosProdajeRate Is Nothing Then
                Me._UnosProdajeRate.Dispose()
            End If
        End If
        ' Set outside the If, so a second call does nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Public Function UcitajPonuduLIKE(ID_LIKE As Integer) As Integer
        Dim zatreceEuro As Boolean
        Me.Uredi = 0

        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Me.mjenjam = True
                c.Open()

                Dim SqlUpit As String = String.Empty

                ' SingleRow, because only the header of one offer is needed here.
                Dim cmdSelect As New SQLiteCommand("SELECT Partner, Odgoda, Komentar, IspisJezik, IDValuta, Datum FROM Ponude WHERE ID = @ID", c)
                cmdSelect.Parameters.AddWithValue("@ID", ID_LIKE)
                Dim rdr As SQLiteDataReader = cmdSelect.ExecuteReader(CommandBehavior.SingleRow)

                If rdr.Read Then
                    With rdr
                        ' Partner and Odgoda are read with GetInt32 and no null check, so a NULL
                        ' in either column raises an error that ends in the Catch.
                        Me.Partner = .GetInt32(0)
                        Me.m_Odgoda = .GetInt32(1)

                        ' Komentar, IspisJezik and IDValuta keep their previous values when the
                        ' column is NULL.
                        If Not .IsDBNull(2) Then
                            Me._Komentar = .GetString(2)
                        End If
                        If Not .IsDBNull(3) Then
                            Me._IspisJezik = .GetInt32(3)
                        End If
                        If Not .IsDBNull(4) Then
                            Me._IDValuta = .GetInt32(4)
                        End If
                        Dim DatumIzBaze As Date = CDate(.Item("Datum"))
                        ' The stored date must be earlier than the cut-off year and this offer's
                        ' _Datum later than it. Because And does not short-circuit,
                        ' kGlavna.UcitajEuroIzKune() is called even when a year test fails. If no
                        ' header row is found, zatreceEuro stays False.
                        zatreceEuro = DatumIzBaze.Year < 2023 And Me._Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()

                    End With
                End If
                ' The reader must be closed before the same command runs again on the same
                ' connection.
                rdr.Close()


                'SA filterom
                cmdSelect.CommandText = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, (SELECT Naziv FROM PonudaArtikliIno WHERE IDPonuda = @ID AND IDPonudaArtikal = IDArtikal) AS OriginalNaziv, (SELECT DodatniTekst FROM PonudaArtikliIno WHERE IDPonuda = @ID AND IDPonudaArtikal = IDArtikal) AS OriginalDodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID WHERE IDPonuda = @ID ORDER BY rbr"
                ' The converting query keeps the column names and order of the plain one, so the
                ' mapping below is the same for both. Only money columns are divided and rounded
                ' to 2 places, for example 75.345 becomes 10.00. Quantities, percentages and the
                ' tax rate pass through unchanged. The two subqueries return the PonudaArtikliIno
                ' name and text for the same offer and item, or NULL when there is none.
                If zatreceEuro Then
                    cmdSelect.CommandText = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, (SELECT Naziv FROM PonudaArtikliIno WHERE IDPonuda = @ID AND IDPonudaArtikal = IDArtikal) AS OriginalNaziv, (SELECT DodatniTekst FROM PonudaArtikliIno WHERE IDPonuda = @ID AND IDPonudaArtikal = IDArtikal) AS OriginalDodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID WHERE IDPonuda = @ID ORDER BY rbr"
                End If

                ' With CloseConnection, closing this reader also closes the connection.
                rdr = cmdSelect.ExecuteReader(CommandBehavior.CloseConnection)

                Dim red As DataRow = Nothing
                ' Rows are renumbered 1, 2, 3 in rbr order, replacing the stored rbr.
                Dim iRb As Integer = 1
                With rdr
                    Do While .Read
                        red = Me.m_Tablica.NewRow
                        red.Item("IDArtikal") = .Item("IDArtikal")
                        red.Item("Sifra") = .Item("Sifra")
                        red.Item("Naziv") = .Item("Naziv")
                        red.Item("Mjera") = .Item("Mjera")
                        red.Item("TBP") = .Item("TBP")
                        red.Item("PorezStopa") = .Item("PorezStopa")
                        red.Item("CijenaNabava") = .Item("CijenaNabava")

                        red.Item("Ukupno") = .Item("Ukupno")
                        red.Item("PorezIznos") = .Item("PorezIznos")
                        ' Strict mode rounds prices and amounts to PonudaCijenaDecimala using the
                        ' ZaokruzivanjeDecimala midpoint mode. Quantity is rounded to
                        ' PonudaKolicinaDecimala with the default mode, because no mode is passed.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            red.Item("Kolicina") = Math.Round(CDec(.Item("Kolicina")), bOpcijeTvrtka.PonudaKolicinaDecimala)
                            ' Net amount is the stored total minus its tax, for example 125 − 25 =
                            ' 100.
                            red.Item("IznosMinusPopust") = Math.Round(CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("RabatPosto") = .Item("RabatPosto")
                            red.Item("PopustPosto") = .Item("SkontoPosto")
                            red.Item("Popust") = Math.Round(CDec(.Item("Skonto")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("DodatniTekst") = .Item("DodatniTekst")

                            red.Item("Iznos") = Math.Round(CDec(red.Item("IznosMinusPopust")) + CDec(red.Item("Popust")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' The unit price is rebuilt from the stored totals, not from the
                            ' stored Cijena. For example, with Ukupno 125, PorezIznos 25, Skonto
                            ' 10 and Kolicina 4, IznosMinusPopust is 100, Iznos is 110 and Cijena
                            ' is 27.5. The divisor is the unrounded stored quantity. A zero
                            ' quantity keeps the stored Cijena instead.
                            red.Item("Cijena") = Math.Round(If(CDec(.Item("Kolicina")) = 0D, CDec(.Item("Cijena")), CDec(red.Item("Iznos")) / CDec(.Item("Kolicina"))), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("Rabat") = Math.Round(CDec(.Item("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' NabCijena is rebuilt as Cijena plus Rabat, and the stored NabCijena
                            ' column is not used. Continuing the example above with Rabat 2.5:
                            ' NabCijena is 30, RabatIznos is 10 and NabavaIznos is 120.
                            red.Item("NabCijena") = Math.Round(CDec(red.Item("Cijena")) + CDec(red.Item("Rabat")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("rbr") = .Item("rbr")

                            red.Item("artikal") = .Item("artikal")
                            ' These products use the rounded quantity already written to the row,
                            ' while Cijena above was divided by the stored quantity.
                            red.Item("RabatIznos") = Math.Round(CDec(red.Item("Rabat")) * CDec(red.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("NabavaIznos") = Math.Round(CDec(red.Item("NabCijena")) * CDec(red.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            ' Same formulas without rounding, so Cijena can carry many decimals.
                            ' For example, Iznos 100 with Kolicina 3 gives 33.333…
                            red.Item("Kolicina") = CDec(.Item("Kolicina"))
                            red.Item("IznosMinusPopust") = CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos"))
                            red.Item("RabatPosto") = .Item("RabatPosto")
                            red.Item("PopustPosto") = .Item("SkontoPosto")
                            red.Item("Popust") = .Item("Skonto")

                            red.Item("Iznos") = CDec(red.Item("IznosMinusPopust")) + CDec(red.Item("Popust"))
                            red.Item("Cijena") = If(CDec(.Item("Kolicina")) = 0D, CDec(.Item("Cijena")), CDec(red.Item("Iznos")) / CDec(.Item("Kolicina")))
                            red.Item("Rabat") = CDec(.Item("Rabat"))
                            red.Item("NabCijena") = CDec(red.Item("Cijena")) + CDec(red.Item("Rabat"))
                            red.Item("DodatniTekst") = .Item("DodatniTekst")
                            red.Item("rbr") = .Item("rbr")

                            red.Item("artikal") = .Item("artikal")
                            red.Item("RabatIznos") = CDec(red.Item("Rabat")) * CDec(red.Item("Kolicina"))
                            red.Item("NabavaIznos") = CDec(red.Item("NabCijena")) * CDec(red.Item("Kolicina"))
                        End If


                        ' Written again after both branches with the same value.
                        red.Item("DodatniTekst") = .Item("DodatniTekst")


                        ' Falls back to the row's own name when there is no PonudaArtikliIno row
                        ' or its name is NULL. NazivOsnovni is never left empty because of a
                        ' missing row.
                        If Not IsDBNull(.Item("OriginalNaziv")) Then
                            red.Item("NazivOsnovni") = .Item("OriginalNaziv")
                        Else
                            red.Item("NazivOsnovni") = red.Item("Naziv")

                        End If
                        ' Same fallback for the additional text.
                        If Not IsDBNull(.Item("OriginalDodatniTekst")) Then
                            red.Item("DodatniTekstOsnovni") = .Item("OriginalDodatniTekst")
                        Else
                            red.Item("DodatniTekstOsnovni") = red.Item("DodatniTekst")

                        End If

                        ' Overwrites the rbr copied in either branch with the running number.
                        red.Item("rbr") = iRb
                        Dim jDodatno As Integer = 1
                        ' Runs exactly ten times, copying Dodatno1 to Dodatno10. The table must
                        ' have these columns. They are NULL when the left join found no extra row.
                        Do
                            red.Item("Dodatno" & jDodatno.ToString) = .Item("Dodatno" & jDodatno.ToString)
                            jDodatno += 1
                        Loop Until jDodatno > 10
                        iRb += 1
                        Me.m_Tablica.Rows.Add(red)
                    Loop
                    ' Closing the reader here also closes the connection, because of
                    ' CloseConnection.
                    rdr.Close()
                End With
                'reset Vrijednosti
                If Me._IDValuta > -1 Then Me._ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(Me._IDValuta)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Runs even after an error. The flag is cleared before the row-changed handler is
                ' called once with a null row and the Add action. Then RedoviValuteZaArtikle runs,
                ' which the delivery-note loader does not call.
                Me.mjenjam = False
                Me.m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                Me.RedoviValuteZaArtikle()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Builds the items from one or more delivery notes. The header comes only from the first
    ''' element of indexiDostavnica, so an empty array fails with an index error that ends in the
    ''' Catch. SustavDostavnica = 1 switches every table name to the retail set, and Grupiraj merges
    ''' matching lines.
    ''' </summary>
    Public Function UcitajFakturuIzDostavnica(indexiDostavnica() As Integer, SustavDostavnica As Integer, Grupiraj As Boolean) As Integer
        Dim zatreceEuro As Boolean
        Me.Uredi = 0

        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Me.mjenjam = True
                c.Open()

                Dim SqlUpit As String = String.Empty

                Dim cmdSelect As New SQLiteCommand(SqlUpit, c)
                Dim rdr As SQLiteDataReader


                ' The returned text is placed directly after IN in both queries, so it must form a
                ' valid SQL value list.
                Dim indexiDostavnicaIN As String = DajIndexiSqlIn(indexiDostavnica)


                ' The ID is concatenated into the SQL text. The Replace below changes only the
                ' table name, the only place the text Dostavnice occurs.
                SqlUpit = "SELECT Partner, BrojDodatno, Komentar, Datum  FROM Dostavnice WHERE ID = " & indexiDostavnica(0).ToString
                If SustavDostavnica = 1 Then
                    SqlUpit = SqlUpit.Replace("Dostavnice", "DostavniceMalo")
                End If
                cmdSelect.CommandText = SqlUpit
                rdr = cmdSelect.ExecuteReader(CommandBehavior.SingleRow)

                If rdr.Read Then
                    With rdr
                        Me.Partner = .GetInt32(0)
                        ' Delivery notes carry no Odgoda, so it is set to 0.
                        Me.m_Odgoda = 0
                        ' ToString turns DBNull into an empty string, so NULL or empty values
                        ' leave _BrojDodatno and _Komentar unchanged.
                        If .Item(1).ToString.Length > 0 Then
                            Me._BrojDodatno = .GetString(1)
                        End If
                        If .Item(2).ToString.Length > 0 Then
                            Me._Komentar = .GetString(2)
                        End If
                        Dim DatumIzBaze As Date = CDate(.Item("Datum"))
                        ' Same conversion rule as for offers, judged by the first delivery note's
                        ' date only.
                        zatreceEuro = DatumIzBaze.Year < 2023 And Me._Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()

                    End With
                End If
                rdr.Close()


                ' Rows equal in every GROUP BY column are merged, with tax, quantity and total
                ' summed. For example, two notes with 3 pieces each of one item at the same price
                ' and extras give one row with Kolicina 6. A different price keeps the rows
                ' separate. DodatniTekst is not grouped, so SQLite takes a value from one row of
                ' the group. ID comes from the first line with the same Sifra.
                If Grupiraj Then
                    SqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, SUM(PorezIznos) AS PorezIznos, SUM(Kolicina) AS Kolicina, SUM(Ukupno) AS Ukupno, artikal, DodatniTekst, Skonto, SkontoPosto, (SELECT(ID) FROM DostavnicaArtikli t2 WHERE IDDostavnica IN " & indexiDostavnicaIN & " AND t1.Sifra = t2.Sifra LIMIT 1) AS ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli t1 LEFT OUTER JOIN DostavnicaArtikliDodatno ON t1.ID = DostavnicaArtikliDodatno.ID WHERE IDDostavnica IN " & indexiDostavnicaIN & " GROUP BY  IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, artikal, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  ORDER BY Naziv"
                    If zatreceEuro Then
                        ' Sums are divided after summing, so the rounding to 2 places happens
                        ' once, on the group total.
                        SqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((SUM(PorezIznos)/7.5345),2) AS PorezIznos, SUM(Kolicina) AS Kolicina, round((SUM(Ukupno)/7.5345),2) AS Ukupno, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, (SELECT(ID) FROM DostavnicaArtikli t2 WHERE IDDostavnica IN " & indexiDostavnicaIN & " AND t1.Sifra = t2.Sifra LIMIT 1) AS ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli t1 LEFT OUTER JOIN DostavnicaArtikliDodatno ON t1.ID = DostavnicaArtikliDodatno.ID WHERE IDDostavnica IN " & indexiDostavnicaIN & " GROUP BY  IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, artikal, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  ORDER BY Naziv"
                    End If
                Else
                    ' Without grouping, each line is kept, ordered by delivery note and then by
                    ' its rbr.
                    SqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, DostavnicaArtikli.ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID WHERE IDDostavnica IN " & indexiDostavnicaIN & "  ORDER BY IDDostavnica,rbr"
                    If zatreceEuro Then
                        SqlUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, DostavnicaArtikli.ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID WHERE IDDostavnica IN " & indexiDostavnicaIN & "  ORDER BY IDDostavnica,rbr"
                    End If
                End If
                ' Replace works on substrings, so DostavnicaArtikliDodatno and the qualified
                ' DostavnicaArtikli.ID also become their DostavnicaMaloArtikli forms.
                If SustavDostavnica = 1 Then
                    SqlUpit = SqlUpit.Replace("DostavnicaArtikli", "DostavnicaMaloArtikli")
                End If
                cmdSelect.CommandText = SqlUpit
                ' Default behaviour; the connection is closed by the Using block.
                rdr = cmdSelect.ExecuteReader

                Dim red As DataRow = Nothing
                Dim iRb As Integer = 1
                With rdr
                    Do While .Read
                        red = Me.m_Tablica.NewRow
                        red.Item("IDArtikal") = .Item("IDArtikal")
                        red.Item("Sifra") = .Item("Sifra")
                        red.Item("Naziv") = .Item("Naziv")
                        red.Item("Mjera") = .Item("Mjera")
                        red.Item("TBP") = .Item("TBP")
                        red.Item("PorezStopa") = .Item("PorezStopa")
                        red.Item("CijenaNabava") = .Item("CijenaNabava")
                        ' These columns are copied as stored in both branches, so Ukupno,
                        ' PorezIznos and Popust stay unrounded even in strict mode.
                        red.Item("PorezIznos") = .Item("PorezIznos")
                        red.Item("DodatniTekst") = .Item("DodatniTekst")
                        red.Item("RabatPosto") = .Item("RabatPosto")
                        red.Item("PopustPosto") = .Item("SkontoPosto")
                        red.Item("artikal") = .Item("artikal")
                        red.Item("Ukupno") = .Item("Ukupno")
                        red.Item("Popust") = .Item("Skonto")

                        ' Unlike the offer loader, the stored Cijena is used as the unit price,
                        ' and the Faktura decimal settings apply.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            red.Item("Kolicina") = Math.Round(CDec(.Item("Kolicina")), bOpcijeTvrtka.FakturaKolicinaDecimala)
                            red.Item("Cijena") = Math.Round(CDec(.Item("Cijena")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("Rabat") = Math.Round(CDec(.Item("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("NabCijena") = Math.Round(CDec(red.Item("Cijena")) + CDec(red.Item("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                            ' Iznos multiplies the unrounded stored price and quantity and rounds
                            ' only the product. For example, Cijena 2.5 and Kolicina 4 give 10.
                            ' With Rabat 0.5, NabCijena is 3, RabatIznos is 2 and NabavaIznos is
                            ' 12.
                            red.Item("Iznos") = Math.Round(CDec(.Item("Cijena")) * CDec(.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' Taken from the stored totals, so here Iznos and IznosMinusPopust
                            ' come from different sources.
                            red.Item("IznosMinusPopust") = Math.Round(CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                            red.Item("RabatIznos") = Math.Round(CDec(red.Item("Rabat")) * CDec(red.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red.Item("NabavaIznos") = Math.Round(CDec(red.Item("NabCijena")) * CDec(red.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            red.Item("Kolicina") = CDec(.Item("Kolicina"))
                            red.Item("IznosMinusPopust") = CDec(.Item("Ukupno")) - CDec(.Item("PorezIznos"))
                            red.Item("Cijena") = CDec(.Item("Cijena"))
                            red.Item("Rabat") = CDec(.Item("Rabat"))

                            red.Item("NabCijena") = CDec(red.Item("Cijena")) + CDec(red.Item("Rabat"))
                            red.Item("Iznos") = CDec(.Item("Cijena")) * CDec(.Item("Kolicina"))
                            red.Item("RabatIznos") = CDec(red.Item("Rabat")) * CDec(red.Item("Kolicina"))
                            red.Item("NabavaIznos") = CDec(red.Item("NabCijena")) * CDec(red.Item("Kolicina"))
                        End If

                        ' Running number in query order: by name when grouped, otherwise by
                        ' delivery note and rbr.
                        red.Item("rbr") = iRb

                        Dim jDodatno As Integer = 1
                        Do
                            red.Item("Dodatno" & jDodatno.ToString) = .Item("Dodatno" & jDodatno.ToString)
                            jDodatno += 1
                        Loop Until jDodatno > 10
                        iRb += 1
                        Me.m_Tablica.Rows.Add(red)
                    Loop
                    rdr.Close()
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Only the flag and the row-changed handler run here; _ValutaJeManjaOdOsnovne and
                ' the currency rows are left as they were.
                Me.mjenjam = False
                Me.m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function

#Region "HELPER funkcije"
#End Region

End Class
