' Records an installment sale in the database and adjusts the offer's item rows to match the
' increased sale amount. UnesiProdajuNaRate takes its settings from _UnosProdajeRate and first
' writes a ProdajaRate header, then one Rate row per row of TablaRate. If a percentage increase is
' set, it raises prices in m_Tablica so the last row absorbs any gap to IznosProdajeUvecan. It
' then writes RateOsnovni totals and one RateOsnovniArtikli line per item, and finally calls
' PostelajArtikleZaProdajuNaRate. Every statement reuses the one dbKomanda passed in, so
' CommandText and Parameters are overwritten at each step, and each last_insert_rowid query must
' follow its own insert.
Imports System.Data.SQLite

Partial Public Class NovaPonuda
    Implements IDisposable
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Returns True only if every step finishes and the first installment amount equals
    ''' m_SveUkupno. The outer Catch turns any exception into False, including the two thrown inside
    ''' the method. Rows already inserted before a failure are not removed by this method.
    ''' </summary>
    Private Function UnesiProdajuNaRate(ByVal dbKomanda As SQLiteCommand) As Boolean
        Try

            ' Set before any database work, so it keeps the increased amount even when the method
            ' later returns False.
            _IznosDokumentaZaRatu = _UnosProdajeRate.IznosProdajeUvecan

            dbKomanda.CommandText = "INSERT INTO ProdajaRate " & _
                                    "(Datum, BrojRata, OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD, BoolArtikliTekst, DodatniTekstArtikli, UvecanjePosto, VrstaDokumenta) " & _
                                  "VALUES " & _
                                    "(@Datum, @BrojRata, @OpcijaRate, @SDUM, @SBD, @SBDV, @SDUMK, @SDUMD, @BoolArtikliTekst, @NaziviArtikalaTekst, @UvecanjePosto, @VrstaDokumenta)"
            With dbKomanda.Parameters
                ' Clearing is needed because the shared command may still hold parameters from an
                ' earlier statement.
                .Clear()
                .AddWithValue("@Datum", _Datum)
                .AddWithValue("@BrojRata", _UnosProdajeRate.BrojRata)
                .AddWithValue("@OpcijaRate", _UnosProdajeRate.OpcijaRate)
                .AddWithValue("@SDUM", _UnosProdajeRate.SvakogDatumaUMjesecu)
                .AddWithValue("@SBD", _UnosProdajeRate.SvakihBrojDana)
                .AddWithValue("@SBDV", _UnosProdajeRate.SvakihBrojDanaValuta)
                .AddWithValue("@SDUMK", _UnosProdajeRate.SvakogDanaUMjesecuKoji)
                .AddWithValue("@SDUMD", _UnosProdajeRate.SvakogDanaUMjesecuDan)
                ' Besides building the insert, this copies the flag and text into the fields
                ' behind ArtikliNaziv and StringArtikliNaziv, replacing whatever they held.
                bArtikliNaziv = _UnosProdajeRate.BoolArtikalNaziv
                Dim bo As Integer
                ' The Boolean is stored as integer 1 or 0.
                If _UnosProdajeRate.BoolArtikalNaziv = True Then bo = 1 Else bo = 0
                .AddWithValue("@BoolArtikliTekst", bo)
                strArtikliNaziv = _UnosProdajeRate.DodatniTekstArtikli
                .AddWithValue("@NaziviArtikalaTekst", _UnosProdajeRate.DodatniTekstArtikli)
                .AddWithValue("@UvecanjePosto", _UnosProdajeRate.UvecanjePosto)
                .AddWithValue("@VrstaDokumenta", 0)
            End With
            Try
                dbKomanda.ExecuteNonQuery()
            Catch ex As Exception
                Return False
            End Try

            ' last_insert_rowid reports the most recent insert on this connection, so it must run
            ' before any other insert. If it yields Nothing or DBNull, _IDProdajaRate keeps its
            ' previous value.
            dbKomanda.CommandText = "SELECT last_insert_rowid()"
            Dim oPom As Object = dbKomanda.ExecuteScalar
            If oPom IsNot Nothing AndAlso oPom.Equals(DBNull.Value) = False Then
                _IDProdajaRate = CInt(oPom)
            End If

            ' VrstaDokumenta is a literal -1 in the SQL, so it needs no parameter.
            dbKomanda.CommandText = "INSERT INTO Rate " &
                                     "(IDProdajaRate, Rata, DatumZadan, Iznos, VrstaDokumenta) " &
                                     "VALUES (@IDProdajaRate, @Rata, @DatumZadan, @Iznos, -1)"
            With dbKomanda.Parameters
                .Clear()
                ' The typed parameters are created once and only their values change inside the
                ' loop. Parameters(0) is @IDProdajaRate because it was added first.
                .Add(New SQLiteParameter("@IDProdajaRate", DbType.Int32))
                .Add(New SQLiteParameter("@Rata", DbType.Int32))
                .Add(New SQLiteParameter("@DatumZadan", DbType.DateTime))
                .Add(New SQLiteParameter("@Iznos", DbType.Decimal))
            End With

            dbKomanda.Parameters(0).Value = _IDProdajaRate

            ' Each TablaRate row must supply Rata, Datum and Iznos. An empty table inserts nothing
            ' and leaves _RataIznos unchanged.
            For i As Integer = 0 To _UnosProdajeRate.TablaRate.Rows.Count - 1
                With dbKomanda.Parameters
                    .Item("@Rata").Value = _UnosProdajeRate.TablaRate.Rows(i).Item("Rata")
                    .Item("@DatumZadan").Value = _UnosProdajeRate.TablaRate.Rows(i).Item("Datum")
                    .Item("@Iznos").Value = _UnosProdajeRate.TablaRate.Rows(i).Item("Iznos")
                End With

                Try
                    dbKomanda.ExecuteNonQuery()
                    If i = 0 Then _RataIznos = CDec(_UnosProdajeRate.TablaRate.Rows(i).Item("Iznos"))
                Catch ex As Exception
                    Return False
                End Try
            Next

            If _UnosProdajeRate.UvecanjePosto > 0 Then
                Dim rwStavka As DataRow
                For n As Integer = 0 To m_Tablica.Rows.Count - 1
                    rwStavka = m_Tablica.Rows(n)
                    ' Both branches use the same formulas. The strict branch rounds with the
                    ' company settings PonudaCijenaDecimala and ZaokruzivanjeDecimala. The other
                    ' branch rounds to 2 decimals with default Math.Round and also recomputes
                    ' Popust from PopustPosto.
                    If bOpcijeTvrtka.StriktnoRacunanje = True Then
                        ' The result is not rounded. Example: NabCijena 100 with UvecanjePosto 10
                        ' gives 100 + (100 / 100) * 10 = 110.
                        rwStavka.Item("NabCijena") = CDec(rwStavka.Item("NabCijena")) + ((CDec(rwStavka.Item("NabCijena")) / 100) * _UnosProdajeRate.UvecanjePosto)

                        If CDec(rwStavka.Item("RabatPosto")) > 0 Then
                            ' Rabat is recomputed from the raised NabCijena only when a percentage
                            ' exists; otherwise the existing Rabat amount is kept.
                            rwStavka.Item("Rabat") = Math.Round(((CDec(rwStavka.Item("NabCijena")) / 100) * CDec(rwStavka.Item("RabatPosto"))), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                        rwStavka.Item("Cijena") = Math.Round(CDec(rwStavka.Item("Cijena")) + ((CDec(rwStavka.Item("Cijena")) / 100) * _UnosProdajeRate.UvecanjePosto), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        rwStavka.Item("NabCijena") = CDec(rwStavka.Item("Cijena")) + CDec(rwStavka.Item("Rabat"))

                        If CDec(rwStavka.Item("RabatPosto")) > 0 Then
                            ' The percentage is re-expressed against the rebuilt NabCijena. With
                            ' the numbers above, 11 / (110 / 100) = 10.
                            rwStavka.Item("RabatPosto") = Math.Round((CDec(rwStavka.Item("Rabat")) / (CDec(rwStavka.Item("NabCijena")) / 100)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                        ' Row amounts are unit values times Kolicina, each rounded separately.
                        rwStavka.Item("RabatIznos") = Math.Round(CDec(rwStavka.Item("Rabat")) * CDec(rwStavka.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        rwStavka.Item("NabavaIznos") = Math.Round(CDec(rwStavka.Item("NabCijena")) * CDec(rwStavka.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        rwStavka.Item("Iznos") = Math.Round(CDec(rwStavka.Item("Cijena")) * CDec(rwStavka.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)


                        ' Popust keeps its amount, so its percentage shrinks against the raised
                        ' Iznos. Example: Popust 10 on Iznos 110 gives 9.09 at two decimals.
                        If CDec(rwStavka.Item("PopustPosto")) > 0 Then
                            rwStavka.Item("PopustPosto") = Math.Round((CDec(rwStavka.Item("Popust")) / (CDec(rwStavka.Item("Iznos")) / 100)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                        rwStavka.Item("IznosMinusPopust") = Math.Round(CDec(rwStavka.Item("Iznos")) - CDec(rwStavka.Item("Popust")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        ' Tax is IznosMinusPopust / 100 * PorezStopa and is not rounded. Example:
                        ' 100 at rate 25 gives 25.
                        Dim dTemp1 As Decimal = Math.Round(CDec(rwStavka.Item("IznosMinusPopust")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) / 100
                        rwStavka.Item("PorezIznos") = dTemp1 * CDec(rwStavka.Item("PorezStopa"))
                        rwStavka.Item("Ukupno") = CDec(rwStavka.Item("IznosMinusPopust")) + CDec(rwStavka.Item("PorezIznos"))

                        If n = m_Tablica.Rows.Count - 1 Then
                            If Not m_SveUkupno = _UnosProdajeRate.IznosProdajeUvecan Then
                                ' Ostatak is the new gross for this row. Example: Ukupno 125,
                                ' target 1000 and m_SveUkupno 999.90 give 125.10.
                                Dim Ostatak As Decimal = CDec(rwStavka.Item("Ukupno")) + (_UnosProdajeRate.IznosProdajeUvecan - m_SveUkupno)
                                ' This is the tax share of a gross amount, rate / (100 + rate). At
                                ' rate 25 it is 0.2, so 125.10 splits into 25.02 tax and 100.08
                                ' net.
                                Dim dPomNoviPorez1 As Decimal = (((CDec(rwStavka.Item("PorezStopa")) * 100) / (CDec(rwStavka.Item("PorezStopa")) + 100)) / 100)
                                rwStavka.Item("PorezIznos") = Ostatak * dPomNoviPorez1
                                rwStavka.Item("IznosMinusPopust") = Ostatak - CDec(rwStavka.Item("PorezIznos"))
                                rwStavka.Item("Iznos") = CDec(rwStavka.Item("IznosMinusPopust")) + CDec(rwStavka.Item("Popust"))
                                ' Cijena is rounded after dividing, so Cijena times Kolicina can
                                ' differ slightly from Iznos.
                                rwStavka.Item("Cijena") = Math.Round(CDec(rwStavka.Item("Iznos")) / CDec(rwStavka.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                rwStavka.Item("NabCijena") = CDec(rwStavka.Item("Cijena")) + CDec(rwStavka.Item("Rabat"))

                                rwStavka.Item("RabatPosto") = Math.Round(CDec(rwStavka.Item("Rabat")) / (CDec(rwStavka.Item("NabCijena")) / 100), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                rwStavka.Item("RabatIznos") = Math.Round(CDec(rwStavka.Item("Rabat")) * CDec(rwStavka.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                                rwStavka.Item("NabavaIznos") = Math.Round(CDec(rwStavka.Item("NabCijena")) * CDec(rwStavka.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                                rwStavka.Item("Ukupno") = CDec(rwStavka.Item("IznosMinusPopust")) + CDec(rwStavka.Item("PorezIznos"))
                            End If
                        End If

                    Else
                        'StriktnoRacunanje = False
                        rwStavka.Item("NabCijena") = CDec(rwStavka.Item("NabCijena")) + ((CDec(rwStavka.Item("NabCijena")) / 100) * _UnosProdajeRate.UvecanjePosto)

                        ' Same steps as the strict branch, with rounding fixed at 2 decimals.
                        If CDec(rwStavka.Item("RabatPosto")) > 0 Then
                            rwStavka.Item("Rabat") = Math.Round(((CDec(rwStavka.Item("NabCijena")) / 100) * CDec(rwStavka.Item("RabatPosto"))), 2)
                        End If

                        rwStavka.Item("Cijena") = Math.Round(CDec(rwStavka.Item("Cijena")) + ((CDec(rwStavka.Item("Cijena")) / 100) * _UnosProdajeRate.UvecanjePosto), 2)

                        rwStavka.Item("NabCijena") = CDec(rwStavka.Item("Cijena")) + CDec(rwStavka.Item("Rabat"))

                        If CDec(rwStavka.Item("RabatPosto")) > 0 Then
                            rwStavka.Item("RabatPosto") = Math.Round((CDec(rwStavka.Item("Rabat")) / (CDec(rwStavka.Item("NabCijena")) / 100)), 2)
                        End If

                        rwStavka.Item("RabatIznos") = Math.Round(CDec(rwStavka.Item("Rabat")) * CDec(rwStavka.Item("Kolicina")), 2)
                        rwStavka.Item("NabavaIznos") = Math.Round(CDec(rwStavka.Item("NabCijena")) * CDec(rwStavka.Item("Kolicina")), 2)
                        rwStavka.Item("Iznos") = Math.Round(CDec(rwStavka.Item("Cijena")) * CDec(rwStavka.Item("Kolicina")), 2)

                        If CDec(rwStavka.Item("PopustPosto")) > 0 Then
                            rwStavka.Item("PopustPosto") = Math.Round((CDec(rwStavka.Item("Popust")) / (CDec(rwStavka.Item("Iznos")) / 100)), 2)
                        End If

                        If CDec(rwStavka.Item("PopustPosto")) > 0 Then
                            rwStavka.Item("Popust") = Math.Round((CDec(rwStavka.Item("Iznos")) / 100) * CDec(rwStavka.Item("PopustPosto")), 2)
                        End If


                        rwStavka.Item("IznosMinusPopust") = Math.Round(CDec(rwStavka.Item("Iznos")) - CDec(rwStavka.Item("Popust")), 2)

                        Dim dTemp1 As Decimal = Math.Round(CDec(rwStavka.Item("IznosMinusPopust")), 2) / 100
                        rwStavka.Item("PorezIznos") = dTemp1 * CDec(rwStavka.Item("PorezStopa"))
                        rwStavka.Item("Ukupno") = CDec(rwStavka.Item("IznosMinusPopust")) + CDec(rwStavka.Item("PorezIznos"))

                        If n = m_Tablica.Rows.Count - 1 Then
                            If Not m_SveUkupno = _UnosProdajeRate.IznosProdajeUvecan Then
                                Dim Ostatak As Decimal = CDec(rwStavka.Item("Ukupno")) + (_UnosProdajeRate.IznosProdajeUvecan - m_SveUkupno)
                                Dim dPomNoviPorez1 As Decimal = (((CDec(rwStavka.Item("PorezStopa")) * 100) / (CDec(rwStavka.Item("PorezStopa")) + 100)) / 100)
                                rwStavka.Item("PorezIznos") = Ostatak * dPomNoviPorez1
                                rwStavka.Item("IznosMinusPopust") = Ostatak - CDec(rwStavka.Item("PorezIznos"))
                                rwStavka.Item("Iznos") = CDec(rwStavka.Item("IznosMinusPopust")) + CDec(rwStavka.Item("Popust"))
                                rwStavka.Item("Cijena") = Math.Round(CDec(rwStavka.Item("Iznos")) / CDec(rwStavka.Item("Kolicina")), 2)
                                rwStavka.Item("NabCijena") = CDec(rwStavka.Item("Cijena")) + CDec(rwStavka.Item("Rabat"))

                                rwStavka.Item("RabatPosto") = Math.Round(CDec(rwStavka.Item("Rabat")) / (CDec(rwStavka.Item("NabCijena")) / 100), 2)
                                rwStavka.Item("RabatIznos") = Math.Round(CDec(rwStavka.Item("Rabat")) * CDec(rwStavka.Item("Kolicina")), 2)
                                rwStavka.Item("NabavaIznos") = Math.Round(CDec(rwStavka.Item("NabCijena")) * CDec(rwStavka.Item("Kolicina")), 2)
                                rwStavka.Item("Ukupno") = CDec(rwStavka.Item("IznosMinusPopust")) + CDec(rwStavka.Item("PorezIznos"))
                            End If
                        End If
                    End If
                Next

                ' AcceptChanges is called on Tablica, not on m_Tablica. Any mismatch remaining
                ' after this is thrown and becomes False through the outer Catch.
                Tablica.AcceptChanges()
                If Not m_SveUkupno = _UnosProdajeRate.IznosProdajeUvecan Then Throw New Exception("Unos normativa u račun nije uspio !!!")
            End If

            ' The header totals come from the class fields m_Iznos through m_Odgoda, not from the
            ' rows just adjusted.
            dbKomanda.CommandText = "INSERT INTO RateOsnovni" _
                                    & "(IDProdajaRate, IDPartner, Iznos, Rabat, Ukupno, Porez, Sveukupno, Odgoda) " _
                                                & "VALUES " _
                                    & "(@IDProdajaRate, @IDPartner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno, @Odgoda)"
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

            ' This statement has no inner Try, so a failure goes straight to the outer Catch.
            dbKomanda.ExecuteNonQuery()

            dbKomanda.CommandText = "SELECT last_insert_rowid()"
            Dim oPomRI As Object = dbKomanda.ExecuteScalar
            ' Stays 0 if no rowid is returned.
            Dim IDRacunOsnovni As Integer
            If oPomRI IsNot Nothing AndAlso oPomRI.Equals(DBNull.Value) = False Then
                IDRacunOsnovni = CInt(oPomRI)
            End If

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
                .Add("@Skonto", DbType.Decimal)
                .Add("@SkontoPosto", DbType.Decimal)
            End With

            For i As Integer = 0 To m_Tablica.Rows.Count - 1
                dbKomanda.CommandText = "INSERT INTO RateOsnovniArtikli" _
                                    & "(IDRateOsnovni, IDArtikal, artikal, CijenaNabava, NabCijena, Kolicina, Rabat, RabatPosto, Cijena, TBP, PorezPosto, PorezIznos, Ukupno, rbr, DodatniTekst, Skonto, SkontoPosto) " _
                                                & "VALUES " _
                                    & "(@IDRateOsnovni, @IDArtikal, @artikal, @CijenaNabava, @NabCijena, @Kolicina, @Rabat, @RabatPosto, @Cijena, @TBP, @PorezPosto, @PorezIznos, @Ukupno, @rbr, @DodatniTekst, @Skonto, @SkontoPosto)"
                With dbKomanda.Parameters
                    .Item("@IDRateOsnovni").Value = IDRacunOsnovni
                    .Item("@IDArtikal").Value = m_Tablica.Rows(i).Item("IDArtikal")
                    .Item("@artikal").Value = m_Tablica.Rows(i).Item("artikal")
                    .Item("@CijenaNabava").Value = m_Tablica.Rows(i).Item("CijenaNabava")
                    .Item("@NabCijena").Value = m_Tablica.Rows(i).Item("NabCijena")
                    .Item("@Kolicina").Value = m_Tablica.Rows(i).Item("Kolicina")
                    .Item("@Rabat").Value = m_Tablica.Rows(i).Item("Rabat")
                    .Item("@RabatPosto").Value = m_Tablica.Rows(i).Item("RabatPosto")
                    .Item("@Cijena").Value = m_Tablica.Rows(i).Item("Cijena")
                    .Item("@TBP").Value = m_Tablica.Rows(i).Item("TBP")
                    ' Several row columns are stored under different names: PorezStopa as
                    ' PorezPosto, Popust as Skonto and PopustPosto as SkontoPosto.
                    .Item("@PorezPosto").Value = m_Tablica.Rows(i).Item("PorezStopa")
                    .Item("@PorezIznos").Value = m_Tablica.Rows(i).Item("PorezIznos")
                    .Item("@Ukupno").Value = m_Tablica.Rows(i).Item("Ukupno")
                    .Item("@rbr").Value = m_Tablica.Rows(i).Item("rbr")
                    .Item("@DodatniTekst").Value = m_Tablica.Rows(i).Item("DodatniTekst")
                    .Item("@Skonto").Value = m_Tablica.Rows(i).Item("Popust")
                    .Item("@SkontoPosto").Value = m_Tablica.Rows(i).Item("PopustPosto")
                End With

                dbKomanda.ExecuteNonQuery()

                ' For rows whose artikal value is 2, the new RateOsnovniArtikli rowid is written
                ' back into the row's ID column. Failing to get that rowid throws, which the outer
                ' Catch turns into False.
                If CInt(m_Tablica.Rows(i).Item("artikal")) = 2 Then
                    dbKomanda.CommandText = "SELECT last_insert_rowid()"
                    Dim oP3 As Object = dbKomanda.ExecuteScalar
                    If oP3 IsNot Nothing AndAlso oP3.Equals(DBNull.Value) = False Then
                        m_Tablica.Rows(i).Item("ID") = CInt(oP3)
                    Else
                        Throw New Exception("Unos normativa u račun nije uspio !!!")
                    End If
                End If
            Next

            ' Called only after every item row is inserted and its ID stored.
            PostelajArtikleZaProdajuNaRate()

            ' Only the first installment is compared with the full m_SveUkupno. On a mismatch,
            ' both values are shown in a message box and the method returns False.
            If Not _RataIznos = m_SveUkupno Then
                MsgBox("Nije isto" & vbNewLine & _
                       "Iznos rate = " & _RataIznos.ToString & vbNewLine & _
                       "Iznos računa = " & m_SveUkupno.ToString)
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exposes strArtikliNaziv, which UnesiProdajuNaRate overwrites from _UnosProdajeRate, so a
    ''' value set here before the call does not survive it.
    ''' </summary>
    Public Property StringArtikliNaziv As String
        Get
            Return strArtikliNaziv
        End Get
        Set(value As String)
            strArtikliNaziv = value
        End Set
    End Property

    Public Property ArtikliNaziv As Boolean
        Get
            Return bArtikliNaziv
        End Get
        Set(value As Boolean)
            bArtikliNaziv = value
        End Set
    End Property

End Class
