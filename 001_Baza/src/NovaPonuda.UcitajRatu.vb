' Loads one installment of an installment sale from SQLite into the offer's row table, then
' rescales the rows so they add up to exactly that installment. UcitajRatu reads the installment
' amount, the base document total, the installment count, the partner, the delay and optional
' naming text into fields. It then fills m_Tablica with the base document's article lines,
' renumbered from 1. PostelajArtikleZaProdajuNaRate depends on those fields and rows, so
' UcitajRatu has to run first. It scales every price by the installment's share of the base total,
' recomputes rabat, discount, tax and totals per row, and moves any leftover difference into the
' last row.
Imports Tipovi
Imports System.Data.SQLite

Imports System.ComponentModel

Partial Public Class NovaPonuda
	Implements IDisposable
	Implements INotifyPropertyChanged

       ''' <summary>
       ''' Rewrites every row of m_Tablica in place for the current installment, with or without
       ''' company rounding depending on StriktnoRacunanje, and throws if m_SveUkupno still differs
       ''' from _RataIznos afterwards.
       ''' </summary>
       Private Function PostelajArtikleZaProdajuNaRate() As Byte

           Dim bVrati As Byte
           Dim dCijenaIznosOmjer As Decimal

           ' Installment as a percentage of the base document total. For example, 250 / (1000 /
           ' 100) = 25, so each price below becomes 25% of its stored value. A zero
           ' _IznosDokumentaZaRatu raises DivideByZeroException here.
           dCijenaIznosOmjer = _RataIznos / (_IznosDokumentaZaRatu / 100)

           Dim Artikal As DataRow = Nothing
           For i As Integer = 0 To m_Tablica.Rows.Count - 1
               Artikal = m_Tablica.Rows(i)

               ' When naming text was loaded, the <RATA> and <RATA_UKUPNO> placeholders are filled
               ' with this installment's number and the installment count, and the result is
               ' appended to the row name, so "Rata <RATA>/<RATA_UKUPNO>" becomes "Rata 2/6".
               If bArtikliNaziv And strArtikliNaziv.Length > 0 Then
                   Dim strArtTekst As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString)
                   Artikal.Item("Naziv") = Artikal.Item("Naziv").ToString & strArtTekst
               End If

               ' The scaled NabCijena here is only an input for the rabat calculation below; it is
               ' overwritten afterwards as Cijena + Rabat.
               Artikal.Item("NabCijena") = (CType(Artikal.Item("NabCijena"), Decimal) / 100) * dCijenaIznosOmjer

               ' Both branches do the same steps; this one rounds each intermediate amount to
               ' PonudaCijenaDecimala using the company's rounding mode.
               If bOpcijeTvrtka.StriktnoRacunanje Then
                   ' If RabatPosto is 0, the loaded Rabat is kept as it was.
                   If CType(Artikal.Item("RabatPosto"), Decimal) > 0 Then
                       Artikal.Item("Rabat") = Math.Round(((CType(Artikal.Item("NabCijena"), Decimal) / 100) * CType(Artikal.Item("RabatPosto"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                   End If

                   ' Scales the price with the same ratio, e.g. 40 / 100 * 25 = 10, and then
                   ' rebuilds NabCijena from the new price plus rabat so the two stay consistent.
                   Artikal.Item("Cijena") = Math.Round(((CType(Artikal.Item("Cijena"), Decimal) / 100) * dCijenaIznosOmjer), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                   Artikal.Item("NabCijena") = CType(Artikal.Item("Cijena"), Decimal) + CType(Artikal.Item("Rabat"), Decimal)

                   ' Recomputes the rabat percentage against the rebuilt NabCijena, because
                   ' rounding of Rabat and Cijena can shift the original percentage slightly.
                   If CType(Artikal.Item("RabatPosto"), Decimal) > 0 Then
                       Artikal.Item("RabatPosto") = CType(Artikal.Item("Rabat"), Decimal) / (CType(Artikal.Item("NabCijena"), Decimal) / 100)
                   End If

                   Artikal.Item("RabatIznos") = Math.Round((CType(Artikal.Item("Rabat"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                   Artikal.Item("NabavaIznos") = Math.Round((CType(Artikal.Item("NabCijena"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                   ' Discount is taken as a percentage of the line amount. A zero or negative
                   ' PopustPosto clears it, so no stale discount remains.
                   Artikal.Item("Iznos") = Math.Round((CType(Artikal.Item("Cijena"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                   If CType(Artikal.Item("PopustPosto"), Decimal) > 0 Then
                       Artikal.Item("Popust") = Math.Round(((CType(Artikal.Item("Iznos"), Decimal) / 100) * CType(Artikal.Item("PopustPosto"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                   Else
                       Artikal.Item("Popust") = 0
                   End If
                   Artikal.Item("IznosMinusPopust") = Math.Round((CType(Artikal.Item("Iznos"), Decimal) - CType(Artikal.Item("Popust"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                   ' Tax is added on top of the net amount: net 100 at rate 25 gives PorezIznos 25
                   ' and Ukupno 125.
                   Dim OmjerPoreza As Decimal = Math.Round(CType(Artikal.Item("IznosMinusPopust"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) / 100
                   Artikal.Item("PorezIznos") = OmjerPoreza * CType(Artikal.Item("PorezStopa"), Decimal)
                   Artikal.Item("Ukupno") = Math.Round((CType(Artikal.Item("IznosMinusPopust"), Decimal) + CType(Artikal.Item("PorezIznos"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                   ' The last row absorbs any difference between m_SveUkupno and the installment,
                   ' e.g. 250 - 249.98 adds 0.02 to its Ukupno, so rounding on the other rows does
                   ' not change the total.
                   If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _RataIznos Then
                       Dim Uk As Decimal = Math.Round((CType(Artikal.Item("Ukupno"), Decimal) + (_RataIznos - m_SveUkupno)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                       ' Share of tax contained in a gross amount, rate*100/(rate+100)/100. At 25%
                       ' this is 0.2, so Uk 125 splits into tax 25 and net 100.
                       Dim OmjerPorezaUk As Decimal = ((CType(Artikal.Item("PorezStopa"), Decimal) * 100) / (CType(Artikal.Item("PorezStopa"), Decimal) + 100)) / 100

                       Artikal.Item("PorezIznos") = Math.Round((Uk * OmjerPorezaUk), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                       Artikal.Item("IznosMinusPopust") = Math.Round((Uk - CType(Artikal.Item("PorezIznos"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                       ' The adjusted row is rebuilt backwards from the gross total: net plus the
                       ' unchanged discount gives Iznos, and Iznos divided by Kolicina gives
                       ' Cijena. A zero Kolicina raises DivideByZeroException.
                       Artikal.Item("Iznos") = Math.Round((CType(Artikal.Item("IznosMinusPopust"), Decimal) + CType(Artikal.Item("Popust"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                       Artikal.Item("Cijena") = Math.Round((CType(Artikal.Item("Iznos"), Decimal) / CType(Artikal.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                       Artikal.Item("NabCijena") = CType(Artikal.Item("Cijena"), Decimal) + CType(Artikal.Item("Rabat"), Decimal)

                       ' Unlike the earlier rows, the percentage is recomputed here even when the
                       ' rabat is 0.
                       Artikal.Item("RabatPosto") = CType(Artikal.Item("Rabat"), Decimal) / (CType(Artikal.Item("NabCijena"), Decimal) / 100)

                       Artikal.Item("RabatIznos") = Math.Round((CType(Artikal.Item("Rabat"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                       Artikal.Item("NabavaIznos") = Math.Round((CType(Artikal.Item("NabCijena"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                       Artikal.Item("Ukupno") = Uk
                   End If
               Else
                   ' Same sequence as the rounded branch, but every value keeps full decimal
                   ' precision.
                   If CType(Artikal.Item("RabatPosto"), Decimal) > 0 Then
                       Artikal.Item("Rabat") = (CType(Artikal.Item("NabCijena"), Decimal) / 100) * CType(Artikal.Item("RabatPosto"), Decimal)
                   End If

                   Artikal.Item("Cijena") = (CType(Artikal.Item("Cijena"), Decimal) / 100) * dCijenaIznosOmjer
                   Artikal.Item("NabCijena") = CType(Artikal.Item("Cijena"), Decimal) + CType(Artikal.Item("Rabat"), Decimal)

                   If CType(Artikal.Item("RabatPosto"), Decimal) > 0 Then
                       Artikal.Item("RabatPosto") = CType(Artikal.Item("Rabat"), Decimal) / (CType(Artikal.Item("NabCijena"), Decimal) / 100)
                   End If

                   Artikal.Item("RabatIznos") = CType(Artikal.Item("Rabat"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)
                   Artikal.Item("NabavaIznos") = CType(Artikal.Item("NabCijena"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)

                   Artikal.Item("Iznos") = CType(Artikal.Item("Cijena"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)
                   If CType(Artikal.Item("PopustPosto"), Decimal) > 0 Then
                       Artikal.Item("Popust") = (CType(Artikal.Item("Iznos"), Decimal) / 100) * CType(Artikal.Item("PopustPosto"), Decimal)
                   Else
                       Artikal.Item("Popust") = 0
                   End If
                   Artikal.Item("IznosMinusPopust") = CType(Artikal.Item("Iznos"), Decimal) - CType(Artikal.Item("Popust"), Decimal)

                   Dim OmjerPoreza As Decimal = CType(Artikal.Item("IznosMinusPopust"), Decimal) / 100
                   Artikal.Item("PorezIznos") = OmjerPoreza * CType(Artikal.Item("PorezStopa"), Decimal)
                   Artikal.Item("Ukupno") = CType(Artikal.Item("IznosMinusPopust"), Decimal) + CType(Artikal.Item("PorezIznos"), Decimal)

                   ' Same last-row correction as above, without rounding.
                   If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _RataIznos Then
                       Dim Uk As Decimal = CType(Artikal.Item("Ukupno"), Decimal) + (_RataIznos - m_SveUkupno)

                       Dim OmjerPorezaUk As Decimal = ((CType(Artikal.Item("PorezStopa"), Decimal) * 100) / (CType(Artikal.Item("PorezStopa"), Decimal) + 100)) / 100

                       Artikal.Item("PorezIznos") = Uk * OmjerPorezaUk
                       Artikal.Item("IznosMinusPopust") = Uk - CType(Artikal.Item("PorezIznos"), Decimal)
                       Artikal.Item("Iznos") = CType(Artikal.Item("IznosMinusPopust"), Decimal) + CType(Artikal.Item("Popust"), Decimal)

                       Artikal.Item("Cijena") = CType(Artikal.Item("Iznos"), Decimal) / CType(Artikal.Item("Kolicina"), Decimal)
                       Artikal.Item("NabCijena") = CType(Artikal.Item("Cijena"), Decimal) + CType(Artikal.Item("Rabat"), Decimal)

                       Artikal.Item("RabatPosto") = CType(Artikal.Item("Rabat"), Decimal) / (CType(Artikal.Item("NabCijena"), Decimal) / 100)

                       Artikal.Item("RabatIznos") = CType(Artikal.Item("Rabat"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)
                       Artikal.Item("NabavaIznos") = CType(Artikal.Item("NabCijena"), Decimal) * CType(Artikal.Item("Kolicina"), Decimal)
                       Artikal.Item("Ukupno") = Uk
                   End If
               End If
           Next

           ' Marks the rewritten rows as unchanged, so the rescaled values count as the table's
           ' baseline.
           m_Tablica.AcceptChanges()

           ' Final check that the table now matches the installment. The exception goes to the
           ' caller.
           If m_SveUkupno <> _RataIznos Then
               Throw New Exception("Promijene potrebne za prodaju na rate nisu uspjele !!!")
           End If

           Return bVrati

       End Function

	''' <summary>
	''' Returns True once both queries have filled the fields and the table. On any exception it
	''' shows a message box and, because the Catch has no Return, yields the default False.
	''' </summary>
	Private Function UcitajRatu() As Boolean
           Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
               Try

                   Veza.Open()

                   ' One row per sale and installment number: ProdajaRate joined with its Rate
                   ' entry for @Rata and its RateOsnovni base document. Columns are read by
                   ' position below, so their order matters.
                   Using Komanda As New SQLiteCommand("SELECT BoolArtikliTekst, DodatniTekstArtikli, ProdajaRate.VrstaDokumenta, Rate.Iznos, IDPartner, Odgoda, RateOsnovni.Sveukupno, RateOsnovni.ID, BrojRata FROM ProdajaRate INNER JOIN  Rate ON ProdajaRate.ID = Rate.IDProdajaRate INNER JOIN RateOsnovni ON ProdajaRate.ID = RateOsnovni.IDProdajaRate WHERE ProdajaRate.ID = @IDProdajaRate AND Rata = @Rata", Veza)
                   With Komanda.Parameters
                       .Clear()
                       .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                       .AddWithValue("@Rata", _RataBroj)
                   End With

                   ' SingleRow because only the first matching row is used. The reader is closed
                   ' in Finally before the same command is reused for the article query.
                   Dim Citac As SQLiteDataReader = Komanda.ExecuteReader(CommandBehavior.SingleRow)
                   Dim IDOsnovniDokument As Integer
                   Try
                   If Citac.Read Then

                       ' The naming text is turned on only when the first column is a number
                       ' greater than zero; IsNumeric runs first so CInt is never given a
                       ' non-numeric value.
                       If Not Citac.IsDBNull(0) AndAlso IsNumeric(Citac.Item(0)) AndAlso CInt(Citac.Item(0)) > 0 Then
                           bArtikliNaziv = True
                           If Not Citac.IsDBNull(1) Then strArtikliNaziv = Citac.Item(1).ToString

                       End If

                       ' Unlike columns 0 and 1, these columns are not checked for DBNull. A null
                       ' or unconvertible value throws and ends in the Catch below.
                       _RataIznos = Citac.Item(3)
                       m_Partner = Citac.Item(4)
                       m_Odgoda = Citac.Item(5)
                       _IznosDokumentaZaRatu = Citac.Item(6)

                       IDOsnovniDokument = Citac.Item(7)
                       _UkupnoBrojRata = Citac.Item(8)
                   Else
                       ' No row for this sale and installment. The Catch reports it and the
                       ' function returns False.
                       Throw New Exception("Učitavanje parametara rate nije uspjelo !!!")
                   End If

                   Finally
                       Citac.Close()
                   End Try
                   Citac = Nothing

                   ' Loads the base document's lines in rbr order. The artikal column chooses the
                   ' source table for code, name and unit: 0 Usluge, 1 Artikli, 2 NormativPravi
                   ' (IDMjera). Any other value gives NULL for those three columns.
                   Komanda.CommandText = "SELECT IDArtikal, CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END, CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END, CASE artikal WHEN 0 THEN (SELECT Mjera FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Mjera FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDMjera FROM NormativPravi WHERE ID = IDArtikal) END, TBP, PorezPosto, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, Kolicina, rbr, artikal, PorezIznos, DodatniTekst FROM RateOsnovniArtikli WHERE IDRateOsnovni = @IDRateOsnovni ORDER BY rbr"

                   Komanda.Parameters.Clear()
                   Komanda.Parameters.AddWithValue("@IDRateOsnovni", IDOsnovniDokument)

                   ' CloseConnection closes Veza when this reader closes; the outer Finally closes
                   ' it again as well.
                   Dim Procitaj As SQLiteDataReader = Komanda.ExecuteReader(CommandBehavior.CloseConnection)

                   Dim red As DataRow = Nothing
                   Dim Broji As Integer = 1
                   With Procitaj
                       Do While .Read
                           red = m_Tablica.NewRow
                           red.Item("IDArtikal") = .Item("IDArtikal")
                           red.Item("Sifra") = .Item(1)
                           red.Item("Naziv") = .Item(2)

                           red.Item("DodatniTekst") = .Item("DodatniTekst")

                           red.Item("Mjera") = .Item(3)
                           red.Item("TBP") = .Item("TBP")
                           red.Item("PorezStopa") = .Item("PorezPosto")
                           red.Item("CijenaNabava") = .Item("CijenaNabava")
                           red.Item("Kolicina") = .Item("Kolicina")
                           red.Item("NabCijena") = .Item("NabCijena")
                           red.Item("Rabat") = .Item("Rabat")
                           red.Item("RabatPosto") = .Item("RabatPosto")
                           red.Item("Cijena") = .Item("Cijena")
                           red.Item("PorezIznos") = .Item("PorezIznos")
                           red.Item("rbr") = .Item("rbr")
                           red.Item("artikal") = .Item("artikal")

                           ' Only the amounts derived from the stored prices are filled here.
                           ' Discount, tax and totals are left to PostelajArtikleZaProdajuNaRate.
                           If bOpcijeTvrtka.StriktnoRacunanje Then
                               red.Item("RabatIznos") = Math.Round((CType(red.Item("Rabat"), Decimal) * CType(red.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                               red.Item("NabavaIznos") = Math.Round((CType(red.Item("NabCijena"), Decimal) * CType(red.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                               red.Item("Iznos") = Math.Round((CType(red.Item("Cijena"), Decimal) * CType(red.Item("Kolicina"), Decimal)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                           Else
                               red.Item("RabatIznos") = CType(red.Item("Rabat"), Decimal) * CType(red.Item("Kolicina"), Decimal)
                               red.Item("NabavaIznos") = CType(red.Item("NabCijena"), Decimal) * CType(red.Item("Kolicina"), Decimal)

                               red.Item("Iznos") = CType(red.Item("Cijena"), Decimal) * CType(red.Item("Kolicina"), Decimal)
                           End If

                           ' Overwrites the stored rbr with a consecutive number from 1, so gaps
                           ' in the saved numbering disappear.
                           red.Item("rbr") = Broji
                           Broji += 1
                           m_Tablica.Rows.Add(red)
                       Loop

                   End With

                   Procitaj.Close()
                   Procitaj = Nothing
                   End Using
                   Return True

               Catch ex As Exception
                   ' Failures from either query, or from the reads after them, are shown to the
                   ' user instead of being rethrown.
                   MsgBox("Greška kod učitavanja rate !!!" & vbNewLine & "Opis greške : " & ex.Message)
               Finally
                   Veza.Close()
               End Try
           End Using

       End Function


End Class
