' Works out the number of a new invoice and appends line items to it from other documents in the
' local SQLite database. NoviBroj sets m_Broj either from the fiscalization object or from the
' highest stored number plus one, then checks the payment reference with provjeriPozivNaBroj. The
' three loaders add rows to the shared m_Tablica from incoming invoices, service receipts or
' production work orders. Each loader numbers its rows from 1 and sets discounts and rebates to
' zero; the service and production loaders also set Partner and then call
' m_TablaArtikli_RowChanged. Every method opens its own connection from
' bOpcijeLokalno.ConnectionString and shows errors in a message box instead of throwing them.
Option Compare Text

Imports System.Data.SQLite

Partial Public Class NovaFaktura
    Implements IDisposable
    Implements System.ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Puts the next number in m_Broj. Both branches end in provjeriPozivNaBroj, so the payment
    ''' reference is checked after every numbering attempt, including one that failed.
    ''' </summary>
    Public Function NoviBroj() As Byte

        Dim mFiskalizacija As Boolean

        ' Picks the wholesale flag for Veleprodaja and the retail flag for any other _Sustav
        ' value. mFiskalizacija stays False when kFiskalizacija is Nothing, so the database branch
        ' below is used.
        If kFiskalizacija IsNot Nothing Then
            If _Sustav = Enumi.iSustav.Veleprodaja Then
                mFiskalizacija = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                mFiskalizacija = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If

        ' The fiscalization number is used only when the object exists, its business unit is set,
        ' and fiscalization is on for the current system. Failing any one of these falls back to
        ' counting stored invoices.
        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso mFiskalizacija Then
            m_Broj = kFiskalizacija.DajBrojRacuna(_Sustav, _Datum)
            provjeriPozivNaBroj()
        Else

            Using sqlCon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try

                    sqlCon.Open()
                    Dim mReturn As Object

                    ' Numbering is per calendar year, because the year that strftime takes from
                    ' Datum must equal _Datum.Year as text. For example, if the highest Broj in
                    ' 2024 is 41, this returns 42.
                    Dim mSql As String = "SELECT MAX(Broj) +1 FROM Fakture WHERE strftime('%Y',Datum) = '" & _Datum.Year.ToString & "'"


                    ' Retail numbers come from FaktureMalo. String.Replace swaps the table name in
                    ' the text built above, and that text has only one occurrence of it.
                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        mSql = mSql.Replace("Fakture", "FaktureMalo")

                        ' This condition must match the one that adds the parameter below, so that
                        ' the @Datum placeholder and its value always appear together.
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            ' Only invoices dated on or after the numbering start date are
                            ' counted. Earlier invoices from the same year are ignored, so the
                            ' first invoice after that date gets the default start number.
                            mSql &= " AND Datum >= @Datum"
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            mSql &= " AND Datum >= @Datum"
                        End If
                    End If


                    Dim sqlCmd As New SQLiteCommand(mSql, sqlCon)

                    If _Sustav = Enumi.iSustav.Maloprodaja Then
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            sqlCmd.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            sqlCmd.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                        End If
                    End If


                    mReturn = sqlCmd.ExecuteScalar


                    ' MAX over no matching rows gives NULL, which arrives as DBNull. A year with
                    ' no invoices therefore starts at 1 when _Numeriranje is 0, and at _NumerStart
                    ' otherwise.
                    If mReturn IsNot Nothing Then
                        If mReturn.Equals(DBNull.Value) = False Then
                            m_Broj = CInt(mReturn)
                        Else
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
                    ' After an error m_Broj keeps whatever value it had before.
                    MsgBox(ex.Message)
                Finally
                    sqlCon.Close()
                    provjeriPozivNaBroj()
                End Try
            End Using
        End If

    End Function

    ''' <summary>
    ''' Appends the goods lines of the incoming invoices listed in mIndexi to m_Tablica, with prices
    ''' converted where needed. A Nothing array does nothing. An empty array fails at mIndexi(0) and
    ''' ends in the message box before any row is added.
    ''' </summary>
    Public Function UcitajRobuIzUlaznih(mIndexi() As Integer) As Byte

        If mIndexi Is Nothing = False Then
            Using sqlCon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    sqlCon.Open()

                    Dim sqlCmd As New SQLiteCommand("SELECT  Datum  FROM UFakture WHERE ID = " & mIndexi(0).ToString, sqlCon)
                    Dim mDatum As Date = CDate(sqlCmd.ExecuteScalar)
                    ' Each source invoice's own date decides the currency of its lines. Conversion
                    ' applies only when that source is from before 2023, this invoice is from 2023
                    ' or later, and the option is on.
                    Dim mEuro As Boolean = _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                    ' One query per ID reuses sqlCmd. mStari stays empty when mEuro is False, so
                    ' no conversion happens then.
                    Dim mStari As New List(Of Integer)
                    For Each mID As Integer In mIndexi
                        sqlCmd.CommandText = "SELECT  Datum  FROM UFakture WHERE ID = " & mID.ToString
                        If mEuro AndAlso CDate(sqlCmd.ExecuteScalar).Year < 2023 Then mStari.Add(mID)
                    Next
                    Dim mKuna As Boolean = mStari.Count > 0 ' do prije godine 2023, racuni su u valuti kune



                    ' Rows are read by column position below: 0 through 5 are the item and tax
                    ' data, 6 is Kolicina, 7 is NabCijena and 8 is ProdCijena. Adding or
                    ' reordering columns would shift that mapping. Only goods lines (artikal = 1)
                    ' are taken.
                    Dim mSql As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "

                    If mKuna Then
                        Dim mStariIn As String = DajIndexiSqlIn(mStari.ToArray)
                        ' Only lines whose IDUFaktura is in mStari are divided by 7.5345 and
                        ' rounded to two decimals; lines from other invoices keep their stored
                        ' prices. For example, 75.35 becomes 10.00.
                        mSql = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((NabCijena/7.5345),2) ELSE NabCijena END AS NabCijena, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END AS ProdCijena, 0, 0, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END, artikal, (SELECT Dodatno FROM Artikli WHERE ID = IDArtikal) AS Dodatno FROM UFaktureArtikli WHERE artikal = 1 AND IDUFaktura IN "
                    End If

                    ' The IN clause takes whatever DajIndexiSqlIn returns for the full index
                    ' array, so it has to be a list SQLite accepts after IN.
                    mSql = mSql & DajIndexiSqlIn(mIndexi)

                    ' Lines come grouped by source invoice and keep their original order inside
                    ' each group. The rbr written below replaces the source numbering.
                    mSql = mSql & " ORDER BY IDUFaktura, rbr"
                    sqlCmd.CommandText = mSql
                    ' With CloseConnection, closing the reader also closes sqlCon.
                    Dim sqlRdr As SQLiteDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim mRbr As Integer = 1
                    Using sqlRdr
                        Dim dRow As DataRow = Nothing
                        Do While sqlRdr.Read
                            dRow = m_Tablica.NewRow
                            dRow("IDArtikal") = sqlRdr(0)
                            dRow("Sifra") = sqlRdr(1)
                            dRow("Naziv") = sqlRdr(2)
                            If bPredlozakFaktura.FakturaArtikliDodatno Then dRow("DodatniTekst") = sqlRdr("Dodatno")
                            dRow("Mjera") = sqlRdr(3)
                            dRow("TBP") = sqlRdr(4)
                            dRow("PorezStopa") = sqlRdr(5)
                            dRow("Kolicina") = sqlRdr(6)
                            ' The source purchase price goes into CijenaNabava. The sale price in
                            ' column 8 becomes both NabCijena and Cijena of the new line.
                            dRow("CijenaNabava") = sqlRdr(7)
                            dRow("PopustPosto") = CDec(0)
                            dRow("Popust") = CDec(0)
                            dRow("RabatPosto") = CDec(0)
                            dRow("Rabat") = CDec(0)
                            ' In strict mode the unit price and each amount are rounded to
                            ' FakturaCijenaDecimala using ZaokruzivanjeDecimala. PorezIznos is not
                            ' rounded in either mode.
                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                dRow("NabCijena") = Math.Round(CDec(sqlRdr(8)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                dRow("Cijena") = dRow("NabCijena")
                                ' Tax is price × quantity / 100 × rate. For example, 12.50 × 3 /
                                ' 100 × 25 = 9.375, and Iznos is 37.50.
                                dRow("PorezIznos") = CDec(dRow("Cijena")) * CDec(dRow("Kolicina")) / 100 * CDec(dRow("PorezStopa"))
                                dRow("RabatIznos") = Math.Round(CDec(dRow("Rabat")) * CDec(dRow("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                dRow("NabavaIznos") = Math.Round(CDec(dRow("NabCijena")) * CDec(dRow("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                dRow("Iznos") = Math.Round(CDec(dRow("Cijena")) * CDec(dRow("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                dRow("NabCijena") = sqlRdr(8)
                                dRow("Cijena") = dRow("NabCijena")
                                dRow("PorezIznos") = CDec(dRow("Cijena")) * CDec(dRow("Kolicina")) / 100 * CDec(dRow("PorezStopa"))
                                dRow("RabatIznos") = CDec(dRow("Rabat")) * CDec(dRow("Kolicina"))
                                dRow("NabavaIznos") = CDec(dRow("NabCijena")) * CDec(dRow("Kolicina"))
                                dRow("Iznos") = CDec(dRow("Cijena")) * CDec(dRow("Kolicina"))
                            End If
                            dRow("IznosMinusPopust") = dRow("Iznos")
                            ' No discount is applied, so Ukupno is Iznos plus tax; with the
                            ' numbers above that is 46.875, not rounded here.
                            dRow("Ukupno") = CDec(dRow("Iznos")) + CDec(dRow("PorezIznos"))

                            ' rbr starts at 1 on every call, whatever rows m_Tablica already has.
                            dRow("rbr") = mRbr
                            mRbr += 1

                            dRow("artikal") = 1

                            m_Tablica.Rows.Add(dRow)

                        Loop
                        sqlRdr.Close()
                        sqlRdr = Nothing
                    End Using


                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    sqlCon.Close()
                End Try
            End Using
        End If


    End Function

    ''' <summary>
    ''' Returns the receipt IDs that UcitajRobuIzServsnihPrimki last stored.
    ''' </summary>
    Public ReadOnly Property IndexiServisnePrimke() As Integer()
        Get
            Return _IndexiServisnePrimke
        End Get
    End Property

    ''' <summary>
    ''' Appends the goods and services from the work orders of the listed service receipts to
    ''' m_Tablica, then takes the partner of the first receipt. The IDs are stored before loading,
    ''' so they stay stored even if loading fails.
    ''' </summary>
    Public Function UcitajRobuIzServsnihPrimki(indexiServisnePrimke() As Integer) As Byte

        If indexiServisnePrimke Is Nothing = False Then
            _IndexiServisnePrimke = indexiServisnePrimke
            Dim mIndexi As String = DajIndexiSqlIn(_IndexiServisnePrimke)

            Using sqlCon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    sqlCon.Open()
                    ' LIMIT 1 without ORDER BY returns the date of one matching receipt. That
                    ' single date decides the currency for every line loaded.
                    Dim sqlCmd As New SQLiteCommand("SELECT Datum FROM ServisPrimke WHERE ID IN " & mIndexi & " LIMIT 1", sqlCon)
                    Dim mDatum As Date = CDate(sqlCmd.ExecuteScalar)
                    ' For example, a receipt dated 2022-12-28 and an invoice dated 2023-01-05 give
                    ' True, so all prices are divided by 7.5345 and rounded to two decimals.
                    Dim mKuna As Boolean = (mDatum.Year < 2023 And _Datum.Year > 2022) ' do prije godine 2023, racuni su u valuti kune


                    ' Goods are tagged artikal 1. The subquery parenthesis is left open here and
                    ' is closed where the UNION ALL is appended.
                    Dim mSql As String = "SELECT IDArtikal, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, T1.NabCijena, T1.Cijena, 0, 0, T1.Cijena, 1 AS artikal,  Dodatno, Rbr  " &
                    "FROM ServisRadniNalogRoba T1 " &
                    "INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID " &
                    "LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID " &
                    "WHERE T1.IDNalog IN (" &
                    "SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & mIndexi

                    If mKuna Then
                        mSql = "SELECT IDArtikal, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, round((T1.NabCijena/7.5345),2), round((T1.Cijena/7.5345),2), 0, 0, round((T1.Cijena/7.5345),2), 1 AS artikal,  Dodatno, Rbr  " &
                    "FROM ServisRadniNalogRoba T1 " &
                    "INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID " &
                    "LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID " &
                    "WHERE T1.IDNalog IN (" &
                    "SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & mIndexi
                    End If


                    ' This closes the goods subquery. UNION ALL keeps rows that are identical in
                    ' every column. The final ORDER BY Rbr sorts goods and services together.
                    mSql &= vbNewLine & ") UNION ALL " & vbNewLine
                    If mKuna = False Then
                        ' Service rows put IDUsluga in the IDArtikal position, use a purchase
                        ' price of 0 and are tagged artikal 0. They share column order and count
                        ' with the goods query, as UNION ALL requires.
                        mSql &= "SELECT IDUsluga, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, 0, T1.Cijena, 0, 0, T1.Cijena, 0 AS artikal,  Dodatno, Rbr  " &
                "FROM ServisRadniNalogUsluge T1 " &
                "INNER JOIN Usluge T2 ON T1.IDUsluga = T2.ID " &
                "LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID " &
                "WHERE T1.IDNalog IN (" &
                "SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & mIndexi & ") ORDER BY Rbr;"
                    Else
                        mSql &= "SELECT IDUsluga, T2.Sifra, T2.Naziv, Mjera, tbp, Stopa, T1.Kolicina, 0, round((T1.Cijena/7.5345),2), 0, 0, round((T1.Cijena/7.5345),2), 0 AS artikal,  Dodatno, Rbr  " &
                "FROM ServisRadniNalogUsluge T1 " &
                "INNER JOIN Usluge T2 ON T1.IDUsluga = T2.ID " &
                "LEFT OUTER JOIN Porezi on T2.TBP = Porezi.ID " &
                "WHERE T1.IDNalog IN (" &
                "SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & mIndexi & ") ORDER BY Rbr;"
                    End If

                    ' A second statement in the same command text produces a second result set,
                    ' which is read after NextResult.
                    mSql &= vbNewLine & "SELECT IDPartner FROM ServisPrimke WHERE ID = " & _IndexiServisnePrimke(0).ToString
                    sqlCmd.CommandText = mSql

                    Dim sqlRdr As SQLiteDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim mRbr As Integer = 1
                    Using sqlRdr
                        Dim dRow As DataRow = Nothing
                        Do While sqlRdr.Read
                            dRow = m_Tablica.NewRow
                            dRow("IDArtikal") = sqlRdr(0)
                            dRow("Sifra") = sqlRdr(1)
                            dRow("Naziv") = sqlRdr(2)
                            If bPredlozakFaktura.FakturaArtikliDodatno Then dRow("DodatniTekst") = sqlRdr("Dodatno")
                            dRow("Mjera") = sqlRdr(3)
                            dRow("TBP") = sqlRdr(4)
                            dRow("PorezStopa") = sqlRdr(5)
                            dRow("Kolicina") = sqlRdr(6)
                            ' CijenaNabava is the stored purchase price for goods and 0 for
                            ' services. The price in column 8 becomes NabCijena and Cijena.
                            dRow("CijenaNabava") = sqlRdr(7)
                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                dRow("NabCijena") = Math.Round(CDec(sqlRdr(8)), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                dRow("NabCijena") = CDec(sqlRdr(8))
                            End If
                            dRow("PopustPosto") = CDec(0)
                            dRow("Popust") = CDec(0)
                            dRow("RabatPosto") = CDec(0)
                            dRow("Rabat") = CDec(0)
                            dRow("RabatIznos") = CDec(0)
                            dRow("Cijena") = dRow("NabCijena")
                            dRow("PorezIznos") = CDec(dRow("Cijena")) * CDec(dRow("Kolicina")) / 100 * CDec(dRow("PorezStopa"))
                            If bOpcijeTvrtka.StriktnoRacunanje Then
                                dRow("NabavaIznos") = Math.Round(CDec(dRow("NabCijena")) * CDec(dRow("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                dRow("Iznos") = Math.Round(CDec(dRow("Cijena")) * CDec(dRow("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                dRow("NabavaIznos") = CDec(dRow("NabCijena")) * CDec(dRow("Kolicina"))
                                dRow("Iznos") = CDec(dRow("Cijena")) * CDec(dRow("Kolicina"))
                            End If
                            dRow("IznosMinusPopust") = dRow("Iznos")
                            ' Unlike the incoming-invoice loader, Ukupno is rounded here. For
                            ' example, 37.50 + 9.375 with two decimals gives 46.88 under
                            ' away-from-zero rounding, or 46.88 under banker's rounding too, since
                            ' 9.375 ends the sum in …875.
                            dRow("Ukupno") = Math.Round(CDec(dRow("IznosMinusPopust")) + CDec(dRow("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' The tag comes from the query, so goods keep 1 and services keep 0.
                            dRow("artikal") = sqlRdr("artikal")
                            dRow("rbr") = mRbr
                            mRbr += 1
                            m_Tablica.Rows.Add(dRow)

                        Loop
                        ' Moves to the partner query. If the first receipt has no row, Partner
                        ' keeps its earlier value.
                        sqlRdr.NextResult()
                        If sqlRdr.Read Then
                            Partner = CInt(sqlRdr(0))
                        End If

                        sqlRdr.Close()
                        sqlRdr = Nothing

                    End Using
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    sqlCon.Close()
                End Try
            End Using

            ' Runs after the connection block, so it runs even when loading stopped on a caught
            ' error.
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End If


    End Function

    ''' <summary>
    ''' Appends the products of the listed production work orders to m_Tablica with every price at
    ''' zero, then sets Partner from one of those orders.
    ''' </summary>
    Public Function UcitajRobuIzRadniNalogProizvodnja(indexiProizvodnja() As Integer) As Byte

        If indexiProizvodnja Is Nothing = False Then

            ' The IDs are stored before loading and stay stored even if the query fails.
            IndexiRadniNalogProizvodnja = indexiProizvodnja

            Dim mIndexi As String = DajIndexiSqlIn(IndexiRadniNalogProizvodnja)
            Dim mSql As String


            Using sqlCon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try

                    ' Products are tagged artikal 3. There is no ORDER BY, and the selected Rbr is
                    ' not used; rows are numbered in the order they arrive.
                    mSql = "SELECT IDProizvod, 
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
                                    WHERE IDRadniNalog IN " & mIndexi & ";"


                    ' Any one listed order that has a partner supplies Partner; the query fixes no
                    ' order among them.
                    mSql &= vbNewLine & "SELECT IDPartner FROM RadniNalog WHERE ID IN " & mIndexi & " AND IDPartner IS NOT NULL LIMIT 1"

                    sqlCon.Open()
                    Dim sqlCmd As New SQLiteCommand(mSql, sqlCon)
                    Dim sqlRdr As SQLiteDataReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
                    Dim mRbr As Integer = 1
                    Using sqlRdr
                        Dim dRow As DataRow = Nothing
                        Do While sqlRdr.Read
                            dRow = m_Tablica.NewRow
                            dRow("IDArtikal") = sqlRdr("IDProizvod")
                            dRow("Sifra") = sqlRdr("Sifra")
                            dRow("Naziv") = sqlRdr("Naziv")
                            ' This loader checks the offer template flag, while the others check
                            ' the invoice template flag.
                            If bPredlozakPonuda.PonudaArtikliDodatno Then dRow("DodatniTekst") = sqlRdr("Napomena")
                            dRow("Mjera") = sqlRdr("IDMjera")
                            ' A NULL IDPorez turns into an empty string through ToString. Both an
                            ' empty value and -1 fall back to the default tax ID, and the rate is
                            ' then looked up for whichever ID was chosen.
                            If sqlRdr("IDPorez").ToString.Length = 0 OrElse sqlRdr("IDPorez").ToString = "-1" Then
                                dRow("TBP") = kGlavna.DajOsnovniIDPorez
                            Else
                                dRow("TBP") = sqlRdr("IDPorez")
                            End If
                            dRow("PorezStopa") = kGlavna.DajPorezStopa(CInt(dRow("TBP")))

                            ' Copies Dodatni1..6 into Dodatno1..6; both name sets must exist with
                            ' these exact suffixes.
                            For i As Integer = 1 To 6
                                dRow("Dodatno" & i.ToString) = sqlRdr("Dodatni" & i.ToString)
                            Next

                            dRow("Kolicina") = sqlRdr("Kolicina")
                            ' Every price and amount starts at zero, so Ukupno stays 0 until those
                            ' values are set.
                            dRow("CijenaNabava") = CDec(0)
                            dRow("NabCijena") = CDec(0)
                            dRow("RabatPosto") = CDec(0)
                            dRow("Rabat") = CDec(0)
                            dRow("RabatIznos") = CDec(0)
                            dRow("PopustPosto") = CDec(0)
                            dRow("Popust") = CDec(0)
                            dRow("Cijena") = CDec(0)
                            dRow("NabavaIznos") = CDec(0)
                            dRow("Iznos") = CDec(0)
                            dRow("PorezIznos") = CDec(0)
                            dRow("IznosMinusPopust") = CDec(0)
                            dRow("Ukupno") = CDec(0)
                            dRow("artikal") = 3
                            dRow("rbr") = mRbr
                            mRbr += 1
                            m_Tablica.Rows.Add(dRow)

                        Loop

                        sqlRdr.NextResult()
                        ' If no listed order has a partner, Partner keeps its earlier value.
                        If sqlRdr.Read Then
                            Partner = CInt(sqlRdr(0))
                        End If

                        sqlRdr.Close()
                        sqlRdr = Nothing

                    End Using

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally

                    sqlCon.Close()

                End Try
            End Using

            ' Like the service loader, this runs after the connection block, whether or not
            ' loading succeeded.
            m_TablaArtikli_RowChanged(Nothing, Nothing)


        End If


    End Function

End Class
