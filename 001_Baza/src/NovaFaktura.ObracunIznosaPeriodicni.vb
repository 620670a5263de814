' Loads a recurring invoice template from SQLite into the in-memory item table m_Tablica, works
' out each line's discount, net price, cash discount and tax, and keeps the invoice-level totals
' in step with the table. UcitajPeriodicni sets mjenjam while it adds rows, so the RowChanged
' handler skips its work. In Finally it clears the flag and calls the handler once, which sums the
' table into RUC, Rabat, Popust, Ukupno, Porez and SveUkupno. bOpcijeTvrtka.StriktnoRacunanje
' decides whether each step is rounded to FakturaCijenaDecimala places or kept at full precision.
' The two Postelaj methods fill the <RATA>, <RATA_UKUPNO> and <BROJ_RATA> placeholders from the
' counts read at load and append the resulting text to item names, either in memory or in the
' stored invoice rows.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Tipovi

Partial Public Class NovaFaktura
    Implements IDisposable, INotifyPropertyChanged



    ''' <summary>
    ''' Recomputes every invoice total from the whole table rather than from the changed row, so
    ''' sender and e are not used. While mjenjam is True it returns at once, and ChengamTablicu
    ''' stays True for the length of the recalculation.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If mjenjam Then Exit Sub

        ChengamTablicu = True
        Try
            ' Each sum has its own Try, so a failed Compute or a result that cannot be converted
            ' sets only that one total to 0 and the others are still computed.
            _RUC = m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL")
        Catch ex As Exception
            _RUC = 0
        End Try
        Try
            m_IznosPrvi = m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL")
        Catch ex As Exception
            m_IznosPrvi = 0
        End Try
        ' In strict mode each column sum is rounded to FakturaCijenaDecimala digits with the
        ' configured midpoint rule, so the totals match the precision the lines were rounded to.
        If bOpcijeTvrtka.StriktnoRacunanje Then
            Try
                m_Rabat = Math.Round(CDec(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Catch ex As Exception
                m_Rabat = 0
            End Try
            Try
                Iznos = Math.Round(CDec(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Catch ex As Exception
                Iznos = 0
            End Try

            If m_Rabat = 0 Then
                m_RabatPosto = 0
            Else
                ' The discount percentage is taken against the gross purchase-value total: Rabat
                ' 15 on NabavaIznos total 150 gives 15 / 1.5 = 10 percent.
                m_RabatPosto = m_Rabat / (m_IznosPrvi / 100)
            End If
            Try
                _Popust = Math.Round(CDec(m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Catch ex As Exception
                _Popust = 0
            End Try
            If _Popust = 0 Then
                _PopustPosto = 0
            Else
                ' The cash-discount percentage is taken against Iznos, the total after discount,
                ' not against the gross total: Popust 6 on Iznos 120 gives 5 percent.
                _PopustPosto = _Popust / (Iznos / 100)
            End If
            Try
                Ukupno = Math.Round(CDec(m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Catch ex As Exception
                Ukupno = 0
            End Try
            Try
                ' Tax is not a plain column sum; RekapitulacijaPorezi builds it from
                ' m_TablicaPorezi together with the item table.
                Porez = RekapitulacijaPorezi(m_TablicaPorezi, m_Tablica)
            Catch ex As Exception
                Porez = 0
            End Try
            Try
                ' The grand total is net after cash discount plus tax, rounded again so that the
                ' sum stays at the configured precision.
                SveUkupno = Math.Round(Ukupno + Porez, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Catch ex As Exception
                SveUkupno = 0
            End Try
        Else
            ' The non-strict branch computes the same totals as raw sums, with no rounding at any
            ' step.
            Try
                m_Rabat = m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")
            Catch ex As Exception
                m_Rabat = 0
            End Try
            Try
                Iznos = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")
            Catch ex As Exception
                Iznos = 0
            End Try


            If m_Rabat = 0 Then
                m_RabatPosto = 0
            Else
                m_RabatPosto = m_Rabat / (IznosPrvi / 100)
            End If
            Try
                _Popust = m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL")
            Catch ex As Exception
                _Popust = 0
            End Try
            Try
                Ukupno = m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL")
            Catch ex As Exception
                Ukupno = 0
            End Try
            Try
                Porez = RekapitulacijaPorezi(m_TablicaPorezi, m_Tablica)
            Catch ex As Exception
                Porez = 0
            End Try
            Try
                SveUkupno = Ukupno + Porez
            Catch ex As Exception
                SveUkupno = 0
            End Try
        End If
        ' Notifications are raised here only for values written to backing fields; Iznos, Ukupno,
        ' Porez and SveUkupno are set through their own members above.
        NotifyPropertyChanged("RUC")
        NotifyPropertyChanged("IznosPrvi")
        NotifyPropertyChanged("Rabat")
        NotifyPropertyChanged("RabatPosto")
        NotifyPropertyChanged("Popust")
        NotifyPropertyChanged("PopustPosto")

        ChengamTablicu = False
    End Sub


    ''' <summary>
    ''' Cleanup runs at most once, guarded by disposedValue; the disposing argument is not
    ''' consulted, so the same steps run however this is reached.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not [disposedValue] Then

            m_Tablica.Dispose()

            ' Takes this instance's _MojID out of the shared kGlavna.IntegeriFakture collection.
            If kGlavna.IntegeriFakture.Contains(_MojID) Then kGlavna.IntegeriFakture.Remove(_MojID)
            If _UnosProdajeRate IsNot Nothing Then _UnosProdajeRate.Dispose()

        End If
        [disposedValue] = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Loads the template identified by _IDPeriodicnog in two steps: the header row first, then the
    ''' item rows keyed by the PeriodOsnovni ID that the header returns.
    ''' </summary>
    Public Function UcitajPeriodicni() As Byte
        Uredi = 0

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' mjenjam must be set before any row is added, so the handler does not recompute
                ' totals on each insert.
                mjenjam = True

                veza.Open()

                Dim strIznos As String = String.Empty

                Dim sql As String
                Dim naredba As SQLiteCommand
                Dim reader As SQLiteDataReader

                ' Besides the header fields, this returns the count of PeriodicniIzvrseno rows as
                ' the number of runs already done, and BrojIzvrsiti as the total number of runs.
                sql = "SELECT IDPartner, Odgoda, PeriodOsnovni.ID, BoolArtikliTekst, DodatniTekstArtikli,(SELECT COUNT(*) FROM PeriodicniIzvrseno WHERE IDPeriodicni=Periodicni.ID) AS PutaIzvrseno, BrojIzvrsiti FROM Periodicni INNER JOIN PeriodOsnovni ON Periodicni.ID = IDPeriod WHERE Periodicni.ID = @IDPeriod"
                naredba = New SQLiteCommand(sql, veza)
                naredba.Parameters.AddWithValue("@IDPeriod", _IDPeriodicnog)
                reader = naredba.ExecuteReader(CommandBehavior.SingleRow)
                Dim IDPeriodZaArtikle As Integer
                ' If no header row matches, the fields keep their previous values and
                ' IDPeriodZaArtikle stays 0 for the item query.
                If reader.Read Then
                    With reader
                        m_Partner = .GetInt32(0)
                        m_Odgoda = .GetInt32(1)
                        IDPeriodZaArtikle = .GetInt32(2)
                        If Not .IsDBNull(3) Then
                            ' The item text is used only when BoolArtikliTekst is numeric and
                            ' greater than zero; the text itself is read only when
                            ' DodatniTekstArtikli is not null.
                            If IsNumeric(reader(3)) AndAlso CInt(reader(3)) > 0 Then
                                bArtikliNaziv = True
                                If Not .IsDBNull(4) Then
                                    strArtikliNaziv = CStr(reader(4).ToString)
                                End If
                            End If
                        End If
                        If Not .IsDBNull(5) Then
                            ' The installment number is the number of completed runs plus one: two
                            ' earlier runs make this installment 3.
                            _RataBroj = CInt(reader(5)) + 1
                        End If
                        If Not .IsDBNull(6) Then
                            _UkupnoBrojRata = CInt(reader(6))
                        End If
                    End With
                End If
                reader.Close()

                ' The artikal code picks the source table for code, name, unit, tax ID, tax rate
                ' and price: 0 Usluge, 1 Artikli, 2 NormativPravi. A purchase price exists only
                ' for Artikli; the other two give 0.
                sql = "SELECT IDArtikal, CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END AS Sifra, CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END AS Naziv, CASE artikal WHEN 0 THEN (SELECT Mjera FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Mjera FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDMjera FROM NormativPravi WHERE ID = IDArtikal) END AS Mjera, CASE artikal WHEN 0 THEN (SELECT tbp FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT TBP FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDPorez FROM NormativPravi WHERE ID = IDArtikal) END AS TBP, CASE artikal WHEN 0 THEN (SELECT Stopa FROM Usluge INNER JOIN Porezi ON Usluge.tbp = Porezi.ID WHERE Usluge.ID = IDArtikal) WHEN 1 THEN (SELECT Stopa FROM Artikli INNER JOIN Porezi ON Artikli.TBP = Porezi.ID WHERE Artikli.ID = IDArtikal) WHEN 2 THEN (SELECT Stopa FROM NormativPravi INNER JOIN Porezi ON NormativPravi.IDPorez = Porezi.ID WHERE NormativPravi.ID = IDArtikal) END AS PorezStopa, CASE artikal WHEN 0 THEN 0 WHEN 1 THEN (SELECT NabCijena FROM Artikli INNER JOIN Porezi ON Artikli.TBP = Porezi.ID WHERE Artikli.ID = IDArtikal) WHEN 2 THEN 0 END AS CijenaNabava, CASE artikal WHEN 0 THEN (SELECT Cijena FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Cijena FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Cijena FROM NormativPravi WHERE ID = IDArtikal) END AS Cijena, Kolicina, RabatPosto, artikal, rbr, DodatniTekst, SkontoPosto  FROM PeriodOsnovniArtikli WHERE IDPeriodOsnovni = @IDPeriodZaArtikle ORDER BY rbr"
                naredba.CommandText = sql
                ' The same command object is reused, so the earlier @IDPeriod parameter is cleared
                ' before the new one is bound.
                naredba.Parameters.Clear()

                naredba.Parameters.AddWithValue("@IDPeriodZaArtikle", IDPeriodZaArtikle)

                ' CloseConnection closes the connection together with the reader; the Using block
                ' also disposes it on error.
                reader = naredba.ExecuteReader(CommandBehavior.CloseConnection)

                Dim red As DataRow = Nothing

                Dim Mapa As Integer = 1

                With reader
                    Do While .Read
                        red = m_Tablica.NewRow

                        red("IDArtikal") = .Item("IDArtikal")
                        red("Sifra") = .Item("Sifra")
                        red("Naziv") = .Item("Naziv")
                        red("Mjera") = .Item("Mjera")
                        red("TBP") = .Item("TBP")
                        red("PorezStopa") = .Item("PorezStopa")
                        red("CijenaNabava") = .Item("CijenaNabava")
                        ' The catalog price goes into NabCijena as the base before discount, and
                        ' Cijena is then derived from it below. The template's SkontoPosto becomes
                        ' the line's PopustPosto.
                        red("NabCijena") = .Item("Cijena")

                        red("Kolicina") = .Item("Kolicina")

                        red("RabatPosto") = .Item("RabatPosto")
                        red("PopustPosto") = .Item("SkontoPosto")

                        red("DodatniTekst") = .Item("DodatniTekst")
                        ' Strict mode rounds each step. For example, NabCijena 10, RabatPosto 10,
                        ' Kolicina 3, PopustPosto 5 and PorezStopa 25 give Rabat 1, Cijena 9,
                        ' Iznos 27, Popust 1.35, IznosMinusPopust 25.65, PorezIznos 6.4125 (not
                        ' rounded), Ukupno 32.0625, RabatIznos 3 and NabavaIznos 30.
                        If bOpcijeTvrtka.StriktnoRacunanje Then
                            ' A null percentage, price or rate makes CDec throw. The Catch then
                            ' shows the message, and rows after that one are not loaded.
                            If CDec(red("RabatPosto")) > 0 Then
                                red("Rabat") = Math.Round((CDec(red("NabCijena")) / 100) * CDec(red("RabatPosto")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("Rabat") = 0
                            End If
                            red("Cijena") = Math.Round(CDec(red("NabCijena")) - CDec(red("Rabat")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red("Iznos") = Math.Round(CDec(red("Cijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            If CDec(red("PopustPosto")) > 0 Then
                                red("Popust") = Math.Round((CDec(red("Iznos")) / 100) * CDec(red("PopustPosto")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("Popust") = 0
                            End If
                            red("IznosMinusPopust") = Math.Round(CDec(red("Iznos")) - CDec(red("Popust")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                            If CDec(red("PorezStopa")) > 0 Then
                                red("PorezIznos") = (CDec(red("IznosMinusPopust")) / 100) * CDec(red("PorezStopa"))
                            Else
                                red("PorezIznos") = 0
                            End If
                            red("rbr") = .Item("rbr")
                            red("artikal") = .Item("artikal")
                            red("Ukupno") = CDec(red("PorezIznos")) + CDec(red("IznosMinusPopust"))

                            red("RabatIznos") = Math.Round(CDec(red("Rabat")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        Else

                            ' Same formulas as the strict branch, kept at full decimal precision.
                            If CDec(red("RabatPosto")) > 0 Then
                                red("Rabat") = (CDec(red("NabCijena")) / 100) * CDec(red("RabatPosto"))
                            Else
                                red("Rabat") = 0
                            End If
                            red("Cijena") = CDec(red("NabCijena")) - CDec(red("Rabat"))
                            red("Iznos") = CDec(red("Cijena")) * CDec(red("Kolicina"))
                            If CDec(red("PopustPosto")) > 0 Then
                                red("Popust") = (CDec(red("Iznos")) / 100) * CDec(red("PopustPosto"))
                            Else
                                red("Popust") = 0
                            End If
                            red("IznosMinusPopust") = CDec(red("Iznos")) - CDec(red("Popust"))
                            If CDec(red("PorezStopa")) > 0 Then
                                red("PorezIznos") = (CDec(red("IznosMinusPopust")) / 100) * CDec(red("PorezStopa"))
                            Else
                                red("PorezIznos") = 0
                            End If
                            red("rbr") = .Item("rbr")
                            red("artikal") = .Item("artikal")
                            red("Ukupno") = CDec(red("PorezIznos")) + CDec(red("IznosMinusPopust"))

                            red("RabatIznos") = CDec(red("Rabat")) * CDec(red("Kolicina"))
                            red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))

                        End If
                        ' rbr is renumbered 1, 2, 3… in read order, replacing the stored value
                        ' copied above, so gaps in the template's numbering disappear.
                        red("rbr") = Mapa
                        Mapa += 1
                        ' m_TablaArtikli_RowChanged returns early while mjenjam is True, so totals
                        ' are not recomputed for each row added.
                        m_Tablica.Rows.Add(red)
                    Loop
                    reader.Close()
                End With
            Catch ex As Exception
                ' Rows added before the error stay in m_Tablica.
                MsgBox(ex.Message)
            Finally
                ' mjenjam must be cleared before the direct call, otherwise the handler would
                ' return at once. Being in Finally, it also runs after an error, so the totals
                ' match whatever rows were loaded.
                mjenjam = False
                m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
nazad:
    End Function
    ''' <summary>
    ''' Appends the installment text to Naziv of every stored item row of invoice IDFakture in one
    ''' UPDATE using SQLite's || concatenation. With the text " rata
    ''' &lt;RATA&gt;/&lt;RATA_UKUPNO&gt;", _RataBroj 3 and _UkupnoBrojRata 12, each name gets " rata
    ''' 3/12" added with no extra separator.
    ''' </summary>
    Public Function PostelajArtikleZaPeriodicniUBazi() As Byte
        If bArtikliNaziv And StrArtikliNaziv.Length > 0 Then
            Dim strNoviNaziv As String = strArtikliNaziv
            strNoviNaziv = strNoviNaziv.Replace("<RATA>", _RataBroj.ToString)
            strNoviNaziv = strNoviNaziv.Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString)
            strNoviNaziv = strNoviNaziv.Replace("<BROJ_RATA>", _UkupnoBrojRata.ToString)
            Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    veza.Open()

                    Dim sql As String
                    Dim naredba As SQLiteCommand
                    sql = "UPDATE FakturaArtikli SET Naziv=Naziv || @Naziv WHERE IDFaktura = @IDFaktura"
                    ' When _Sustav is 1 the same statement targets FakturaArtikliMalo instead.
                    If _Sustav = 1 Then sql = sql.Replace("FakturaArtikli", "FakturaArtikliMalo")

                    naredba = New SQLiteCommand(sql, veza)


                    naredba.Parameters.AddWithValue("@Naziv", strNoviNaziv)

                    naredba.Parameters.AddWithValue("@IDFaktura", IDFakture)

                    naredba.ExecuteNonQuery()

nazad:
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    mjenjam = False
                    ' Totals are recomputed from m_Tablica, which this UPDATE does not change.
                    m_TablaArtikli_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                End Try
            End Using
        End If
    End Function
    ''' <summary>
    ''' In-memory counterpart: appends the filled-in text to each row's Naziv with a single space
    ''' between. The placeholders are substituted again for every row, but the result is the same
    ''' text each time.
    ''' </summary>
    Private Function PostelajArtikleZaPeriodicni() As Byte
        If bArtikliNaziv And StrArtikliNaziv.Length > 0 Then
            For I As Integer = 0 To m_Tablica.Rows.Count - 1
                Dim strNoviNaziv As String = strArtikliNaziv
                strNoviNaziv = StrNoviNaziv.Replace("<RATA>", _RataBroj.ToString)
                strNoviNaziv = strNoviNaziv.Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString)
                strNoviNaziv = strNoviNaziv.Replace("<BROJ_RATA>", _UkupnoBrojRata.ToString)
                m_Tablica.Rows(I)("Naziv") = m_Tablica.Rows(I)("Naziv").ToString & " " & strNoviNaziv

            Next
        End If
    End Function
End Class
