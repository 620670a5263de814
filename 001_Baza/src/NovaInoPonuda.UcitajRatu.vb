' Loads one installment of an installment sale from a local SQLite database into the article table
' m_Tablica, then rescales those articles so their totals match that installment's amount.
' UcitajRatu reads the installment parameters (amount, partner, delay, document total, installment
' count, optional name suffix) and the article lines stored for the plan, filling m_Tablica with
' line totals. PostelajArtikleZaProdajuNaRate depends on those fields and rows: it scales each
' row's prices by the installment's share of the document total and pushes any remaining
' difference between m_SveUkupno and the installment amount into the last row.
' bOpcijeTvrtka.StriktnoRacunanje picks between a path that rounds each value to the configured
' decimals and one that keeps full precision.
Partial Public Class NovaInoPonuda

    ''' <summary>
    ''' Total number of installments, read from BrojRata in UcitajRatu and substituted for the
    ''' &lt;RATA_UKUPNO&gt; placeholder in article names.
    ''' </summary>
    Private _UkupnoBrojRata As Integer

    Private Function PostelajArtikleZaProdajuNaRate() As Byte

        Dim dubPostoArtikal As Decimal
        ' The installment's share of the document total, in percent. For example, an installment
        ' of 250 on a document total of 1000 gives 250 / 10 = 25. A zero document total raises a
        ' DivideByZeroException here.
        dubPostoArtikal = _RataIznos / (_IznosDokumentaZaRatu / 100)

        Dim RedArtikla As DataRow = Nothing
        ' Rows are visited in table order because the last row is the one that absorbs any
        ' rounding remainder.
        For i As Integer = 0 To m_Tablica.Rows.Count - 1

            RedArtikla = m_Tablica.Rows(i)

            ' Appends the configured suffix to every article name after replacing the
            ' placeholders. For example, " (<RATA>/<RATA_UKUPNO>)" for installment 2 of 6 appends
            ' " (2/6)".
            If bArtikliNaziv And strArtikliNaziv.Length > 0 Then
                Dim naziv As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString()).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString())
                RedArtikla("Naziv") = RedArtikla("Naziv").ToString() & naziv
            End If

            ' Scales the stored NabCijena by the share. For example, 200 at 25 % becomes 50. The
            ' Rabat computed next is taken from this scaled value.
            RedArtikla("NabCijena") = (CDec(RedArtikla("NabCijena")) / 100) * dubPostoArtikal

            If bOpcijeTvrtka.StriktnoRacunanje Then
                ' RABAT ----------------------
                If CDec(RedArtikla("RabatPosto")) > 0 Then
                    ' Math.Round uses PonudaCijenaDecimala as the number of decimals and
                    ' ZaokruzivanjeDecimala as the midpoint mode. Every rounded value in both
                    ' methods follows the same pattern.
                    RedArtikla("Rabat") = Math.Round((CDec(RedArtikla("NabCijena")) / 100) * CDec(RedArtikla("RabatPosto")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)
                End If

                ' CIJENA ---------------------
                RedArtikla("Cijena") = Math.Round((CDec(RedArtikla("Cijena")) / 100) * dubPostoArtikal, CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                ' NABAVNA CIJENA ------------
                RedArtikla("NabCijena") = CDec(RedArtikla("Cijena")) + CDec(RedArtikla("Rabat"))

                ' RABAT POSTO ---------------
                If CDec(RedArtikla("RabatPosto")) > 0 Then
                    ' Rebuilds the discount percentage from the rounded amounts, so it can drift
                    ' slightly from the stored percentage.
                    RedArtikla("RabatPosto") = CDec(RedArtikla("Rabat")) / (CDec(RedArtikla("NabCijena")) / 100)
                End If

                ' PORESKA OSNOVICA ---------
                Dim dOsnovica As Decimal = Math.Round(CDec(RedArtikla("Cijena")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala) / 100

                ' POREZ ---------------
                RedArtikla("PorezIznos") = dOsnovica * CDec(RedArtikla("PorezStopa"))

                ' RABATIZNOS ----------
                RedArtikla("RabatIznos") = Math.Round(CDec(RedArtikla("Rabat")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                ' NABVAVA ----------
                RedArtikla("NabavaIznos") = Math.Round(CDec(RedArtikla("NabCijena")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                'IZNOS
                RedArtikla("Iznos") = Math.Round(CDec(RedArtikla("Cijena")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                ' Only the last row is corrected, and only when the table total still differs from
                ' the installment amount.
                If i = m_Tablica.Rows.Count - 1 Then
                    If m_SveUkupno <> _RataIznos Then
                        ' Gross target for this row is its current Ukupno plus the difference. For
                        ' example, Ukupno 125.01 with an installment of 250 and a total of 250.02
                        ' gives 124.99.
                        Dim dZaokruzivanje As Decimal = CDec(RedArtikla("Ukupno")) + (_RataIznos - m_SveUkupno)
                        ' Tax share contained in a gross amount. At 25 % this is 25*100/125/100 =
                        ' 0.2, so a gross of 124.99 holds 24.998 tax and a net of 99.99 after
                        ' rounding to two decimals.
                        Dim dPorez As Decimal = ((CDec(RedArtikla("PorezStopa")) * 100 / (CDec(RedArtikla("PorezStopa")) + 100)) / 100)

                        ' POREZ ----
                        RedArtikla("PorezIznos") = dZaokruzivanje * dPorez

                        ' IZNOS
                        RedArtikla("Iznos") = Math.Round(dZaokruzivanje - CDec(RedArtikla("PorezIznos")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        ' CIJENA
                        RedArtikla("Cijena") = Math.Round(CDec(RedArtikla("Iznos")) / CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        ' NABAVNA CIJENA
                        RedArtikla("NabCijena") = CDec(RedArtikla("Cijena")) + CDec(RedArtikla("Rabat"))

                        ' RABAT POSTO
                        RedArtikla("RabatPosto") = CDec(RedArtikla("Rabat")) / (CDec(RedArtikla("NabCijena")) / 100)

                        ' RABATIZNOS
                        RedArtikla("RabatIznos") = Math.Round(CDec(RedArtikla("Rabat")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        ' NABAVA
                        RedArtikla("NabavaIznos") = Math.Round(CDec(RedArtikla("NabCijena")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    End If
                End If
            Else

                ' The same sequence as the strict path, but without any rounding, so full decimal
                ' precision is kept.
                If CDec(RedArtikla("RabatPosto")) > 0 Then
                    RedArtikla("Rabat") = (CDec(RedArtikla("NabCijena")) / 100) * CDec(RedArtikla("RabatPosto"))
                End If

                RedArtikla("Cijena") = (CDec(RedArtikla("Cijena")) / 100) * dubPostoArtikal

                RedArtikla("NabCijena") = CDec(RedArtikla("Cijena")) + CDec(RedArtikla("Rabat"))

                If CDec(RedArtikla("RabatPosto")) > 0 Then
                    RedArtikla("RabatPosto") = CDec(RedArtikla("Rabat")) / (CDec(RedArtikla("NabCijena")) / 100)
                End If

                ' Net amount divided by 100 so that the percentage rate yields the tax amount.
                Dim dPovrat As Decimal = (CDec(RedArtikla("Cijena")) * CDec(RedArtikla("Kolicina"))) / 100
                RedArtikla("PorezIznos") = dPovrat * CDec(RedArtikla("PorezStopa"))
                RedArtikla("RabatIznos") = CDec(RedArtikla("Rabat")) * CDec(RedArtikla("Kolicina"))
                RedArtikla("NabavaIznos") = CDec(RedArtikla("NabCijena")) * CDec(RedArtikla("Kolicina"))
                RedArtikla("Iznos") = CDec(RedArtikla("Cijena")) * CDec(RedArtikla("Kolicina"))

                ' Remainder correction for the last row, unrounded; a Kolicina of zero on that row
                ' would raise a DivideByZeroException at the Cijena step.
                If i = m_Tablica.Rows.Count - 1 Then
                    If m_SveUkupno <> _RataIznos Then
                        Dim dZaokruzivanje As Decimal = CDec(RedArtikla("Ukupno")) + (_RataIznos - m_SveUkupno)
                        Dim dPorez As Decimal = ((CDec(RedArtikla("PorezStopa")) * 100 / (CDec(RedArtikla("PorezStopa")) + 100)) / 100)

                        RedArtikla("PorezIznos") = dZaokruzivanje * dPorez
                        RedArtikla("Iznos") = dZaokruzivanje - CDec(RedArtikla("PorezIznos"))
                        RedArtikla("Cijena") = CDec(RedArtikla("Iznos")) / CDec(RedArtikla("Kolicina"))
                        RedArtikla("NabCijena") = CDec(RedArtikla("Cijena")) + CDec(RedArtikla("Rabat"))
                        RedArtikla("RabatPosto") = CDec(RedArtikla("Rabat")) / (CDec(RedArtikla("NabCijena")) / 100)

                        RedArtikla("RabatIznos") = CDec(RedArtikla("Rabat")) * CDec(RedArtikla("Kolicina"))
                        RedArtikla("NabavaIznos") = CDec(RedArtikla("NabCijena")) * CDec(RedArtikla("Kolicina"))
                    End If
                End If
            End If
        Next

        ' Commits all row edits so every row's RowState returns to Unchanged.
        m_Tablica.AcceptChanges()

        ' If the totals still disagree, the exception is not caught here and propagates to the
        ' caller after the rows have already been modified and accepted.
        If m_SveUkupno <> _RataIznos Then

            Throw New Exception("Promijene potrebne za prodaju na rate nisu uspjele !!!")

        End If


    End Function

    Private Function UcitajRatu() As Boolean
        ' The connection is opened per call from the local connection string and disposed at the
        ' end of the Using block.
        Using bp As SQLite.SQLiteConnection = New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                bp.Open()
                ' Joins the sale, the chosen installment and its base record. Only the first
                ' matching row is read because of CommandBehavior.SingleRow.
                Dim cmd As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT BoolArtikliTekst, DodatniTekstArtikli, ProdajaRate.VrstaDokumenta, Rate.Iznos, IDPartner, Odgoda, RateOsnovni.Sveukupno, RateOsnovni.ID, BrojRata FROM ProdajaRate INNER JOIN  Rate ON ProdajaRate.ID = Rate.IDProdajaRate INNER JOIN RateOsnovni ON ProdajaRate.ID = RateOsnovni.IDProdajaRate WHERE ProdajaRate.ID = @IDProdajaRate AND Rata = @Rata", bp)
                With cmd.Parameters
                    .Clear()
                    .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                    .AddWithValue("@Rata", _RataBroj)
                End With

                Dim IDRateOsnovni As Integer

                Dim rd As SQLite.SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                If rd.Read Then
                    ' The name suffix is enabled only when the flag column is non-null, numeric
                    ' and greater than zero; the suffix text itself may still be null.
                    If Not rd.IsDBNull(0) AndAlso IsNumeric(rd.Item(0)) AndAlso CInt(rd.Item(0)) > 0 Then
                        bArtikliNaziv = True
                        If Not rd.IsDBNull(1) Then
                            strArtikliNaziv = rd.Item(1).ToString()
                        End If
                    End If
                    ' Reader values are assigned with implicit conversion; a null or unconvertible
                    ' value throws and ends in the Catch below.
                    _RataIznos = rd.Item(3) : m_Partner = rd.Item(4) : m_Odgoda = rd.Item(5)
                    _IznosDokumentaZaRatu = rd.Item(6)
                    IDRateOsnovni = rd.Item(7)
                    _UkupnoBrojRata = rd.Item(8)
                Else
                    ' No matching installment row is treated as a failure and reported through the
                    ' same Catch.
                    Throw New Exception("Učitavanje parametara rate nije uspjelo !!!")
                End If
                rd.Close() : rd = Nothing

                ' The CASE on artikal picks the source table for code, name and unit: 0 for
                ' Usluge, 1 for Artikli, 2 for NormativPravi. Any other value yields nulls. These
                ' three columns are read by position as items 1 to 3 below.
                cmd.CommandText = "SELECT IDArtikal, CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END, CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END, CASE artikal WHEN 0 THEN (SELECT Mjera FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Mjera FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDMjera FROM NormativPravi WHERE ID = IDArtikal) END, TBP, PorezPosto, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, Kolicina, rbr, artikal, PorezIznos, DodatniTekst FROM RateOsnovniArtikli WHERE IDRateOsnovni = @IDRateOsnovni ORDER BY rbr"

                With cmd.Parameters
                    .Clear()
                    .AddWithValue("@IDRateOsnovni", IDRateOsnovni)
                End With
                Dim RedArtikla As DataRow = Nothing
                Dim rbr As Integer = 1
                ' With CloseConnection, closing this reader also closes the connection.
                rd = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While rd.Read()
                    RedArtikla = m_Tablica.NewRow
                    RedArtikla("IDArtikal") = rd.Item("IDArtikal")

                    RedArtikla("Sifra") = rd.Item(1) : RedArtikla("Naziv") = rd.Item(2) : RedArtikla("Mjera") = rd.Item(3) : RedArtikla("DodatniTekst") = rd.Item("DodatniTekst")
                    RedArtikla("TBP") = rd.Item("TBP")

                    RedArtikla("PorezStopa") = rd.Item("PorezPosto") : RedArtikla("CijenaNabava") = rd.Item("CijenaNabava")

                    RedArtikla("Kolicina") = rd.Item("Kolicina") : RedArtikla("NabCijena") = rd.Item("NabCijena")
                    RedArtikla("Rabat") = rd.Item("Rabat") : RedArtikla("RabatPosto") = rd.Item("RabatPosto")
                    RedArtikla("Cijena") = rd.Item("Cijena")
                    RedArtikla("PorezIznos") = rd.Item("PorezIznos")

                    RedArtikla("rbr") = rd.Item("rbr")
                    RedArtikla("artikal") = rd.Item("artikal")

                    ' Line totals are computed with the same rounding rules that
                    ' PostelajArtikleZaProdajuNaRate applies later.
                    If bOpcijeTvrtka.StriktnoRacunanje Then
                        RedArtikla("RabatIznos") = Math.Round(CDec(RedArtikla("Rabat")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        ' NABVAVA ----------
                        RedArtikla("NabavaIznos") = Math.Round(CDec(RedArtikla("NabCijena")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        'IZNOS
                        RedArtikla("Iznos") = Math.Round(CDec(RedArtikla("Cijena")) * CDec(RedArtikla("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        ' RABATIZNOS ----------
                        RedArtikla("RabatIznos") = CDec(RedArtikla("Rabat")) * CDec(RedArtikla("Kolicina"))

                        ' NABVAVA ----------
                        RedArtikla("NabavaIznos") = CDec(RedArtikla("NabCijena")) * CDec(RedArtikla("Kolicina"))

                        'IZNOS
                        RedArtikla("Iznos") = CDec(RedArtikla("Cijena")) * CDec(RedArtikla("Kolicina"))
                    End If

                    ' Renumbers rows consecutively from 1 in the stored order. For example, stored
                    ' numbers 1, 3, 7 become 1, 2, 3.
                    RedArtikla("rbr") = rbr
                    rbr += 1

                    m_Tablica.Rows.Add(RedArtikla)
                End While
                rd.Close() : rd = Nothing
                Return True
            Catch ex As Exception
                ' Any failure shows a message box and returns False. Rows already added to
                ' m_Tablica before the failure stay in the table.
                MsgBox("Greška kod učitavanja rate !!!" + vbCrLf + "Opis greške : " & ex.Message)
                Return False
            Finally
                bp.Close()
            End Try
        End Using
    End Function


End Class
