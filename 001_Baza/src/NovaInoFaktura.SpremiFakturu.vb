' Saves the invoice held in this object's fields and tables to the SQLite database in one
' transaction. It writes the header, the lines, per-line foreign-language text, normative
' components, the tax summary, linked delivery notes, instalment and periodic records, and file
' attachments. The same statement text serves two table sets: when _Sustav is 1, each table name
' is rewritten to its "Malo" counterpart by string replacement. Stock in Artikli is adjusted from
' the saved lines, and on an edit the old lines' quantities are first added back, so the net
' change is the difference. The IDs of the articles whose stock is touched go back to the caller
' through indexiArtikli, and Option Compare Text makes the = string comparisons here, such as the
' licence check, case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO

Partial Public Class NovaInoFaktura
    Implements IDisposable, INotifyPropertyChanged

#Region "Metode veze sa bazom"
    ''' <summary>
    ''' Returns True only after the transaction commits. Uredi selects the mode. A value of 0
    ''' inserts a new header and takes its generated ID. Any other value updates the row with
    ''' m_IDFakture, and only 1 also deletes the old lines, normatives, taxes and attachments before
    ''' rewriting them. indexiArtikli receives article IDs, possibly repeated. Writing starts at
    ''' slot 0 and each Array.Resize sets the length to vIndex + 1, so whatever the caller passed in
    ''' is cut down once the first ID is added.
    ''' </summary>
    Public Function SpremiFakturu(ByRef indexiArtikli() As Integer) As Boolean
        Dim vRez As Boolean = False
        ' Holds the exception message so it can be shown in the dialog after the connection has
        ' been closed.
        Dim vGreskaStr As String = String.Empty

        ' Any other licence value returns False at once, before a connection is opened and without
        ' the error dialog shown at the end.
        If Not (kGlavna.Licenca = "UNLIMITED" Or kGlavna.Licenca = "DEMO") Then Return vRez


        ' Assigned only once the connection is open, so the Catch checks it for Nothing before
        ' rolling back.
        Dim vTransakcija As SQLiteTransaction = Nothing
        Dim x As DataRow
        ' Reused as a holder for three unrelated row sets: tax rows, attachment rows and to-do
        ' rows.
        Dim vPorezi() As DataRow = Nothing

        ' Success marker for the header write: 1 after an insert returns an ID, or the affected
        ' row count after an update. The line-saving block runs only when it equals 1, so an
        ' update that matches no row leaves 0 and ends in the rollback.
        Dim vRez2 As Integer
        ' Receives each ExecuteScalar result, which is checked for Nothing and DBNull before use.
        Dim vRez3 As Object

        ' Next free slot in indexiArtikli, shared by the edit-mode read, the line loop and the
        ' normative loop.
        Dim vIndex As Integer = 0

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                cnn.Open()
                vTransakcija = cnn.BeginTransaction
                ' One command is reused for every statement, and its parameters are cleared and
                ' rebuilt between groups. Each statement can therefore only name parameters added
                ' since the last Clear.
                Dim cmd As New SQLiteCommand(String.Empty, cnn)

                ' When the base currency differs from the one the article prices were set for, the
                ' article currency is reset and the row-changed handler is invoked with Nothing
                ' arguments. This happens before the tax step below reads the lines.
                If kGlavna.IDOsnovneValute <> Me._IDValuteZaArtikle Then
                    Me._IDValuteZaArtikle = kGlavna.IDOsnovneValute
                    Me.PostelajIDValuteZaArtikle()
                    m_TablaArtikli_RowChanged(Nothing, Nothing)
                End If
                ' Called with the tax table and the line table before anything is written; the tax
                ' rows inserted near the end are read from m_TablicaPorezi.
                RekapitulacijaPorezi(m_TablicaPorezi, m_Tablica)
                ' Outside mode 1, an instalment sale first records its instalment data through the
                ' same command, and a False result throws into the rollback. With no
                ' _UnosProdajeRate the step is skipped.
                If Uredi <> 1 And Me._JeProdajaRate = True Then
                    If Me._UnosProdajeRate IsNot Nothing Then
                        If UnesiProdajuNaRate(cmd) Then
                            Me._JeProdajaRate = True
                        Else
                            Throw New Exception("Unos prodaje na rate nije uspio !!!")
                        End If

                    End If
                End If

                Dim query As String
                ' Mode 0 inserts and fetches the new row ID in one batch via last_insert_rowid(),
                ' while any other mode updates by @ID. storno is forced to 0 in both.
                If Uredi = 0 Then
                    query = "INSERT INTO Fakture (Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno, Odgoda, IDPonuda, BrojDodatno, Komentar, IDNacPlac, IspisJezik, IDValuta, Jedinica, Tecaj, DatumOtpreme, Izradio, Model, PozivBroj, Skonto, IDOperater) VALUES (@Broj, @Datum, @Partner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno,  0, @Odgoda, @IDPonuda, @BrojDodatno, @Komentar, @IDNacPlac, @IspisJezik, @IDValuta, @Jedinica, @Tecaj, @DatumOtpreme, @Izradio, @Model, @PozivBroj, @Skonto, @IDOperater);SELECT last_insert_rowid()"
                Else
                    query = "UPDATE Fakture SET Broj = @Broj, Datum = @Datum, Partner = @Partner, Iznos = @Iznos, Rabat = @Rabat, Ukupno = @Ukupno, Porez = @Porez, Sveukupno = @Sveukupno, storno = 0, Odgoda = @Odgoda, IDPonuda = @IDPonuda, BrojDodatno=@BrojDodatno, Komentar = @Komentar , IDNacPlac = @IDNacPlac, IspisJezik=@IspisJezik, IDValuta=@IDValuta, Jedinica=@Jedinica, Tecaj =@Tecaj, DatumOtpreme = @DatumOtpreme, Izradio=@Izradio, Model=@Model, PozivBroj =@PozivBroj, Skonto=@Skonto, IDOperater=@IDOperater WHERE ID = @ID"
                End If

                ' String.Replace is ordinal and ignores Option Compare. "Fakture" occurs once in
                ' either statement, only as the table name, so the swap changes nothing else.
                If Me._Sustav = 1 Then
                    query = query.Replace("Fakture", "FaktureMalo")

                End If

                cmd.CommandText = query
                ' Every statement issued through cmd from here on runs inside this transaction.
                cmd.Transaction = vTransakcija

                With cmd.Parameters
                    .Clear()
                    ' @ID is needed only by the UPDATE; in insert mode it is added once the new ID
                    ' is known.
                    If Uredi > 0 Then
                        .AddWithValue("@ID", m_IDFakture)
                    End If

                    .AddWithValue("@Broj", m_Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@Partner", m_Partner)
                    .AddWithValue("@Iznos", m_Iznos)
                    .AddWithValue("@Rabat", m_Rabat)
                    .AddWithValue("@Skonto", _Popust)
                    .AddWithValue("@Ukupno", m_Ukupno)
                    .AddWithValue("@Porez", m_Porez)
                    .AddWithValue("@Sveukupno", m_SveUkupno)
                    .AddWithValue("@Odgoda", m_Odgoda)
                    .AddWithValue("@IDPonuda", m_PonudaID)
                    .AddWithValue("@BrojDodatno", _BrojDodatno)
                    ' Empty text is stored as NULL rather than an empty string; the same rule
                    ' applies to Izradio, Model and PozivBroj.
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If
                    .AddWithValue("@IDNacPlac", _NacinPlacanja)
                    .AddWithValue("@IspisJezik", _IspisJezik)

                    .AddWithValue("@IDValuta", _IDValuta)
                    .AddWithValue("@Jedinica", _TecajJedinica)
                    .AddWithValue("@Tecaj", _Tecaj)
                    .AddWithValue("@DatumOtpreme", _DatumOtpreme)
                    If _Izradio.Length = 0 Then
                        .AddWithValue("@Izradio", DBNull.Value)
                    Else
                        .AddWithValue("@Izradio", _Izradio)
                    End If
                    If _Model.Length = 0 Then
                        .AddWithValue("@Model", DBNull.Value)
                    Else
                        .AddWithValue("@Model", _Model)
                    End If
                    If _PozivNaBroj.Length = 0 Then
                        .AddWithValue("@PozivBroj", DBNull.Value)
                    Else
                        .AddWithValue("@PozivBroj", _PozivNaBroj)
                    End If
                    .AddWithValue("@IDOperater", _IDOperater)
                End With

                If Uredi = 0 Then
                    ' The batch returns the last_insert_rowid() value; a Nothing or DBNull result
                    ' throws and rolls back.
                    vRez3 = cmd.ExecuteScalar
                    If vRez3 IsNot Nothing AndAlso Not vRez3.Equals(DBNull.Value) Then
                        m_IDFakture = CInt(vRez3)
                        vRez2 = 1
                    Else
                        Throw New Exception("Unos računa nije uspio !!!")
                    End If

                Else
                    vRez2 = cmd.ExecuteNonQuery
                End If

                If Uredi = 0 Then
                    ' Adds @ID now that the ID exists. The header parameters are not cleared, so
                    ' the PeriodicniIzvrseno and Rate updates that follow can still use @ID and
                    ' @Datum from them.
                    cmd.Parameters.AddWithValue("@ID", m_IDFakture)
                End If

                ' When m_PonudaID is not -1, rows recorded against that ID with VrstaDokumenta 0
                ' are moved to this invoice. VrstaDokumenta 2 marks the Malo table set and 1 the
                ' other, the same codes used in the periodic and instalment steps below.
                If m_PonudaID > -1 Then
                    If Me._Sustav = 1 Then
                        cmd.CommandText = "UPDATE PeriodicniIzvrseno SET IDDokument = @ID, VrstaDokumenta = 2 WHERE IDDokument = " & m_PonudaID.ToString & " AND VrstaDokumenta =0"
                    Else
                        cmd.CommandText = "UPDATE PeriodicniIzvrseno SET IDDokument = @ID, VrstaDokumenta = 1 WHERE IDDokument = " & m_PonudaID.ToString & " AND VrstaDokumenta =0"
                    End If
                    cmd.ExecuteNonQuery()
                    ' The Rate rows also take DatumIzvrsen from the header's @Datum parameter.
                    If Me._Sustav = 1 Then
                        cmd.CommandText = "UPDATE Rate SET IDDokument = @ID, DatumIzvrsen = @Datum, VrstaDokumenta = 2 WHERE IDDokument = " & m_PonudaID.ToString & " AND VrstaDokumenta =0"
                    Else
                        cmd.CommandText = "UPDATE Rate SET IDDokument = @ID, DatumIzvrsen = @Datum, VrstaDokumenta = 1 WHERE IDDokument = " & m_PonudaID.ToString & " AND VrstaDokumenta =0"
                    End If
                    cmd.ExecuteNonQuery()
                End If

                ' A periodic invoice logs one PeriodicniIzvrseno row stamped with the current
                ' time. The follow-up last_insert_rowid() query runs straight after the insert on
                ' the same connection, and a missing value throws.
                If _JePeriodcni AndAlso _IDPeriodicnog <> 0 Then
                    cmd.CommandText = "INSERT INTO PeriodicniIzvrseno (IDPeriodicni, IDDokument, VrstaDokumenta, Datum) VALUES (@IDPeriodicni, @IDDokument, @VrstaDokumenta, @Datum)"
                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@IDPeriodicni", _IDPeriodicnog)
                        .AddWithValue("@IDDokument", m_IDFakture)
                        If _Sustav = 0 Then
                            .AddWithValue("@VrstaDokumenta", 1)
                        Else
                            .AddWithValue("@VrstaDokumenta", 2)
                        End If
                        .AddWithValue("@Datum", DateTime.Now)
                    End With
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "SELECT last_insert_rowid()"
                    vRez3 = cmd.ExecuteScalar
                    If vRez3 Is Nothing OrElse vRez3.Equals(DBNull.Value) Then
                        Throw New Exception("Unos periodičnog nije uspio !!!")
                    End If
                End If

                ' Marks instalment _RataBroj of sale _IDProdajaRate as settled by this invoice.
                ' The SELECT afterwards throws when no such Rate row exists, so a missing
                ' instalment rolls back the whole save instead of leaving an invoice without it.
                If Me._JeProdajaRate Then
                    cmd.CommandText = "UPDATE Rate SET IDDokument=@ID, VrstaDokumenta = @VrstaDokumenta, DatumIzvrsen = @Datum WHERE IDProdajaRate=@IDProdajaRate AND Rata=@Rata"
                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@ID", m_IDFakture)
                        If _Sustav = 0 Then
                            .AddWithValue("@VrstaDokumenta", 1)
                        Else
                            .AddWithValue("@VrstaDokumenta", 2)
                        End If
                        .AddWithValue("@Datum", DateTime.Now)
                        .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                        .AddWithValue("@Rata", _RataBroj)
                    End With
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "SELECT ID FROM Rate WHERE IDProdajaRate=@IDProdajaRate AND Rata=@Rata"
                    vRez3 = cmd.ExecuteScalar
                    If vRez3 Is Nothing OrElse vRez3.Equals(DBNull.Value) Then
                        Throw New Exception("Unos rata u račun nije uspio !!!")
                    End If
                End If

                ' Any other value reaches the throw at the end of this If, and from there the
                ' rollback.
                If vRez2 = 1 Then

                    ' Only Uredi = 1 deletes the saved lines before they are rewritten, and without
                    ' an instalment sale first reverses their stock effect. The add-back queries
                    ' read the old FakturaArtikli and FakturaNormativ rows, so they must run
                    ' before the DELETEs.
                    If Uredi = 1 Then


                        ' Collects the article IDs of the old stock lines (artikal = 1) and of the
                        ' old normative components, with UNION removing duplicates within this
                        ' result. The returned array therefore also covers articles that only the
                        ' old lines used.
                        query = "SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND artikal = 1 UNION SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ " &
                            "LEFT OUTER JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID " &
                            " WHERE FakturaNormativ.IDFaktura = " & m_IDFakture.ToString & " AND FakturaNormativ.Artikal = 1"



                        ' The leading space in the search text limits the swap to whole names. For
                        ' example, " JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli"
                        ' becomes " JOIN FakturaArtikliMalo ON
                        ' FakturaMaloNormativ.IDFakturaArtikli". The column IDFakturaArtikli has
                        ' no space before FakturaArtikli, so it is left alone.
                        If Me._Sustav = 1 Then
                            query = query.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                            query = query.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                        End If
                        cmd.CommandText = query
                        ' The reader must be closed before cmd runs anything else, which the Close
                        ' below does.
                        Dim rdr = cmd.ExecuteReader
                        While rdr.Read

                            Array.Resize(indexiArtikli, vIndex + 1)
                            indexiArtikli.SetValue(CInt(rdr(0)), vIndex)
                            vIndex = vIndex + 1
                        End While
                        rdr.Close()
                        rdr = Nothing


                        ' Stock is given back only for a non-instalment sale, matching the
                        ' subtraction further down, which also skips instalments. Together the two
                        ' steps apply the difference: a line that went from 5 to 3 adds 5 back,
                        ' then subtracts 3, raising stock by 2.
                        If indexiArtikli.Length > 0 And Me._JeProdajaRate = False Then

                            ' The WHERE ID IN filter limits the update to articles on the old
                            ' lines, so the SUM subquery has rows for each matched article.
                            query = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM FakturaArtikli " &
                                  "WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN " &
                                  "(SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) "

                            If Me._Sustav = 1 Then
                                query = query.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                            End If

                            cmd.CommandText = query
                            cmd.ExecuteNonQuery()

                            ' Components of normative lines are returned as component quantity
                            ' times line quantity; for example, a line of 3 whose normative uses 2
                            ' of a component adds 6 to that component.
                            query = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM( FakturaNormativ.Kolicina * FakturaArtikli.Kolicina) FROM FakturaNormativ " &
                                                       " JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = " &
                                                       "FakturaArtikli.ID" &
                                                       " WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1 AND FakturaNormativ.IDArtikal =  Artikli.ID) where ID IN " &
                                                       "(SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ " &
                                                       " JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = " &
                                                       "FakturaArtikli.ID" &
                                                       " WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1)"

                            If Me._Sustav = 1 Then
                                query = query.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                query = query.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                            End If

                            cmd.CommandText = query
                            cmd.ExecuteNonQuery()

                        End If

                        ' The old rows are deleted only after both add-back queries have read
                        ' them, and the same invoice ID is then reused for the new rows.
                        query = "DELETE FROM FakturaArtikli WHERE IDFaktura = " & m_IDFakture.ToString

                        If Me._Sustav = 1 Then
                            query = query.Replace("FakturaArtikli", "FakturaArtikliMalo")
                        End If
                        cmd.CommandText = query
                        cmd.ExecuteNonQuery()

                        query = "DELETE FROM FakturaNormativ WHERE IDFaktura = " & m_IDFakture.ToString
                        If Me._Sustav = 1 Then
                            query = query.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                        End If
                        cmd.CommandText = query
                        cmd.ExecuteNonQuery()

                        query = "DELETE FROM FakturaArtikliIno WHERE IDFaktura = " & m_IDFakture.ToString
                        If Me._Sustav = 1 Then
                            query = query.Replace("FakturaArtikliIno", "FakturaArtikliMaloIno")
                        End If
                        cmd.CommandText = query
                        cmd.ExecuteNonQuery()
                    End If

                    ' vID keeps the current row's article ID for indexiArtikli.
                    Dim vID As Integer
                    With cmd.Parameters
                        .Clear()

                        ' Parameters are declared once with their types, and only their values
                        ' change per row. @NazivOsnovni and @DodatniTekstOsnovni are filled here
                        ' too but are used only by the FakturaArtikliIno insert.
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@IDFaktura", DbType.Int32)
                        .Add("@Sifra", DbType.String)
                        .Add("@Naziv", DbType.String)
                        .Add("@Mjera", DbType.Int32)
                        .Add("@TBP", DbType.Int32)
                        .Add("@PorezStopa", DbType.Decimal)
                        .Add("@CijenaNabava", DbType.Decimal)
                        .Add("@NabCijena", DbType.Decimal)
                        .Add("@Cijena", DbType.Decimal)
                        .Add("@Rabat", DbType.Decimal)
                        .Add("@RabatPosto", DbType.Decimal)
                        .Add("@PorezIznos", DbType.Decimal)
                        .Add("@Kolicina", DbType.Decimal)
                        .Add("@Ukupno", DbType.Decimal)
                        .Add("@rbr", DbType.Int32)
                        .Add("@artikal", DbType.Int32)
                        .Add("@DodatniTekst", DbType.String)
                        .Add("@NazivOsnovni", DbType.String)
                        .Add("@DodatniTekstOsnovni", DbType.String)
                        .Add("@Skonto", DbType.Decimal)
                        .Add("@SkontoPosto", DbType.Decimal)

                    End With

                    With m_Tablica
                        ' Every row of m_Tablica is inserted whatever the mode; in mode 1 the old
                        ' rows were deleted above.
                        For i As Integer = 0 To m_Tablica.Rows.Count - 1
                            x = m_Tablica.Rows(i)
                            vID = CInt(x("IDArtikal"))

                            With cmd.Parameters
                                .Item("@IDArtikal").Value = x("IDArtikal")
                                .Item("@IDFaktura").Value = m_IDFakture
                                .Item("@Sifra").Value = x("Sifra")
                                .Item("@Naziv").Value = x("Naziv")
                                .Item("@Mjera").Value = x("Mjera")
                                .Item("@TBP").Value = x("TBP")
                                .Item("@PorezStopa").Value = x("PorezStopa")
                                .Item("@CijenaNabava").Value = x("CijenaNabava")
                                .Item("@NabCijena").Value = x("NabCijena")
                                .Item("@Cijena").Value = x("Cijena")
                                .Item("@Rabat").Value = x("Rabat")
                                .Item("@RabatPosto").Value = x("RabatPosto")
                                .Item("@PorezIznos").Value = x("PorezIznos")
                                .Item("@Kolicina").Value = x("Kolicina")
                                .Item("@Ukupno").Value = x("Ukupno")
                                .Item("@rbr").Value = x("rbr")
                                .Item("@artikal").Value = x("artikal")
                                .Item("@DodatniTekst").Value = x("DodatniTekst")
                                .Item("@NazivOsnovni").Value = x("NazivOsnovni")
                                .Item("@DodatniTekstOsnovni").Value = x("DodatniTekstOsnovni")
                                ' The table's Popust and PopustPosto columns feed the Skonto and
                                ' SkontoPosto database columns.
                                .Item("@Skonto").Value = x("Popust")
                                .Item("@SkontoPosto").Value = x("PopustPosto")
                            End With

                            ' Only stock lines (artikal = 1) of a non-instalment sale are reported
                            ' here; normative components are added in the loop further down.
                            If CInt(x("artikal")) = 1 And Me._JeProdajaRate = False Then

                                Array.Resize(indexiArtikli, vIndex + 1)
                                indexiArtikli.SetValue(vID, vIndex)
                                vIndex = vIndex + 1
                            End If

                            query = "INSERT INTO FakturaArtikli (IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto) VALUES (@IDArtikal, @IDFaktura, @Sifra, @Naziv, @Mjera, @TBP, @PorezStopa, @CijenaNabava, @NabCijena, @Cijena, @Rabat, @RabatPosto, @PorezIznos, @Kolicina, @Ukupno, @rbr, @artikal, @DodatniTekst, @Skonto, @SkontoPosto);SELECT last_insert_rowid()"

                            If Me._Sustav = 1 Then
                                query = query.Replace("FakturaArtikli", "FakturaArtikliMalo")
                            End If

                            cmd.CommandText = query
                            vRez3 = cmd.ExecuteScalar
                            If vRez3 IsNot Nothing AndAlso Not vRez3.Equals(DBNull.Value) Then
                                ' The generated ID is written back into the row. The normative
                                ' step selects rows by ID IS NOT NULL and SpremiArtikalDodatno is
                                ' handed the ID column, so both depend on it.
                                x("ID") = CInt(vRez3)

                                ' DBNull.ToString gives an empty string, so a NULL text counts as
                                ' absent. The new line ID is concatenated into the statement as
                                ' its FakturaArtikliIno link.
                                If x("NazivOsnovni").ToString.Length > 0 Or x("DodatniTekstOsnovni").ToString.Length > 0 Then
                                    cmd.CommandText = "INSERT INTO FakturaArtikliIno (IDFaktura, IDFakturaArtikal, Naziv, DodatniTekst) VALUES (@IDFaktura, " & x("ID").ToString & ", @NazivOsnovni, @DodatniTekstOsnovni)"
                                    If Me._Sustav = 1 Then
                                        cmd.CommandText = cmd.CommandText.Replace("FakturaArtikliIno", "FakturaArtikliMaloIno")
                                    End If
                                    cmd.ExecuteNonQuery()
                                End If

                            Else
                                ' A missing ID throws, discarding the header and every line
                                ' written so far.
                                Throw New Exception("Unos artikala u račun nije uspio !!!")
                            End If


                        Next
                    End With


                    ' Links the chosen delivery notes to this invoice. Their table set is picked
                    ' by _SustavDostavnica, independently of _Sustav.
                    If _IndexiDostavnice IsNot Nothing AndAlso IndexiDostavnice.Length > 0 Then

                        cmd.CommandText = "UPDATE Dostavnice SET IDFaktura = " & m_IDFakture.ToString & " WHERE ID IN " & DajIndexiSqlIn(_IndexiDostavnice)
                        If Me._SustavDostavnica = 1 Then
                            cmd.CommandText = cmd.CommandText.Replace("Dostavnice", "DostavniceMalo")
                        End If
                        cmd.ExecuteNonQuery()

                    End If


                    If Me._JeProdajaRate = False Then

                        ' Rows with artikal = 2 are expanded from NormativPraviArtikli, using the
                        ' row's IDArtikal as IDNormativ. All rows saved in the loop above now
                        ' carry an ID.
                        Dim vRows As DataRow() = m_Tablica.Select("artikal = 2 AND ID IS NOT NULL")
                        If vRows.Length > 0 Then

                            Dim vRedoslijed As New Queue

                            cmd.Parameters.Clear()
                            cmd.Parameters.Add("@ID", DbType.Int32)
                            cmd.Parameters.Add("@IDFaktura", DbType.Int32)
                            cmd.Parameters.Add("@Kolicina", DbType.Decimal)
                            cmd.Parameters.Add("@IDNormativ", DbType.Int32)

                            For j = 0 To vRows.Length - 1

                                Dim vKolicina As Decimal = CDec(vRows(j)("Kolicina"))

                                vRedoslijed.Clear()
                                ' Reads the components with Artikal = 1 so their IDs go into
                                ' indexiArtikli. The queue holds them while the reader is open,
                                ' and the reader is closed before the queue is drained and before
                                ' the insert below runs on the same command.
                                cmd.CommandText = "SELECT IDArtikal, Kolicina FROM NormativPraviArtikli WHERE IDNormativ = " & vRows(j)("IDArtikal").ToString & " AND Artikal = 1"
                                Dim vIDNormativ As Integer
                                Dim rdr2 = cmd.ExecuteReader

                                While rdr2.Read
                                    vRedoslijed.Enqueue(New Object() {rdr2(0), CDec(rdr2(1))})

                                End While
                                rdr2.Close()
                                rdr2 = Nothing

                                While vRedoslijed.Count > 0
                                    With CType(vRedoslijed.Dequeue, Object())
                                        vIDNormativ = CInt(.GetValue(0))
                                    End With

                                    Array.Resize(indexiArtikli, vIndex + 1)
                                    indexiArtikli.SetValue(vIDNormativ, vIndex)
                                    vIndex = vIndex + 1

                                End While

                                ' INSERT ... SELECT copies every component row of the normative,
                                ' not only those with Artikal = 1, linking each to the new line by
                                ' @ID. Values are set by position, matching the Add order above: 0
                                ' is @ID, 1 is @IDFaktura and 3 is @IDNormativ.
                                query = "INSERT INTO FakturaNormativ(IDFakturaArtikli, IDFaktura, IDArtikal, Kolicina, Artikal, rbr) " &
                                        "SELECT @ID, @IDFaktura, IDArtikal, Kolicina, Artikal, rbr FROM NormativPraviArtikli WHERE IDNormativ = @IDNormativ"
                                If Me._Sustav = 1 Then
                                    query = query.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                                End If
                                cmd.CommandText = query
                                cmd.Parameters(0).Value = vRows(j)("ID")
                                cmd.Parameters(1).Value = m_IDFakture
                                cmd.Parameters(3).Value = vRows(j)("IDArtikal")
                                cmd.ExecuteNonQuery()
                            Next
                        End If


                        ' Subtracts the new quantities, the counterpart of the add-back in mode 1.
                        ' The array may already hold IDs from the old lines, so in mode 1 this
                        ' runs whenever either the old or the new lines touched stock.
                        If indexiArtikli.Length > 0 Then


                            query = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(Kolicina) FROM FakturaArtikli " &
                             "WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN " &
                             "(SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) "

                            If Me._Sustav = 1 Then
                                query = query.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                            End If

                            cmd.CommandText = query
                            cmd.ExecuteNonQuery()

                            ' Component stock falls by component quantity times line quantity; for
                            ' example, a line of 4 using 0.5 of a component per unit removes 2.
                            query = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM( FakturaNormativ.Kolicina * FakturaArtikli.Kolicina) FROM FakturaNormativ " &
                                                       " JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = " &
                                                       "FakturaArtikli.ID" &
                                                       " WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1 AND FakturaNormativ.IDArtikal =  Artikli.ID) where ID IN " &
                                                       "(SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ " &
                                                       " JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = " &
                                                       "FakturaArtikli.ID" &
                                                       " WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1)"


                            If Me._Sustav = 1 Then
                                query = query.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                query = query.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                            End If

                            cmd.CommandText = query
                            cmd.ExecuteNonQuery()

                            ' Copies each component's current NabCijena from Artikli into
                            ' NormativNabCijena for this invoice's stock components.
                            query = "UPDATE FakturaNormativ SET NormativNabCijena=(SELECT NabCijena FROM Artikli WHERE ID = IDArtikal) WHERE FakturaNormativ.IDFaktura = " & m_IDFakture.ToString & " AND FakturaNormativ.Artikal = 1"

                            If Me._Sustav = 1 Then
                                query = query.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                query = query.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                            End If

                            cmd.CommandText = query
                            cmd.ExecuteNonQuery()

                        End If
                    End If

                    ' Runs for both instalment and regular sales, and relies on the IDs written
                    ' back into m_Tablica.
                    If Me._Sustav = 1 Then
                        kGlavna.SpremiArtikalDodatno(cmd, "FakturaArtikliMaloDodatno", m_Tablica, "ID")
                    Else
                        kGlavna.SpremiArtikalDodatno(cmd, "FakturaArtikliDodatno", m_Tablica, "ID")
                    End If

                    ' In mode 1 the old tax rows are removed first so the insert below does not
                    ' add a second set.
                    If Uredi = 1 Then

                        query = "DELETE FROM FakturePorezi WHERE IDFaktura = " & m_IDFakture.ToString
                        If Me._Sustav = 1 Then
                            query = query.Replace("FakturePorezi", "FaktureMaloPorezi")
                        End If
                        cmd.CommandText = query

                        cmd.ExecuteNonQuery()
                    End If

                    ' @IDFaktura is set once, and the other four values change per tax row.
                    query = "INSERT INTO FakturePorezi(IDFaktura, IDPorez, Stopa, Osnovica, Iznos) SELECT @IDFaktura, @IDPorez, @Stopa, @Osnovica, @Iznos"
                    If Me._Sustav = 1 Then
                        query = query.Replace("FakturePorezi", "FaktureMaloPorezi")
                    End If
                    cmd.CommandText = query
                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@IDFaktura", m_IDFakture)
                        .Add("@IDPorez", DbType.Int32)
                        .Add("@Stopa", DbType.Decimal)
                        .Add("@Osnovica", DbType.Decimal)
                        .Add("@Iznos", DbType.Decimal)
                    End With

                    ' Tax rows are written in ascending Stopa order; an empty tax table inserts
                    ' nothing.
                    vPorezi = m_TablicaPorezi.Select(String.Empty, "Stopa")
                    For i = 0 To vPorezi.Length - 1
                        cmd.Parameters.Item("@IDPorez").Value = vPorezi(i)("IDPorez")
                        cmd.Parameters.Item("@Stopa").Value = vPorezi(i)("Stopa")
                        cmd.Parameters.Item("@Osnovica").Value = vPorezi(i)("Osnovica")
                        cmd.Parameters.Item("@Iznos").Value = vPorezi(i)("Iznos")

                        cmd.ExecuteNonQuery()
                    Next

                    ' Receives the shared command and the invoice ID, so its statements run in
                    ' this transaction.
                    SpremiERacunDodatno(cmd, m_IDFakture, Nothing)

                    ' In mode 1, saved attachments with no matching ID in _TablicaDatoteke are
                    ' deleted. No rows at all, or no rows with an ID, deletes every attachment of
                    ' the invoice.
                    If Uredi = 1 Then

                        If _TablicaDatoteke.Rows.Count = 0 Then
                            cmd.CommandText = "DELETE FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString
                            If Me._Sustav = 1 Then
                                cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                            End If
                            cmd.ExecuteNonQuery()
                        Else
                            vPorezi = _TablicaDatoteke.Select("ID IS NOT NULL")
                            If vPorezi.Length = 0 Then
                                cmd.CommandText = "DELETE FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString
                                If Me._Sustav = 1 Then
                                    cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                                End If
                                cmd.ExecuteNonQuery()

                            Else
                                ' Builds a comma list of the kept IDs; for kept IDs 4 and 9 the
                                ' text is "(4,9)", and every other attachment of the invoice is
                                ' deleted.
                                Dim vInStatement As String = "("
                                Dim vPrviInStatement As Boolean = False

                                For i = 0 To vPorezi.Length - 1
                                    If vPrviInStatement Then
                                        vInStatement &= "," & vPorezi(i).Item("ID").ToString
                                    Else
                                        vInStatement &= vPorezi(i).Item("ID").ToString
                                        vPrviInStatement = True
                                    End If
                                Next
                                vInStatement &= ")"

                                cmd.CommandText = "DELETE FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString & " AND ID NOT IN " & vInStatement
                                If Me._Sustav = 1 Then
                                    cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                                End If
                                cmd.ExecuteNonQuery()
                            End If

                        End If

                    End If


                    ' Rows without an ID are new. Each file is read from FilePath and stored as a
                    ' Base64 string. A missing file skips only that attachment. Any failure reading
                    ' or inserting it rolls the invoice back.
                    vPorezi = _TablicaDatoteke.Select("ID IS NULL")
                    If vPorezi.Length > 0 Then

                        With cmd.Parameters
                            .Clear()
                            .AddWithValue("@IDFaktura", m_IDFakture)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)
                        End With
                        ' [FileName] and [File] are bracket-quoted identifiers, a form SQLite
                        ' accepts.
                        cmd.CommandText = "INSERT INTO FakturePrivitci(IDFaktura,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"
                        If Me._Sustav = 1 Then
                            cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                        End If
                        For i = 0 To vPorezi.Length - 1
                            If File.Exists(vPorezi(i)("FilePath").ToString) Then

                                Dim b64String As String = String.Empty

                                Dim fs As FileStream = Nothing
                                Try
                                    ' The file is opened read-only and loaded into memory before
                                    ' being encoded.
                                    fs = New FileStream(vPorezi(i)("FilePath").ToString, FileMode.Open, FileAccess.Read)
                                    ' CInt(fs.Length) throws for files of 2 GiB or more. The inner
                                    ' Catch passes that on and the save rolls back.
                                    Dim byteData() As Byte = New Byte(CInt(fs.Length) - 1) {}
                                    Dim numBytesRead As Long = fs.Read(byteData, 0, CInt(fs.Length))
                                    fs.Close()
                                    b64String = Convert.ToBase64String(byteData, 0, byteData.Length)

                                    With cmd.Parameters
                                        .Item("@FileName").Value = vPorezi(i)("FileName").ToString
                                        .Item("@File").Value = b64String
                                    End With

                                    cmd.ExecuteNonQuery()

                                Catch ex As Exception
                                    ' Rethrows with the original stack, so the outer Catch rolls
                                    ' back the whole invoice.
                                    Throw
                                Finally
                                    ' Closing again after the Close in the Try does no harm and
                                    ' covers the path where an exception skipped it.
                                    If fs IsNot Nothing Then fs.Close()
                                End Try

                            End If


                        Next
                    End If

                    ' Commit is the last database step, and vRez becomes True only after it
                    ' succeeds.
                    vTransakcija.Commit()
                    vRez = True
                Else
                    Throw New Exception("Unos nije uspio !!!")
                End If
            Catch ex As Exception
                ' Any exception above, including the explicit validation throws, lands here. The
                ' message is kept for the dialog shown after the connection closes.
                If vTransakcija IsNot Nothing Then vTransakcija.Rollback()
                bLogger.Error("NovaInoFaktura-SpremiFakturu", ex)
                vGreskaStr = ex.Message
                vRez = False
            Finally
                vTransakcija = Nothing
                cnn.Close()
            End Try

        End Using

        ' Follow-up work runs only after a commit. Errors from PopuniProsjecnu and provjeriTecaj
        ' are swallowed, so the result stays True once the invoice is saved.
        If vRez = True Then
            Try
                kGlavna.PopuniProsjecnu(_Sustav, m_IDFakture)
                kGlavna.provjeriTecaj(Me._Datum, Me._IDValuta, Me._TecajJedinica, Me._Tecaj)
            Catch ex As Exception
            End Try
            ' Removes the matching entry from kGlavna.TablaToDo: Vrsta 1 for a periodic invoice
            ' here, and Vrsta 0 for an instalment sale below. Nothing is removed unless exactly
            ' one row matches.
            If Me._JePeriodcni AndAlso Me._IDPeriodicnog <> 0 Then
                vPorezi = kGlavna.TablaToDo.Select("ID = " & _IDPeriodicnog.ToString & " AND Vrsta = 1")
                If vPorezi.Length = 1 Then
                    kGlavna.TablaToDo.Rows.Remove(vPorezi(0))
                End If
            End If
            If Me._JeProdajaRate AndAlso Me._IDProdajaRate <> 0 Then
                vPorezi = kGlavna.TablaToDo.Select("ID = " & _IDProdajaRate.ToString & " AND Vrsta = 0")
                If vPorezi.Length = 1 Then
                    kGlavna.TablaToDo.Rows.Remove(vPorezi(0))
                End If
            End If
        Else
            ' Failures are reported to the user here; the caller sees only False.
            MsgBox("Opis greške :" & vbCrLf & vGreskaStr, MsgBoxStyle.Critical, "Spremanje računa - Greška")
        End If

        Return vRez

    End Function

#End Region

End Class
