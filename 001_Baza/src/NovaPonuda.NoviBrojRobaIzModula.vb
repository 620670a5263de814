' Fills a new quote's item table from other stored documents and works out the quote's next
' number. NoviBroj finds the highest Broj in Ponude inside the year, month or day of _Datum, as
' chosen by _Numeriranje, and stores the next number in m_Broj. The three loaders each take an
' array of source IDs and open their own SQLite connection. Each reads rows, computes per-row
' amounts and appends the rows to the shared m_Tablica, numbering rbr from 1. The production-order
' and service-receipt loaders also set Partner from an extra result set, then call
' m_TablaArtikli_RowChanged once all rows are in.
Option Compare Text

Imports Serilog

Partial Public Class NovaPonuda


#Region "UcitajRobuIzDrugihModula"


    ''' <summary>
    ''' The result is written to m_Broj and not returned by the function. Uvjet is declared but not
    ''' read here.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Dim Uvjet As String = ""
        Dim DatumOd As Date
        Dim DatumDo As Date

        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                ' _Numeriranje selects the window: 0 is the calendar year, 1 the month and 2 the
                ' day of _Datum. For any other value both dates stay at Date.MinValue, so the
                ' query matches nothing and the start value below is used.
                Select Case _Numeriranje
                    Case 0 'Tak
                        ' Example: for _Datum 10 Mar 2024 the window runs from 1 Jan 2024 00:00:00
                        ' to 31 Dec 2024 23:59:59.
                        DatumOd = New Date(_Datum.Year, 1, 1, 0, 0, 0)
                        DatumDo = New Date(_Datum.Year, 12, 31, 23, 59, 59)
                    Case 1 'Mje
                        DatumOd = New Date(_Datum.Year, _Datum.Month, 1, 0, 0, 0)
                        ' DaysInMonth accounts for leap years. For example, a quote dated 15 Feb
                        ' 2024 searches 1 Feb 00:00:00 to 29 Feb 23:59:59.
                        DatumDo = New Date(_Datum.Year, _Datum.Month, DateTime.DaysInMonth(_Datum.Year, _Datum.Month), 23, 59, 59)
                    Case 2 'Dan
                        DatumOd = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 0, 0, 0)
                        DatumDo = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)
                End Select

                ' MAX over a window with no quotes yields NULL, which arrives as DBNull and is
                ' handled below.
                Dim komanda As New SQLite.SQLiteCommand("SELECT MAX(Broj) FROM Ponude WHERE Datum >= @DatumOd AND Datum < @DatumDo", veza)
                Dim parametri As SQLite.SQLiteParameterCollection = komanda.Parameters
                parametri.AddWithValue("@DatumOd", DatumOd)
                parametri.AddWithValue("@DatumDo", DatumDo)
                Dim rezultat As Object = komanda.ExecuteScalar
                ' ExecuteScalar returning Nothing is treated the same way as a NULL maximum.
                If rezultat IsNot Nothing Then
                    If Not rezultat.Equals(DBNull.Value) Then
                        ' Example: if the highest Broj in the window is 17, the new quote gets 18.
                        m_Broj = CInt(rezultat) + 1
                    Else
                        ' With yearly numbering an empty window restarts at 1, while monthly and
                        ' daily numbering restart at _NumerStart instead.
                        If _Numeriranje = 0 Then
                            m_Broj = 1
                        Else
                            m_Broj = _NumerStart
                        End If
                    End If
                Else
                    If _Numeriranje = 0 Then
                        m_Broj = 1
                    Else
                        m_Broj = _NumerStart
                    End If
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                veza.Close()
                ' Because this call sits in Finally, it runs even when the query failed and m_Broj
                ' kept its earlier value.
                provjeriPozivNaBroj()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Appends the article lines of the supplier delivery notes whose IDs are in mIndexi. Nothing
    ''' is done when the array is Nothing.
    ''' </summary>
    Public Function UcitajRobuIzDostavnicaDObavljaca(ByVal mIndexi As Integer()) As Byte

        If mIndexi IsNot Nothing Then

            Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    veza.Open()
                    Dim upit As String

                    ' Only the first note's date is read, and it decides whether the price
                    ' conversion applies to the lines of every note in mIndexi.
                    Dim komanda As New SQLite.SQLiteCommand("SELECT  Datum  FROM DostavniceDobavljaca WHERE ID = " & mIndexi(0).ToString, veza)

                    Dim datumPrimke As Date = komanda.ExecuteScalar

                    ' All three conditions must hold: the note is dated before 2023, the quote is
                    ' dated 2023 or later, and kGlavna.UcitajEuroIzKune is set. Example: a note
                    ' from December 2022 on a January 2023 quote with the flag on is converted.
                    Dim primjeniEUR As Boolean = datumPrimke.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune

                    ' The loop reads these columns by position 0 to 8 and by the alias Dodatno, so
                    ' both query variants must keep the same column order.
                    upit = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, DodatniTekst AS Dodatno FROM DostavniceDobavljacaArtikli  WHERE IDDostavnica IN "
                    If primjeniEUR Then
                        ' Prices are divided by 7.5345 and rounded to two decimals in SQL. For
                        ' example, a stored 75.35 becomes 10.00.
                        upit = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, round((NabCijena/7.5345),2) AS NabCijena, round((ProdCijena/7.5345),2) AS ProdCijena, 0, 0, round((ProdCijena/7.5345),2) , DodatniTekst AS Dodatno FROM DostavniceDobavljacaArtikli  WHERE IDDostavnica IN "
                    End If
                    ' Ordering by IDDostavnica and then rbr keeps each note's lines together and
                    ' in their original order, which fixes the new rbr sequence.
                    upit = upit & DajIndexiSqlIn(mIndexi) & " ORDER BY IDDostavnica, rbr"


                    komanda.CommandText = upit

                    ' With CloseConnection, closing the reader also closes veza. The same komanda
                    ' object is reused with the new text.
                    Dim citac = komanda.ExecuteReader(CommandBehavior.CloseConnection)
                    ' rbr restarts at 1 on every call, whatever rows m_Tablica already holds.
                    Dim rbr As Integer = 1

                    With citac
                        Dim red As DataRow = Nothing

                        Do While .Read()
                            red = m_Tablica.NewRow

                            red("IDArtikal") = .Item(0)
                            red("Sifra") = .Item(1)
                            red("Naziv") = .Item(2)
                            If bPredlozakPonuda.PonudaArtikliDodatno Then
                                red("DodatniTekst") = .Item("Dodatno")
                            End If

                            red("Mjera") = .Item(3)
                            red("TBP") = .Item(4)
                            red("PorezStopa") = .Item(5)
                            red("Kolicina") = .Item(6)
                            ' CijenaNabava takes the query's NabCijena column, while the row's
                            ' NabCijena column below takes the query's ProdCijena (position 8).
                            red("CijenaNabava") = .Item(7)

                            ' Under StriktnoRacunanje the sale price is rounded to
                            ' PonudaCijenaDecimala places using the ZaokruzivanjeDecimala mode;
                            ' otherwise it is kept as read.
                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                red("NabCijena") = Math.Round(CDec(.Item(8)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("NabCijena") = CDec(.Item(8))
                            End If

                            red("RabatPosto") = 0
                            red("Rabat") = 0

                            ' With no discount, Cijena is the same as NabCijena.
                            red("Cijena") = red("NabCijena")

                            ' Tax is not rounded. Example: Cijena 10, Kolicina 3 and Stopa 25 give
                            ' 10*3/100*25 = 7.5.
                            red("PorezIznos") = CDec(red("Cijena")) * CDec(red("Kolicina")) / 100 * CDec(red("PorezStopa"))

                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                red("RabatIznos") = Math.Round(CDec(red("Rabat")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                red("Iznos") = Math.Round(CDec(red("Cijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("RabatIznos") = CDec(red("Rabat")) * CDec(red("Kolicina"))
                                red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))
                                red("Iznos") = CDec(red("Cijena")) * CDec(red("Kolicina"))
                            End If


                            ' Ukupno is always rounded, even without strict calculation.
                            ' Continuing the example with two decimals configured, Iznos 30 plus
                            ' tax 7.5 gives 37.50.
                            red("Ukupno") = Math.Round(CDec(red("Iznos")) + CDec(red("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                            red("rbr") = rbr
                            rbr += 1
                            ' artikal 1 marks goods. Production lines use 3 and service-receipt
                            ' services use 0.
                            red("artikal") = 1
                            m_Tablica.Rows.Add(red)
                        Loop
                        .Close()
                    End With

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    veza.Close()
                End Try

            End Using

        End If
    End Function

    ''' <summary>
    ''' Appends the products of the production work orders in indexiProizvodnja with every money
    ''' column set to zero. It also keeps the IDs in IndexiRadniNalogProizvodnja.
    ''' </summary>
    Public Function UcitajRobuIzRadniNalogProizvodnja(ByVal indexiProizvodnja As Integer()) As Byte

        If indexiProizvodnja IsNot Nothing Then

            IndexiRadniNalogProizvodnja = indexiProizvodnja
            Dim indexi As String = DajIndexiSqlIn(IndexiRadniNalogProizvodnja)

            Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)

                Try
                    ' One command carries two statements: first the product lines, then the first
                    ' non-null partner among the listed orders. The reader moves between them with
                    ' NextResult.
                    Dim upit As String = "SELECT IDProizvod, 
                                        Sifra, 
                                        Naziv, 
                                        IDMjera,
                                        IDPorez, 
                                        Kolicina, 
                                        3 AS artikal,  
                                        Napomena, 
                                        Dodatni1,
                                        Dodatni2,
                                        Dodatni3,
                                        Dodatni4,
                                        Dodatni5,
                                        Dodatni6,
                                        Rbr  
                                    FROM RadniNalogProizvodi  
                                    WHERE IDRadniNalog IN " & indexi & ";"

                    upit = upit & vbNewLine & "SELECT IDPartner FROM RadniNalog WHERE ID IN " & indexi & " AND IDPartner IS NOT NULL LIMIT 1"

                    Dim komanda As New SQLite.SQLiteCommand(upit, veza)

                    veza.Open()


                    Dim citac = komanda.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim rbr As Integer = 1

                    With citac
                        Dim red As DataRow = Nothing

                        Do While .Read

                            red = m_Tablica.NewRow
                            red("IDArtikal") = .Item("IDProizvod")
                            red("Sifra") = .Item("Sifra")
                            red("Naziv") = .Item("Naziv")

                            If bPredlozakPonuda.PonudaArtikliDodatno Then
                                red("DodatniTekst") = .Item("Napomena")
                            End If

                            red("Mjera") = .Item("IDMjera")

                            ' DBNull.ToString gives an empty string, so both a missing tax ID and
                            ' -1 fall back to kGlavna.DajOsnovniIDPorez. The rate is then looked
                            ' up for whichever ID was stored.
                            If .Item("IDPorez").ToString.Length = 0 OrElse .Item("IDPorez").ToString = "-1" Then
                                red("TBP") = kGlavna.DajOsnovniIDPorez

                            Else
                                red("TBP") = .Item("IDPorez")

                            End If
                            red("PorezStopa") = kGlavna.DajPorezStopa(CInt(red("TBP")))


                            ' Builds the column names so that Dodatni1 to Dodatni6 from the query
                            ' land in Dodatno1 to Dodatno6 of the row.
                            For i = 1 To 6
                                red("Dodatno" & i.ToString) = .Item("Dodatni" & i.ToString)
                            Next

                            red("Kolicina") = .Item("Kolicina")
                            ' No prices are read from the work order, so each price, discount, tax
                            ' and total column is set to 0.
                            red("CijenaNabava") = 0
                            red("NabCijena") = 0
                            red("RabatPosto") = 0
                            red("Rabat") = 0
                            red("RabatIznos") = 0
                            red("PopustPosto") = 0
                            red("Popust") = 0
                            red("Cijena") = 0
                            red("NabavaIznos") = 0
                            red("Iznos") = 0

                            red("PorezIznos") = 0

                            red("IznosMinusPopust") = 0
                            red("Ukupno") = 0
                            red("artikal") = 3
                            red("rbr") = rbr


                            rbr += 1
                            m_Tablica.Rows.Add(red)
                        Loop
                        ' LIMIT 1 leaves at most one row here. If no order has a partner, Partner
                        ' keeps its previous value.
                        .NextResult()
                        If .Read Then
                            Partner = .Item(0)
                        End If


                        .Close()
                    End With

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    veza.Close()
                End Try

            End Using

            ' The handler is invoked directly with Nothing for sender and e. It runs after the
            ' Using block, so it also runs when the query failed.
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Appends both goods and services from the service work orders linked to the receipts in
    ''' indexiServisnePrimke, and keeps those IDs in _IndexiServisnePrimke.
    ''' </summary>
    Public Function UcitajRobuIzServsnihPrimki(ByVal indexiServisnePrimke As Integer()) As Byte
        If indexiServisnePrimke IsNot Nothing Then
            _IndexiServisnePrimke = indexiServisnePrimke

            Dim IndexiString As String = DajIndexiSqlIn(_IndexiServisnePrimke)

            Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    veza.Open()
                    Dim upit As String

                    ' LIMIT 1 takes a single receipt's date, which decides the conversion for all
                    ' the receipts listed.
                    Dim komanda As New SQLite.SQLiteCommand("SELECT Datum FROM ServisPrimke WHERE ID IN " & IndexiString & " LIMIT 1", veza)

                    Dim datumPrimke As Date = komanda.ExecuteScalar

                    ' Unlike the delivery-note loader, this condition does not check
                    ' kGlavna.UcitajEuroIzKune.
                    Dim primjeniEUR As Boolean = datumPrimke.Year < 2023 And _Datum.Year > 2022

                    ' The IN subquery is left open here. Its closing parenthesis is added together
                    ' with the UNION ALL below.
                    upit = "SELECT IDArtikal, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, T1.NabCijena, T1.Cijena, 0, 0, T1.Cijena, 1 AS artikal,  Dodatno, Rbr  FROM ServisRadniNalogRoba T1 INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID WHERE T1.IDNalog IN (SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & IndexiString
                    If primjeniEUR Then
                        upit = "SELECT IDArtikal, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, round((T1.NabCijena/7.5345),2), round((T1.Cijena/7.5345),2), 0, 0, round((T1.Cijena/7.5345),2), 1 AS artikal,  Dodatno, Rbr  FROM ServisRadniNalogRoba T1 INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID WHERE T1.IDNalog IN (SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & IndexiString
                    End If
                    ' UNION ALL keeps duplicate rows, and the ORDER BY Rbr at the end sorts the
                    ' combined result.
                    upit = upit & vbCrLf & ") UNION ALL " & vbCrLf

                    If Not primjeniEUR Then
                        ' Services have no purchase price, so position 7 is 0. artikal 0 marks
                        ' services, against 1 for goods.
                        upit = upit & "SELECT IDUsluga, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, 0, T1.Cijena, 0, 0, T1.Cijena, 0 AS artikal,  Dodatno, Rbr  FROM ServisRadniNalogUsluge T1 INNER JOIN Usluge T2 ON T1.IDUsluga = T2.ID LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID WHERE T1.IDNalog IN (SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & IndexiString & ") ORDER BY Rbr;"
                    Else
                        upit = upit & "SELECT IDUsluga, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, 0, round((T1.Cijena/7.5345),2), 0, 0, round((T1.Cijena/7.5345),2), 0 AS artikal,  Dodatno, Rbr  FROM ServisRadniNalogUsluge T1 INNER JOIN Usluge T2 ON T1.IDUsluga = T2.ID LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID WHERE T1.IDNalog IN (SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & IndexiString & ") ORDER BY Rbr;"
                    End If


                    ' A third statement reads Partner from the first receipt only, after
                    ' NextResult moves past the union.
                    upit = upit & vbNewLine & "SELECT IDPartner FROM ServisPrimke WHERE ID = " & _IndexiServisnePrimke(0).ToString

                    komanda.CommandText = upit

                    ' Rows arrive sorted by the source Rbr, but each one receives a new rbr
                    ' counting from 1.
                    Dim citac = komanda.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim rbr As Integer = 1

                    With citac
                        Dim red As DataRow = Nothing

                        Do While .Read
                            red = m_Tablica.NewRow

                            red("IDArtikal") = .Item(0)
                            red("Sifra") = .Item(1)
                            red("Naziv") = .Item(2)

                            If bPredlozakPonuda.PonudaArtikliDodatno Then
                                red("DodatniTekst") = .Item("Dodatno")
                            End If

                            red("Mjera") = .Item(3)
                            red("TBP") = .Item(4)
                            red("PorezStopa") = .Item(5)
                            red("Kolicina") = .Item(6)
                            red("CijenaNabava") = .Item(7)

                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                red("NabCijena") = Math.Round(CDec(.Item(8)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("NabCijena") = CDec(.Item(8))
                            End If

                            red("RabatPosto") = 0
                            red("Rabat") = 0
                            red("RabatIznos") = 0
                            red("PopustPosto") = 0
                            red("Popust") = 0

                            red("Cijena") = red("NabCijena")

                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                red("NabavaIznos") = Math.Round(CDec(red("NabCijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                red("Iznos") = Math.Round(CDec(red("Cijena")) * CDec(red("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("NabavaIznos") = CDec(red("NabCijena")) * CDec(red("Kolicina"))
                                red("Iznos") = CDec(red("Cijena")) * CDec(red("Kolicina"))
                            End If

                            ' This uses the same unrounded tax formula as the delivery-note
                            ' loader, applied to Cijena times Kolicina.
                            red("PorezIznos") = CDec(red("Cijena")) * CDec(red("Kolicina")) / 100 * CDec(red("PorezStopa"))

                            ' No discount is applied, so IznosMinusPopust equals Iznos. Ukupno is
                            ' that amount plus tax, rounded.
                            red("IznosMinusPopust") = red("Iznos")
                            red("Ukupno") = Math.Round(CDec(red("IznosMinusPopust")) + CDec(red("PorezIznos")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' artikal is taken from the query so that goods and services keep
                            ' their separate markers.
                            red("artikal") = .Item("artikal")

                            red("rbr") = rbr

                            rbr += 1
                            m_Tablica.Rows.Add(red)

                        Loop
                        .NextResult()
                        If .Read Then
                            Partner = .Item(0)
                        End If

                        .Close()
                    End With

                Catch ex As Exception
                Finally
                    veza.Close()
                End Try

            End Using
            ' As in the production loader, the handler is called with Nothing arguments, whether
            ' or not loading succeeded.
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End If
    End Function

#End Region


End Class
