' Records an installment sale in SQLite through one caller-supplied command and keeps the
' in-memory item table in step with what is stored. UnesiProdajuNaRate first writes the
' installment settings and the schedule rows from _UnosProdajeRate. If an increase percentage is
' set, it raises the prices in m_Tablica and forces the last row to absorb any gap to the
' increased total. It then writes the document totals and every item row, linking each child row
' through the last_insert_rowid value of its parent insert. The method reports success as a
' Boolean rather than by throwing.
Imports System.Data.SQLite
Imports Baza.ODBC.Tipovi

Partial Public Class NovaInoPonuda : Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

#Region "Property"
#End Region

#Region "Rate"
    ''' <summary>
    ''' _RataIznos keeps the amount of the first schedule row for the final check against
    ''' m_SveUkupno; _IznosDokumentaZaRatu keeps the increased sale total taken at the start of each
    ''' call.
    ''' </summary>
    Private _RataIznos, _IznosDokumentaZaRatu As Decimal
    ''' <summary>
    ''' Copy of the flag from _UnosProdajeRate, set on every call before the header insert.
    ''' </summary>
    Private bArtikliNaziv As Boolean

    ''' <summary>
    ''' Runs four insert stages in a fixed order: header, schedule, totals, item rows. Each stage
    ''' needs the row ID produced by the stage before it. Every exception, including those thrown
    ''' deliberately inside, ends in the outer Catch and becomes False, so callers only see the
    ''' Boolean.
    ''' </summary>
    Private Function UnesiProdajuNaRate(dbKomanda As SQLite.SQLiteCommand) As Boolean
        Dim vObjekt As Object
        Dim IDRateOsnovni As Integer
        Try
            _IznosDokumentaZaRatu = _UnosProdajeRate.IznosProdajeUvecan
            ' The @NaziviArtikalaTekst parameter fills the DodatniTekstArtikli column;
            ' VrstaDokumenta is always written as 0 here.
            dbKomanda.CommandText = "INSERT INTO ProdajaRate (Datum, BrojRata, OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD, BoolArtikliTekst, DodatniTekstArtikli, UvecanjePosto, VrstaDokumenta) VALUES (@Datum, @BrojRata, @OpcijaRate, @SDUM, @SBD, @SBDV, @SDUMK, @SDUMD, @BoolArtikliTekst, @NaziviArtikalaTekst, @UvecanjePosto, @VrstaDokumenta)"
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
                bArtikliNaziv = _UnosProdajeRate.BoolArtikalNaziv
                ' The Boolean is stored as the integer 1 or 0.
                If _UnosProdajeRate.BoolArtikalNaziv = True Then
                    .AddWithValue("@BoolArtikliTekst", 1)
                Else
                    .AddWithValue("@BoolArtikliTekst", 0)
                End If
                strArtikliNaziv = _UnosProdajeRate.DodatniTekstArtikli
                .AddWithValue("@NaziviArtikalaTekst", _UnosProdajeRate.DodatniTekstArtikli)

                .AddWithValue("@UvecanjePosto", _UnosProdajeRate.UvecanjePosto)
                .AddWithValue("@VrstaDokumenta", 0)
            End With

            ' The inner Catch only rethrows, so an insert failure still reaches the outer handler
            ' and yields False.
            Try
                dbKomanda.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            End Try
            dbKomanda.CommandText = "SELECT last_insert_rowid()"
            vObjekt = dbKomanda.ExecuteScalar
            ' If the scalar is Nothing or DBNull, _IDProdajaRate keeps whatever value it had
            ' before this call.
            If Not vObjekt Is Nothing AndAlso Not vObjekt.Equals(DBNull.Value) Then
                _IDProdajaRate = CInt(vObjekt)
            End If
            ' Every schedule row is written with VrstaDokumenta fixed at -1.
            dbKomanda.CommandText = "INSERT INTO Rate (IDProdajaRate, Rata, DatumZadan, Iznos, VrstaDokumenta) VALUES (@IDProdajaRate, @Rata, @DatumZadan, @Iznos, -1)"
            With dbKomanda.Parameters
                .Clear()
                ' The typed parameters are created once; the loop below changes only their values.
                ' Parameters(0) is @IDProdajaRate, which is the same for every schedule row, so it
                ' is set once before the loop.
                .Add(New SQLiteParameter("@IDProdajaRate", DbType.Int32))
                .Add(New SQLiteParameter("@Rata", DbType.Int32))
                .Add(New SQLiteParameter("@DatumZadan", DbType.DateTime))
                .Add(New SQLiteParameter("@Iznos", DbType.Decimal))
            End With
            dbKomanda.Parameters(0).Value = _IDProdajaRate
            For i As Integer = 0 To _UnosProdajeRate.TablaRate.Rows.Count - 1
                With dbKomanda.Parameters
                    .Item("@Rata").Value = _UnosProdajeRate.TablaRate.Rows(i).Item("Rata")
                    .Item("@DatumZadan").Value = _UnosProdajeRate.TablaRate.Rows(i).Item("Datum")
                    .Item("@Iznos").Value = _UnosProdajeRate.TablaRate.Rows(i).Item("Iznos")
                End With
                Try
                    dbKomanda.ExecuteNonQuery()
                    ' Only the first row's Iznos is kept. If TablaRate has no rows, _RataIznos is
                    ' not assigned in this call.
                    If i = 0 Then _RataIznos = CDec(_UnosProdajeRate.TablaRate.Rows(i).Item("Iznos"))
                Catch ex As Exception
                    Throw
                End Try
            Next

            ' Raises each item by UvecanjePosto percent. Example at 10%: Cijena 100 becomes 110;
            ' NabCijena 120 with RabatPosto 10 becomes 132, so Rabat is 13.20. NabCijena is then
            ' reset to 110 + 13.20 = 123.20, and RabatPosto becomes 13.20 / 1.232 = 10.71.
            If _UnosProdajeRate.UvecanjePosto > 0 Then
                'IZVRSI SE RAČUNANJE NABAVNE CIJENE +  RAČUNANJE RABATA ULAZI SE SA UVEČANJEM IZNOSA 
                Dim dt As DataRow
                For i As Integer = 0 To m_Tablica.Rows.Count - 1
                    dt = m_Tablica.Rows(i)
                    ' Strict mode rounds with the company's configured decimals and rounding mode.
                    ' The other branch rounds to 2 decimals with Math.Round's default
                    ' midpoint-to-even rule.
                    If bOpcijeTvrtka.StriktnoRacunanje Then
                        dt.Item("NabCijena") = CDec(dt.Item("NabCijena")) + (CDec(dt.Item("NabCijena")) / 100) * _UnosProdajeRate.UvecanjePosto
                        If CDec(dt.Item("RabatPosto")) > 0 Then
                            dt.Item("Rabat") = Math.Round(((CDec(dt.Item("NabCijena")) / 100) * CDec(dt.Item("RabatPosto"))), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                        dt.Item("Cijena") = Math.Round(CDec(dt.Item("Cijena")) + (CDec(dt.Item("Cijena")) / 100) * _UnosProdajeRate.UvecanjePosto, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        ' NabCijena is rebuilt from the rounded Cijena plus Rabat, so the three
                        ' values stay consistent after rounding.
                        dt.Item("NabCijena") = CDec(dt.Item("Cijena")) + CDec(dt.Item("Rabat"))
                        If CDec(dt.Item("RabatPosto")) > 0 Then
                            dt.Item("RabatPosto") = Math.Round((CDec(dt.Item("Rabat")) / (CDec(dt.Item("NabCijena")) / 100)), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                        ' stopaPoreza holds one hundredth of the rounded line amount, so
                        ' multiplying by PorezStopa gives the tax. Example: Cijena 110, Kolicina
                        ' 2, PorezStopa 25 gives 220 / 100 × 25 = 55. The result is not rounded.
                        Dim stopaPoreza As Decimal = (Math.Round(CDec(dt.Item("Cijena")) * CDec(dt.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) / 100)
                        dt.Item("PorezIznos") = stopaPoreza * CDec(dt.Item("PorezStopa"))
                        dt.Item("RabatIznos") = Math.Round(CDec(dt.Item("Rabat")) * CDec(dt.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        dt.Item("NabavaIznos") = Math.Round(CDec(dt.Item("NabCijena")) * CDec(dt.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        dt.Item("Iznos") = Math.Round(CDec(dt.Item("Cijena")) * CDec(dt.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        ' On the last row only, any gap between m_SveUkupno and the target is
                        ' pushed into this row. Example: target 1000.00, m_SveUkupno 999.98,
                        ' Ukupno 250 gives f = 250.02.
                        If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _UnosProdajeRate.IznosProdajeUvecan Then
                            Dim f As Decimal = CDec(dt.Item("Ukupno")) + (_UnosProdajeRate.IznosProdajeUvecan - m_SveUkupno)
                            ' Extracts the tax share from a tax-inclusive amount as P / (P + 100).
                            ' With P = 25 this is 0.2, so f = 250.02 splits into PorezIznos 50.004
                            ' and Iznos 200.016. With Kolicina 2, Cijena becomes 100.01.
                            Dim _stopaPorez As Decimal = ((CDec(dt.Item("PorezStopa")) * 100) / (CDec(dt.Item("PorezStopa")) + 100)) / 100
                            dt.Item("PorezIznos") = CDec(f * _stopaPorez)
                            dt.Item("Iznos") = CDec(f - CDec(dt.Item("PorezIznos")))
                            dt.Item("Cijena") = Math.Round(CDec(dt.Item("Iznos")) / CDec(dt.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            dt.Item("NabCijena") = CDec(dt.Item("Cijena")) + CDec(dt.Item("Rabat"))
                            dt.Item("RabatPosto") = Math.Round(CDec(dt.Item("Rabat")) / (CDec(dt.Item("NabCijena")) / 100), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            dt.Item("RabatIznos") = Math.Round(CDec(dt.Item("Rabat")) * CDec(dt.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            dt.Item("NabavaIznos") = Math.Round(CDec(dt.Item("NabCijena")) * CDec(dt.Item("Kolicina")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Else
                        ' Same steps as the strict branch, with fixed 2-decimal rounding.
                        dt.Item("NabCijena") = CDec(dt.Item("NabCijena")) + (CDec(dt.Item("NabCijena")) / 100) * _UnosProdajeRate.UvecanjePosto
                        If CDec(dt.Item("RabatPosto")) > 0 Then
                            dt.Item("Rabat") = Math.Round(((CDec(dt.Item("NabCijena")) / 100) * CDec(dt.Item("RabatPosto"))), 2)
                        End If
                        dt.Item("Cijena") = Math.Round(CDec(dt.Item("Cijena")) + (CDec(dt.Item("Cijena")) / 100) * _UnosProdajeRate.UvecanjePosto, 2)
                        dt.Item("NabCijena") = CDec(dt.Item("Cijena")) + CDec(dt.Item("Rabat"))
                        If CDec(dt.Item("RabatPosto")) > 0 Then
                            dt.Item("RabatPosto") = Math.Round((CDec(dt.Item("Rabat")) / (CDec(dt.Item("NabCijena")) / 100)), 2)
                        End If

                        Dim ukupno As Decimal = (Math.Round(CDec(dt.Item("Cijena")) * CDec(dt.Item("Kolicina")), 2) / 100)
                        dt.Item("PorezIznos") = ukupno * CDec(dt.Item("PorezStopa"))
                        dt.Item("RabatIznos") = Math.Round(CDec(dt.Item("Rabat")) * CDec(dt.Item("Kolicina")), 2)
                        dt.Item("NabavaIznos") = Math.Round(CDec(dt.Item("NabCijena")) * CDec(dt.Item("Kolicina")), 2)
                        dt.Item("Iznos") = Math.Round(CDec(dt.Item("Cijena")) * CDec(dt.Item("Kolicina")), 2)

                        ' Same last-row balancing as the strict branch, rounded to 2 decimals.
                        If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _UnosProdajeRate.IznosProdajeUvecan Then
                            Dim f As Decimal = CDec(dt.Item("Ukupno")) + (_UnosProdajeRate.IznosProdajeUvecan - m_SveUkupno)
                            Dim _stopaPorez As Decimal = ((CDec(dt.Item("PorezStopa")) * 100) / (CDec(dt.Item("PorezStopa")) + 100)) / 100
                            dt.Item("PorezIznos") = CDec(f * _stopaPorez)
                            dt.Item("Iznos") = CDec(f - CDec(dt.Item("PorezIznos")))
                            dt.Item("Cijena") = Math.Round(CDec(dt.Item("Iznos")) / CDec(dt.Item("Kolicina")), 2)
                            dt.Item("NabCijena") = CDec(dt.Item("Cijena")) + CDec(dt.Item("Rabat"))
                            dt.Item("RabatPosto") = Math.Round(CDec(dt.Item("Rabat")) / (CDec(dt.Item("NabCijena")) / 100), 2)
                            dt.Item("RabatIznos") = Math.Round(CDec(dt.Item("Rabat")) * CDec(dt.Item("Kolicina")), 2)
                            dt.Item("NabavaIznos") = Math.Round(CDec(dt.Item("NabCijena")) * CDec(dt.Item("Kolicina")), 2)
                        End If

                    End If
                Next
                ' The loop never assigns m_SveUkupno itself. If it still differs from the
                ' increased total after the rows are rewritten, the exception ends the method with
                ' False.
                If Not m_SveUkupno = _UnosProdajeRate.IznosProdajeUvecan Then Throw New Exception("Unos normativa u račun nije uspio !!!")
            End If

            ' The document totals row takes its values from the m_ fields and links to the header
            ' through _IDProdajaRate.
            dbKomanda.CommandText = "INSERT INTO RateOsnovni(IDProdajaRate, IDPartner, Iznos, Rabat, Ukupno, Porez, Sveukupno, Odgoda) VALUES (@IDProdajaRate, @IDPartner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno, @Odgoda)"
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
            dbKomanda.CommandText = "SELECT last_insert_rowid()"
            vObjekt = dbKomanda.ExecuteScalar
            If Not vObjekt Is Nothing AndAlso Not vObjekt.Equals(DBNull.Value) Then
                IDRateOsnovni = CInt(vObjekt)
            End If
            ' The parameters are declared once with types, before any CommandText is set; the loop
            ' only assigns their values.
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
            For i As Integer = 0 To m_Tablica.Rows.Count - 1
                ' CommandText is set again on each pass because the artikal = 2 branch below
                ' replaces it with the SELECT. Without this reset, the next row would run the
                ' SELECT instead of the insert.
                dbKomanda.CommandText = "INSERT INTO RateOsnovniArtikli(IDRateOsnovni, IDArtikal, artikal, CijenaNabava, NabCijena, Kolicina, Rabat, RabatPosto, Cijena, TBP, PorezPosto, PorezIznos, Ukupno, rbr, DodatniTekst) VALUES (@IDRateOsnovni, @IDArtikal, @artikal, @CijenaNabava, @NabCijena, @Kolicina, @Rabat, @RabatPosto, @Cijena, @TBP, @PorezPosto, @PorezIznos, @Ukupno, @rbr, @DodatniTekst)"
                With dbKomanda.Parameters
                    .Item("@IDRateOsnovni").Value = IDRateOsnovni
                    .Item("@IDArtikal").Value = m_Tablica.Rows(i).Item("IDArtikal")
                    .Item("@artikal").Value = m_Tablica.Rows(i).Item("artikal")
                    .Item("@CijenaNabava").Value = m_Tablica.Rows(i).Item("CijenaNabava")
                    .Item("@NabCijena").Value = m_Tablica.Rows(i).Item("NabCijena")
                    .Item("@Kolicina").Value = m_Tablica.Rows(i).Item("Kolicina")
                    .Item("@Rabat").Value = m_Tablica.Rows(i).Item("Rabat")
                    .Item("@RabatPosto").Value = m_Tablica.Rows(i).Item("RabatPosto")
                    .Item("@Cijena").Value = m_Tablica.Rows(i).Item("Cijena")
                    .Item("@TBP").Value = m_Tablica.Rows(i).Item("TBP")
                    ' The PorezStopa column of m_Tablica fills the PorezPosto column of the table.
                    .Item("@PorezPosto").Value = m_Tablica.Rows(i).Item("PorezStopa")
                    .Item("@PorezIznos").Value = m_Tablica.Rows(i).Item("PorezIznos")
                    .Item("@Ukupno").Value = m_Tablica.Rows(i).Item("Ukupno")
                    .Item("@rbr").Value = m_Tablica.Rows(i).Item("rbr")
                    .Item("@DodatniTekst").Value = m_Tablica.Rows(i).Item("DodatniTekst")
                End With
                dbKomanda.ExecuteNonQuery()
                ' For rows whose artikal is 2, the new row ID is written back into the row's ID
                ' column. A missing ID aborts the method through the outer Catch.
                If CInt(m_Tablica.Rows(i).Item("artikal")) = 2 Then
                    dbKomanda.CommandText = "SELECT last_insert_rowid()"
                    vObjekt = dbKomanda.ExecuteScalar
                    If Not vObjekt Is Nothing AndAlso Not vObjekt.Equals(DBNull.Value) Then
                        m_Tablica.Rows(i).Item("ID") = CInt(vObjekt)
                    Else
                        Throw New Exception("Unos normativa u račun nije uspio !!!")
                    End If
                End If
            Next
            ' Called only after every item row is inserted and any IDs are written back into
            ' m_Tablica.
            PostelajArtikleZaProdajuNaRate()
            ' The method returns True only when the first schedule row's Iznos equals m_SveUkupno.
            ' Otherwise it shows both values in a message box and returns False.
            If Not _RataIznos = m_SveUkupno Then
                MsgBox("Nije isto" & vbNewLine & "Iznos rate = " & _RataIznos.ToString & vbNewLine & "Iznos računa = " & m_SveUkupno.ToString)
                UnesiProdajuNaRate = False
            Else
                UnesiProdajuNaRate = True
            End If
        Catch ex As Exception
            ' This Catch receives every exception in the method, including the rethrows and the
            ' deliberate throws above. The exception is discarded, and only False is returned.
            UnesiProdajuNaRate = False
        End Try
    End Function
#End Region

End Class
