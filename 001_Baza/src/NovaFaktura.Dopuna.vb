' Writes one instalment sale through the caller's SQLite command. First it writes the ProdajaRate
' header and its instalments in Rate. When a percentage is set, it raises the invoice lines in
' m_Tablica. It then writes the totals to RateOsnovni and the lines to RateOsnovniArtikli with
' their normative components, and lowers stock both in Artikli and in the cached
' kGlavna.TablaArtikli. Each step needs the row ID of the one before it, read with
' last_insert_rowid, so the order of the inserts matters. The command is reused throughout, and
' every step replaces its text and resets its parameters before running.
Imports System.Data.SQLite

''' <summary>
''' NovaFaktura's write of an instalment sale, as its twin in NovaInoFaktura does it.
''' </summary>
Partial Public Class NovaFaktura

    ''' <summary>
    ''' Returns True only when every write succeeds and the first instalment equals m_SveUkupno. Any
    ''' exception, including the ones rethrown inside, ends in False. Rows this command already
    ''' wrote are not undone here.
    ''' </summary>
    Private Function UnesiProdajuNaRate(ByVal dbKomanda As SQLiteCommand) As Boolean
        Try
            Dim result As Object

            ' The raised sale amount is stored before any write, so it is set even when a later
            ' step fails.
            _IznosDokumentaZaRatu = _UnosProdajeRate.IznosProdajeUvecan

            'ProdajaRate
            'VrstaDokumenta: 1-Račun | 2-Otpremnica
            dbKomanda.CommandText = "INSERT INTO ProdajaRate (Datum, BrojRata, OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD, BoolArtikliTekst, DodatniTekstArtikli, UvecanjePosto, VrstaDokumenta) " & _
                                    "VALUES (@Datum, @BrojRata, @OpcijaRate, @SDUM, @SBD, @SBDV, @SDUMK, @SDUMD, @BoolArtikliTekst, @NaziviArtikalaTekst, @UvecanjePosto, @VrstaDokumenta)"
            ' Clear drops whatever parameters the caller left on the shared command. Wholesale
            ' (Veleprodaja) writes 1 and any other system writes 2, as the comment above maps
            ' them.
            With dbKomanda.Parameters
                .Clear()
                .AddWithValue("@Datum", _Datum)
                .AddWithValue("@BrojRata", _UnosProdajeRate.BrojRata)
                .AddWithValue("@OpcijaRate", _UnosProdajeRate.OpcijaRate)
                .AddWithValue("@SDUM", _UnosProdajeRate.SvakogDatumaUMjesecu)
                .AddWithValue("@SBD", _UnosProdajeRate.SvakihBrojDana)
                .AddWithValue("@SBDV", _UnosProdajeRate.SvakihBrojDanaValuta)
                .AddWithValue("@SDUMK", _UnosProdajeRate.SvakogDanaUMjesecuKoji)
                .AddWithValue("@SDUMD", _UnosProdajeRate.SvakogDanaUMjesecuDan)
                ' The flag and the extra text are kept on the instance as well as written to the
                ' row.
                bArtikliNaziv = _UnosProdajeRate.BoolArtikalNaziv
                ' The Boolean is stored as the integer 1 or 0.
                .AddWithValue("@BoolArtikliTekst", If(_UnosProdajeRate.BoolArtikalNaziv, 1, 0))
                strArtikliNaziv = _UnosProdajeRate.DodatniTekstArtikli
                .AddWithValue("@NaziviArtikalaTekst", _UnosProdajeRate.DodatniTekstArtikli)
                .AddWithValue("@UvecanjePosto", _UnosProdajeRate.UvecanjePosto)
                If (_Sustav = Enumi.iSustav.Veleprodaja) Then
                    .AddWithValue("@VrstaDokumenta", 1)
                Else
                    .AddWithValue("@VrstaDokumenta", 2)
                End If
            End With
            ' The exception is rethrown unchanged; the outer Catch turns it into False.
            Try
                dbKomanda.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            End Try

            ' last_insert_rowid gives the rowid of the latest insert on this connection, so it
            ' must run right after the ProdajaRate insert. If it returns nothing or DBNull,
            ' _IDProdajaRate keeps its earlier value.
            dbKomanda.CommandText = "SELECT last_insert_rowid()"
            result = dbKomanda.ExecuteScalar()
            If (result IsNot Nothing) AndAlso (result.Equals(DBNull.Value) = False) Then _IDProdajaRate = CInt(result)

            'Rate           -1 oznaka da se insertira prodaja
            dbKomanda.CommandText = "INSERT INTO Rate (IDProdajaRate, Rata, DatumZadan, Iznos, VrstaDokumenta) VALUES (@IDProdajaRate, @Rata, @DatumZadan, @Iznos, -1)"
            ' The four parameters are typed once and only their values change per instalment;
            ' index 0 is @IDProdajaRate, which is the same for every row.
            With dbKomanda.Parameters
                .Clear()
                .Add(New SQLiteParameter("@IDProdajaRate", DbType.Int32))
                .Add(New SQLiteParameter("@Rata", DbType.Int32))
                .Add(New SQLiteParameter("@DatumZadan", DbType.DateTime))
                .Add(New SQLiteParameter("@Iznos", DbType.Decimal))
            End With
            ' The position matters here: Parameters(0) is @IDProdajaRate because it was added
            ' first.
            dbKomanda.Parameters(0).Value = _IDProdajaRate

            ' Each row of TablaRate is one instalment with its Rata, Datum and Iznos columns. An
            ' empty table writes no instalments and leaves _RataIznos as it was.
            For i As Int32 = 0 To _UnosProdajeRate.TablaRate.Rows.Count - 1
                With dbKomanda.Parameters
                    .Item("@Rata").Value = _UnosProdajeRate.TablaRate.Rows(i)("Rata")
                    .Item("@DatumZadan").Value = _UnosProdajeRate.TablaRate.Rows(i)("Datum")
                    .Item("@Iznos").Value = _UnosProdajeRate.TablaRate.Rows(i)("Iznos")
                End With

                Try
                    dbKomanda.ExecuteNonQuery()
                    ' Only the first instalment's amount is kept, and only after its insert
                    ' succeeds. The check near the end compares it with m_SveUkupno.
                    If (i = 0) Then _RataIznos = CDec(_UnosProdajeRate.TablaRate.Rows(i)("Iznos"))
                Catch ex As Exception
                    Throw
                End Try
            Next

            '
            'Uvecati stavke računa za posto zadan
            '
            If (_UnosProdajeRate.UvecanjePosto > 0) Then
                ' Each invoice line is raised by UvecanjePosto, then its amounts are rebuilt from
                ' the raised price. The last line also absorbs any gap to the raised total.
                Dim dtRow As DataRow
                For i As Integer = 0 To m_Tablica.Rows.Count - 1
                    dtRow = m_Tablica.Rows(i)

                    ' Strict calculation rounds to FakturaCijenaDecimala places with the
                    ' ZaokruzivanjeDecimala mode. The other branch rounds to 2 places with
                    ' Math.Round's default midpoint rule.
                    If (bOpcijeTvrtka.StriktnoRacunanje) Then
                        dtRow.Item("NabCijena") = CDec(dtRow.Item("NabCijena")) + (CDec(dtRow.Item("NabCijena")) / 100D) * _UnosProdajeRate.UvecanjePosto
                        If (CDec(dtRow.Item("RabatPosto")) > 0D) Then dtRow.Item("Rabat") = Math.Round((CDec(dtRow.Item("NabCijena")) / 100D) * CDec(dtRow.Item("RabatPosto")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        dtRow.Item("Cijena") = Math.Round(CDec(dtRow.Item("Cijena")) + ((CDec(dtRow.Item("Cijena")) / 100D) * _UnosProdajeRate.UvecanjePosto), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        dtRow.Item("NabCijena") = CDec(dtRow.Item("Cijena")) + CDec(dtRow.Item("Rabat"))
                        If (CDec(dtRow.Item("RabatPosto")) > 0D) Then dtRow.Item("RabatPosto") = Math.Round(CDec(dtRow.Item("Rabat")) / (CDec(dtRow.Item("NabCijena")) / 100D), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        ' fTemp is the line's net amount divided by 100, so multiplying by the
                        ' rate in percent gives the tax. For example, 209.00 / 100 × 25 = 52.25;
                        ' PorezIznos itself is not rounded.
                        Dim fTemp As Decimal = Math.Round(CDec(dtRow.Item("Cijena")) * CDec(dtRow.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) / 100D
                        dtRow.Item("PorezIznos") = fTemp * CDec(dtRow.Item("PorezStopa"))
                        dtRow.Item("RabatIznos") = Math.Round(CDec(dtRow.Item("Rabat")) * CDec(dtRow.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        dtRow.Item("NabavaIznos") = Math.Round(CDec(dtRow.Item("NabCijena")) * CDec(dtRow.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        dtRow.Item("Iznos") = Math.Round(CDec(dtRow.Item("Cijena")) * CDec(dtRow.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        dtRow.Item("Ukupno") = CDec(dtRow.Item("Iznos")) + CDec(dtRow.Item("PorezIznos"))

                        'Na zadnjem zapisu izjedanciti sveukupno
                        If (i = m_Tablica.Rows.Count - 1) AndAlso (m_SveUkupno <> _UnosProdajeRate.IznosProdajeUvecan) Then
                            ' On the last line, the line total is shifted by the gap between the
                            ' raised sale amount and m_SveUkupno, so the document should end on
                            ' the raised amount.
                            Dim _UkupanIznos As Decimal = CDec(dtRow.Item("Ukupno")) + (_UnosProdajeRate.IznosProdajeUvecan - m_SveUkupno)
                            ' This is the tax's share of a gross amount: a rate of 25 gives 2500 /
                            ' 125 / 100 = 0.2. A gross of 130.65 then splits into 26.13 tax and
                            ' 104.52 net.
                            Dim _PostoOdUkupno As Decimal = (((CDec(dtRow.Item("PorezStopa")) * 100D) / (CDec(dtRow.Item("PorezStopa")) + 100D)) / 100D)
                            dtRow.Item("PorezIznos") = _UkupanIznos * _PostoOdUkupno
                            dtRow.Item("Iznos") = _UkupanIznos - CDec(dtRow.Item("PorezIznos"))
                            ' The price is derived back from the net amount. A Kolicina of 0
                            ' divides by zero here, and the outer Catch returns False.
                            dtRow.Item("Cijena") = Math.Round(CDec(dtRow.Item("Iznos")) / CDec(dtRow.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            dtRow.Item("NabCijena") = CDec(dtRow.Item("Cijena")) + CDec(dtRow.Item("Rabat"))
                            dtRow.Item("RabatPosto") = Math.Round(CDec(dtRow.Item("Rabat")) / (CDec(dtRow.Item("NabCijena")) / 100D), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            dtRow.Item("RabatIznos") = Math.Round(CDec(dtRow.Item("Rabat")) * CDec(dtRow.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            dtRow.Item("NabavaIznos") = Math.Round(CDec(dtRow.Item("NabCijena")) * CDec(dtRow.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            dtRow.Item("Ukupno") = CDec(dtRow.Item("Iznos")) + CDec(dtRow.Item("PorezIznos"))
                        End If
                    Else
                        ' These are the same steps as the strict branch, rounded to 2 decimals.
                        dtRow.Item("NabCijena") = CDec(dtRow.Item("NabCijena")) + (CDec(dtRow.Item("NabCijena")) / 100D) * _UnosProdajeRate.UvecanjePosto
                        If (CDec(dtRow.Item("RabatPosto")) > 0D) Then dtRow.Item("Rabat") = Math.Round((CDec(dtRow.Item("NabCijena")) / 100D) * CDec(dtRow.Item("RabatPosto")), 2)
                        dtRow.Item("Cijena") = Math.Round(CDec(dtRow.Item("Cijena")) + ((CDec(dtRow.Item("Cijena")) / 100D) * _UnosProdajeRate.UvecanjePosto), 2)
                        dtRow.Item("NabCijena") = CDec(dtRow.Item("Cijena")) + CDec(dtRow.Item("Rabat"))
                        If (CDec(dtRow.Item("RabatPosto")) > 0D) Then dtRow.Item("RabatPosto") = Math.Round(CDec(dtRow.Item("Rabat")) / (CDec(dtRow.Item("NabCijena")) / 100D), 2)

                        Dim fTemp As Decimal = Math.Round(CDec(dtRow.Item("Cijena")) * CDec(dtRow.Item("Kolicina")), 2) / 100D
                        dtRow.Item("PorezIznos") = fTemp * CDec(dtRow.Item("PorezStopa"))
                        dtRow.Item("RabatIznos") = Math.Round(CDec(dtRow.Item("Rabat")) * CDec(dtRow.Item("Kolicina")), 2)
                        dtRow.Item("NabavaIznos") = Math.Round(CDec(dtRow.Item("NabCijena")) * CDec(dtRow.Item("Kolicina")), 2)
                        dtRow.Item("Iznos") = Math.Round(CDec(dtRow.Item("Cijena")) * CDec(dtRow.Item("Kolicina")), 2)
                        dtRow.Item("Ukupno") = CDec(dtRow.Item("Iznos")) + CDec(dtRow.Item("PorezIznos"))

                        'Na zadnjem zapisu izjedanciti sveukupno
                        If (i = m_Tablica.Rows.Count - 1) AndAlso (m_SveUkupno <> _UnosProdajeRate.IznosProdajeUvecan) Then
                            Dim _UkupanIznos As Decimal = CDec(dtRow.Item("Ukupno")) + (_UnosProdajeRate.IznosProdajeUvecan - m_SveUkupno)
                            Dim _PostoOdUkupno As Decimal = (((CDec(dtRow.Item("PorezStopa")) * 100D) / (CDec(dtRow.Item("PorezStopa")) + 100D)) / 100D)
                            dtRow.Item("PorezIznos") = _UkupanIznos * _PostoOdUkupno
                            dtRow.Item("Iznos") = _UkupanIznos - CDec(dtRow.Item("PorezIznos"))
                            dtRow.Item("Cijena") = Math.Round(CDec(dtRow.Item("Iznos")) / CDec(dtRow.Item("Kolicina")), 2)
                            dtRow.Item("NabCijena") = CDec(dtRow.Item("Cijena")) + CDec(dtRow.Item("Rabat"))
                            dtRow.Item("RabatPosto") = Math.Round(CDec(dtRow.Item("Rabat")) / (CDec(dtRow.Item("NabCijena")) / 100D), 2)
                            dtRow.Item("RabatIznos") = Math.Round(CDec(dtRow.Item("Rabat")) * CDec(dtRow.Item("Kolicina")), 2)
                            dtRow.Item("NabavaIznos") = Math.Round(CDec(dtRow.Item("NabCijena")) * CDec(dtRow.Item("Kolicina")), 2)
                            dtRow.Item("Ukupno") = CDec(dtRow.Item("Iznos")) + CDec(dtRow.Item("PorezIznos"))
                        End If
                    End If
                Next
                ' The sale is refused unless m_SveUkupno equals the raised amount. The exception
                ' reaches the outer Catch, so the method returns False.
                If (m_SveUkupno <> _UnosProdajeRate.IznosProdajeUvecan) Then Throw New Exception("Unos normativa u račun nije uspio !!!")
            End If


            'RateOsnovni
            dbKomanda.CommandText = "INSERT INTO RateOsnovni(IDProdajaRate, IDPartner, Iznos, Rabat, Ukupno, Porez, Sveukupno, Odgoda) " & _
                                    "VALUES (@IDProdajaRate, @IDPartner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno, @Odgoda)"
            ' The header totals come from the document fields m_* and are linked by the
            ' ProdajaRate ID read above.
            With dbKomanda.Parameters
                .Clear()
                .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                .AddWithValue("@IDPartner", m_Partner)
                .AddWithValue("@Iznos", m_Iznos)
                .AddWithValue("@Rabat", m_Rabat)
                .AddWithValue("@Ukupno", m_Ukupno)
                .AddWithValue("@Porez", m_Porez)
                .AddWithValue("@Sveukupno", m_SveUkupno)
                .AddWithValue("@Odgoda", m_Odgoda)
            End With
            dbKomanda.ExecuteNonQuery()

            'RateOsnovniArtikli
            Dim _IDRateOsnovni As Integer
            ' This reads the new RateOsnovni row ID. If no ID comes back, _IDRateOsnovni stays 0,
            ' an Integer's default.
            dbKomanda.CommandText = "SELECT last_insert_rowid()"
            result = dbKomanda.ExecuteScalar()
            If (result IsNot Nothing) AndAlso (result.Equals(DBNull.Value) = False) Then _IDRateOsnovni = CInt(result)

            ' The line parameters are typed once before the loop. The stock update after the loop
            ' reuses @IDArtikal and @Kolicina from this set.
            With dbKomanda.Parameters
                .Clear()
                .Add("@IDRateOsnovni", DbType.Int32)
                .Add("@IDArtikal", DbType.Int32)
                .Add("@artikal", DbType.Int32)
                .Add("@CijenaNabava", DbType.Decimal)
                .Add("@NabCijena", DbType.Decimal)
                .Add("@Kolicina", DbType.Decimal)
                .Add("@Rabat", DbType.Decimal)
                .Add("@RabatPosto", DbType.Decimal)
                .Add("@Cijena", DbType.Decimal)
                .Add("@TBP", DbType.Int32)
                .Add("@PorezPosto", DbType.Decimal)
                .Add("@PorezIznos", DbType.Decimal)
                .Add("@Ukupno", DbType.Decimal)
                .Add("@rbr", DbType.Int32)
                .Add("@DodatniTekst", DbType.String)
            End With

            ' The text is set again on each pass because the normative step below replaces it with
            ' a SELECT.
            For i As Int32 = 0 To m_Tablica.Rows.Count - 1
                dbKomanda.CommandText = "INSERT INTO RateOsnovniArtikli(IDRateOsnovni, IDArtikal, artikal, CijenaNabava, NabCijena, Kolicina, Rabat, RabatPosto, Cijena, TBP, " & _
                    "PorezPosto, PorezIznos, Ukupno, rbr, DodatniTekst) VALUES (@IDRateOsnovni, @IDArtikal, @artikal, @CijenaNabava, @NabCijena, @Kolicina, @Rabat, @RabatPosto, @Cijena, @TBP, " & _
                    "@PorezPosto, @PorezIznos, @Ukupno, @rbr, @DodatniTekst)"
                With dbKomanda.Parameters
                    .Item("@IDRateOsnovni").Value = _IDRateOsnovni
                    .Item("@IDArtikal").Value = m_Tablica.Rows(i)("IDArtikal")
                    .Item("@artikal").Value = m_Tablica.Rows(i)("artikal")
                    .Item("@CijenaNabava").Value = m_Tablica.Rows(i)("CijenaNabava")
                    .Item("@NabCijena").Value = m_Tablica.Rows(i)("NabCijena")
                    .Item("@Kolicina").Value = m_Tablica.Rows(i)("Kolicina")
                    .Item("@Rabat").Value = m_Tablica.Rows(i)("Rabat")
                    .Item("@RabatPosto").Value = m_Tablica.Rows(i)("RabatPosto")
                    .Item("@Cijena").Value = m_Tablica.Rows(i)("Cijena")
                    .Item("@TBP").Value = m_Tablica.Rows(i)("TBP")
                    .Item("@PorezPosto").Value = m_Tablica.Rows(i)("PorezStopa")
                    .Item("@PorezIznos").Value = m_Tablica.Rows(i)("PorezIznos")
                    .Item("@Ukupno").Value = m_Tablica.Rows(i)("Ukupno")
                    .Item("@rbr").Value = m_Tablica.Rows(i)("rbr")
                End With

                dbKomanda.ExecuteNonQuery()

                'RateOsnovniArtikliNormativ
                If (CInt(m_Tablica.Rows(i)("artikal")) = 2) Then
                    ' A normative line (artikal 2) gets its new RateOsnovniArtikli ID written into
                    ' m_Tablica's ID column. The component step uses that ID to select the line
                    ' and to link its components. Without the ID the sale fails.
                    dbKomanda.CommandText = "SELECT last_insert_rowid()"
                    result = dbKomanda.ExecuteScalar()
                    If (result IsNot Nothing) AndAlso (result.Equals(DBNull.Value) = False) Then
                        m_Tablica.Rows(i)("ID") = CInt(result)
                    Else
                        Throw New Exception("Unos normativa u račun nije uspio !!!")
                    End If
                End If
            Next

            'Ažurirat količinu na stanju
            Dim dtRowsArray() As Data.DataRow = m_Tablica.Select("artikal = 1")
            ' These lines are the plain articles (artikal 1); each one lowers stock by its sold
            ' quantity.
            Dim dtRows() As DataRow

            ' This keeps @IDArtikal and @Kolicina from the line set; the other parameters in that
            ' set stay unused by this statement.
            dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - @Kolicina WHERE ID = @IDArtikal"
            For i As Int32 = 0 To dtRowsArray.Length - 1
                dbKomanda.Parameters("@IDArtikal").Value = dtRowsArray(i)("IDArtikal")
                dbKomanda.Parameters("@Kolicina").Value = dtRowsArray(i)("Kolicina")
                dbKomanda.ExecuteNonQuery()

                ' The cached article is changed only when exactly one row has the ID, so the cache
                ' matches the database update.
                dtRows = kGlavna.TablaArtikli.Select("ID = " & dtRowsArray(i)("IDArtikal").ToString, String.Empty)
                If (dtRows.Length = 1) Then
                    dtRows(0)("Kolicina") = CDec(dtRows(0)("Kolicina")) - CDec(dtRowsArray(i)("Kolicina"))
                End If
            Next

            '
            'Prodaja Normativa
            '
            'Dohvatiti količine NORMATIVA koje treba smanjiti
            dtRowsArray = m_Tablica.Select("artikal = 2 AND ID IS NOT NULL")
            ' Only normative lines that received an ID above are handled.
            If (dtRowsArray.Length > 0) Then

                Dim qIDArtikal As New Queue        'Red varijable 
                Dim iTemp As Int32
                Dim dKolicinaNormativa, dKolicinaPraviArtikli As Decimal

                dbKomanda.Parameters.Clear()
                dbKomanda.Parameters.Add("@ID", DbType.Int32)
                dbKomanda.Parameters.Add("@IDFaktura", DbType.Int32)
                dbKomanda.Parameters.Add("@Kolicina", DbType.Decimal)
                dbKomanda.Parameters.Add("@IDNormativ", DbType.Int32)
                dbKomanda.Parameters.Add("@IDArtikal", DbType.Int32)

                ' Each normative line's sold quantity multiplies the quantities of its components.
                For i As Int32 = 0 To dtRowsArray.Length - 1
                    dKolicinaNormativa = CDec(dtRowsArray(i)("Kolicina"))

                    qIDArtikal.Clear()
                    ' Only components marked Artikal = 1 lower stock. They are read into the queue
                    ' first, and the reader is closed before the UPDATEs run on the same command.
                    dbKomanda.CommandText = "SELECT IDArtikal, Kolicina FROM NormativPraviArtikli WHERE IDNormativ = @IDNormativ AND Artikal = 1"
                    dbKomanda.Parameters("@IDNormativ").Value = dtRowsArray(i)("IDArtikal")
                    Dim dtReader As SQLiteDataReader = dbKomanda.ExecuteReader
                    Do While dtReader.Read
                        ' The queue holds each component's article ID and its quantity per
                        ' normative unit.
                        qIDArtikal.Enqueue(New Object() {dtReader.Item(0), CDec(dtReader.Item(1))})
                    Loop
                    dtReader.Close()
                    dtReader = Nothing

                    ' Worked example: a component of 0.5 per unit in a normative sold 4 times
                    ' lowers stock by 2.
                    Do While qIDArtikal.Count > 0
                        Dim dTemp1() As Object = CType(qIDArtikal.Dequeue, Object())
                        iTemp = CInt(dTemp1(0))
                        dKolicinaPraviArtikli = CDec(dTemp1(1))

                        dbKomanda.CommandText = "UPDATE Artikli SET Kolicina = Kolicina - @Kolicina WHERE ID = @IDArtikal"
                        dbKomanda.Parameters("@IDArtikal").Value = iTemp
                        dbKomanda.Parameters("@Kolicina").Value = dKolicinaPraviArtikli * dKolicinaNormativa
                        ' The cached row is looked up before the update and changed only when
                        ' exactly one row matches.
                        dtRows = kGlavna.TablaArtikli.Select("ID = " & iTemp.ToString, String.Empty)
                        dbKomanda.ExecuteNonQuery()

                        If (dtRows.Length = 1) Then
                            dtRows(0)("Kolicina") = CDec(dtRows(0)("Kolicina")) - (dKolicinaPraviArtikli * dKolicinaNormativa)
                        End If
                    Loop

                    ' This copies all components of the normative into RateOsnovniArtikliNormativ
                    ' under the line's new ID, whatever their Artikal value.
                    dbKomanda.CommandText = "INSERT INTO RateOsnovniArtikliNormativ(IDRateOsnovniArtikli, IDArtikal, Kolicina, Artikal, rbr) " &
                                            "SELECT @ID, IDArtikal, Kolicina, Artikal, rbr FROM NormativPraviArtikli WHERE IDNormativ = @IDNormativ"
                    dbKomanda.Parameters(0).Value = dtRowsArray(i)("ID")
                    dbKomanda.Parameters(3).Value = dtRowsArray(i)("IDArtikal")
                    dbKomanda.ExecuteNonQuery()
                Next
            End If

            'Ažurirat cijene artikala
            PostelajArtikleZaProdajuNaRate()

            ' The first instalment must equal the invoice total. Otherwise both amounts are shown
            ' and the method returns False.
            If (_RataIznos <> m_SveUkupno) Then
                MsgBox("Nije isto" & vbNewLine & "Iznos rate = " & _RataIznos.ToString & vbNewLine & "Iznos računa = " & m_SveUkupno.ToString, MsgBoxStyle.OkOnly)
                Return False
            End If

            Return True
        Catch ex As Exception
            ' The exception is discarded without a message, so the caller sees only False.
            Return False
        End Try
    End Function

End Class
