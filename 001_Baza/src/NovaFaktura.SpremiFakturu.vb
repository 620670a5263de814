' Saves an invoice and everything tied to it in one SQLite transaction. This covers the header
' row, item lines and their recipe components, the tax breakdown and attachments. It also writes
' links from offers, delivery notes, periodic schedules, installment sales, service intake and
' production orders. _Sustav = 1 sends the statements to the parallel "Malo" tables by string
' replacement, and Uredi chooses between insert (0) and edit, where an edit first returns the old
' quantities to stock and deletes the old lines. The header is written first because its ID, kept
' in m_IDFakture, is the key for every later row. Any exception rolls back the whole save; only
' after commit are the previous partner, the average price and the in-memory to-do list refreshed.
Imports System.ComponentModel
Partial Public Class NovaFaktura
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Returns True only when the transaction committed. indexiArtikli is grown with ReDim Preserve
    ''' and receives the IDs of stock articles whose quantity moves, both those returned from the
    ''' old lines on edit and those taken by the new lines, so the same ID can appear more than
    ''' once. Errors are logged and shown in a message box, not thrown to the caller.
    ''' </summary>
    Public Function SpremiFakturu(ByRef indexiArtikli() As Integer) As Boolean
        Dim Odgovor As Boolean = False
        Dim Poruka As String = String.Empty
        ' Declared outside the Try so the Catch can roll back; it stays Nothing if opening the
        ' connection or starting the transaction fails, and then there is nothing to roll back.
        Dim tran As SQLite.SQLiteTransaction = Nothing
        Dim sdr As SQLite.SQLiteDataReader
        Dim obj As Object
        Dim row As DataRow
        Dim nizDRporez() As DataRow = Nothing
        Dim lRowCount As Integer
        Dim strSQL As String
        ' Next free slot in indexiArtikli, shared by every block that appends IDs, so all of them
        ' fill one array in order.
        Dim indexArtikla As Integer = 0

        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                tran = veza.BeginTransaction

                ' One command object is reused for every statement; its text and parameters are
                ' replaced step by step, so a statement that names a parameter it does not add
                ' relies on what earlier steps left in the collection.
                Dim cmd As New SQLite.SQLiteCommand(String.Empty, veza)

                ' The installment sale record is created only when not editing, so re-saving an
                ' edited invoice does not create a second sale; a False result aborts the whole
                ' save through the Catch.
                If Uredi <> 1 Then
                    If _JeProdajaRate Then
                        'Unos prodaje na rate
                        If _UnosProdajeRate IsNot Nothing Then
                            If UnesiProdajuNaRate(cmd) Then
                                _JeProdajaRate = True
                            Else
                                Throw New Exception("Unos prodaje na rate nije uspio !!!")
                            End If
                        End If
                    End If
                End If

                ' Uredi = 0 inserts a new header; any other value updates the existing row whose
                ' ID is m_IDFakture.
                If Uredi = 0 Then
                    strSQL = "INSERT INTO Fakture ( Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno, Odgoda, IDPonuda, BrojDodatno, Komentar, IDNacPlac, DatumOtpreme, Izradio, Model, PozivBroj, Skonto, IDOperater) VALUES (@Broj, @Datum, @Partner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno,  0, @Odgoda, @IDPonuda, @BrojDodatno, @Komentar, @IDNacPlac, @DatumOtpreme, @Izradio, @Model, @PozivBroj, @Skonto, @IDOperater);Select last_insert_rowid()"
                Else
                    strSQL = "UPDATE Fakture Set Broj = @Broj, Datum = @Datum, Partner = @Partner, Iznos = @Iznos, Rabat = @Rabat, Ukupno = @Ukupno, Porez = @Porez, Sveukupno = @Sveukupno, storno = 0, Odgoda = @Odgoda, IDPonuda = @IDPonuda, BrojDodatno=@BrojDodatno, Komentar = @Komentar , IDNacPlac = @IDNacPlac, DatumOtpreme = @DatumOtpreme, Izradio =@Izradio, Model=@Model, PozivBroj =@PozivBroj, Skonto=@Skonto, IDOperater= @IDOperater WHERE ID = @ID"
                End If
                ' Replace changes every occurrence of Fakture, and in both statements that text
                ' appears only as the table name, so the column list is unchanged.
                If _Sustav = 1 Then
                    strSQL = strSQL.Replace("Fakture", "FaktureMalo")
                End If
                cmd.CommandText = strSQL
                cmd.Transaction = tran

                ' Clear drops whatever the installment step left in the collection. @ID is needed
                ' only by the UPDATE; for an insert it is added later, once the new ID is known.
                With cmd.Parameters
                    .Clear()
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
                    ' Empty text is stored as NULL rather than as an empty string; the same rule
                    ' is applied to Izradio, Model and PozivBroj below.
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If
                    .AddWithValue("@IDNacPlac", _NacinPlacanja)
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

                ' For an insert, the trailing last_insert_rowid() makes ExecuteScalar return the
                ' new row ID in the same call. For an update the affected-row count is used: 0
                ' means no row had that ID, which reaches the Throw at the end of the item block
                ' and rolls everything back.
                If Uredi = 0 Then
                    obj = cmd.ExecuteScalar
                    If obj IsNot Nothing AndAlso obj.Equals(DBNull.Value) = False Then
                        m_IDFakture = CInt(obj)
                        lRowCount = 1
                    Else
                        Throw New Exception("Unos računa nije uspio !!!")
                    End If
                Else

                    lRowCount = cmd.ExecuteNonQuery
                End If

                ' Adds the new ID under @ID so the offer, delivery note and service statements
                ' below can use it; on edit @ID is already present. The header's @Datum also stays
                ' in the collection and is reused by the Rate update.
                If Uredi = 0 Then
                    cmd.Parameters.AddWithValue("@ID", m_IDFakture)
                End If

                'Ako je racun napravljen iz ponude ....
                'Provjera ponude na periodicnost
                If m_PonudaID > -1 Then
                    If _Sustav = 1 Then
                        cmd.CommandText = "UPDATE PeriodicniIzvrseno Set IDDokument = @ID, VrstaDokumenta = 2 WHERE IDDokument = " & m_PonudaID.ToString & " And VrstaDokumenta =0"
                    Else
                        cmd.CommandText = "UPDATE PeriodicniIzvrseno Set IDDokument = @ID, VrstaDokumenta = 1 WHERE IDDokument = " & m_PonudaID.ToString & " And VrstaDokumenta =0"
                    End If
                    cmd.ExecuteNonQuery()

                    If _Sustav = 1 Then
                        ' DatumIzvrsen takes the invoice date held in @Datum, not the current
                        ' time.
                        cmd.CommandText = "UPDATE Rate Set IDDokument = @ID, DatumIzvrsen = @Datum, VrstaDokumenta = 2 WHERE IDDokument = " & m_PonudaID.ToString & " And VrstaDokumenta =0"
                    Else
                        cmd.CommandText = "UPDATE Rate Set IDDokument = @ID, DatumIzvrsen = @Datum, VrstaDokumenta = 1 WHERE IDDokument = " & m_PonudaID.ToString & " And VrstaDokumenta =0"
                    End If
                    cmd.ExecuteNonQuery()

                    'promjena u ServisRacunima
                    If _IndexiServisnePrimke Is Nothing Then
                        ' Service invoice rows that were tied to the offer are linked to this
                        ' invoice.
                        cmd.CommandText = "UPDATE ServisRacuni Set IDFakture = @ID WHERE IDPonuda = " & m_PonudaID.ToString
                    End If
                    If _Sustav = 1 Then
                        cmd.CommandText = cmd.CommandText.Replace("IDFakture", "IDFaktureMalo")
                    End If
                    cmd.ExecuteNonQuery()

                    ' Only a new invoice collects advance invoices. Any non-cancelled advance on
                    ' the offer sets JeStorniran_Avans, and each one is copied into _TablicaAvansi
                    ' with its payment method; this method does not read that table again.
                    If Uredi = 0 Then
                        cmd.CommandText = "Select count(*) from AvansRacun  WHERE Storno = 0 And IDPonuda= " & m_PonudaID.ToString
                        JeStorniran_Avans = CInt(cmd.ExecuteScalar) > 0
                        If JeStorniran_Avans Then
                            cmd.CommandText = "Select ID, IDNacPlac FROM AvansRacun where IDPonuda= " & m_PonudaID.ToString & " And Storno = 0"
                            ' The reader runs on the shared command, so it must be closed before
                            ' the command executes anything else.
                            sdr = cmd.ExecuteReader
                            While sdr.Read
                                row = _TablicaAvansi.NewRow
                                row.Item("ID") = sdr("ID")
                                row.Item("IDNacinPlacanja") = sdr("IDNacPlac")
                                _TablicaAvansi.Rows.Add(row)
                            End While
                            sdr.Close()
                            sdr = Nothing
                        End If

                    End If
                End If


                'Provjera otpremnice koje smo prebacili u ovaj račun
                'UPDATE otpremnice .... upisan id računa
                If _IndexiDostavnice IsNot Nothing Then
                    ' Each delivery note folded into this invoice gets its IDFaktura set. The
                    ' table follows _SustavDostavnica, not _Sustav, so a note from one system can
                    ' be linked to an invoice in the other.
                    For i As Integer = 0 To _IndexiDostavnice.Length - 1 Step 1
                        cmd.CommandText = "UPDATE Dostavnice Set IDFaktura = @ID WHERE ID =" & _IndexiDostavnice(i).ToString
                        If _SustavDostavnica = 1 Then
                            cmd.CommandText = cmd.CommandText.Replace("Dostavnice", "DostavniceMalo")
                        End If
                        cmd.ExecuteNonQuery()
                    Next
                End If

                'provjera čija je periodičkost 
                If _JePeriodcni AndAlso _IDPeriodicnog <> 0 Then
                    cmd.CommandText = "INSERT INTO PeriodicniIzvrseno (IDPeriodicni, IDDokument, VrstaDokumenta, Datum) VALUES (@IDPeriodicni, @IDDokument, @VrstaDokumenta, @Datum);Select last_insert_rowid()"
                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@IDPeriodicni", _IDPeriodicnog)
                        .AddWithValue("@IDDokument", m_IDFakture)
                        If _Sustav = 0 Then
                            .AddWithValue("@VrstaDokumenta", 1)
                        Else
                            .AddWithValue("@VrstaDokumenta", 2)
                        End If

                        .AddWithValue("@Datum", Now)

                    End With
                    cmd.ExecuteNonQuery()
                End If

                ' Marks the single installment _RataBroj of sale _IDProdajaRate as done by this
                ' invoice, stamped with the current time and tagged 1 or 2 by _Sustav.
                If _JeProdajaRate Then
                    cmd.CommandText = "UPDATE Rate Set IDDokument=@ID, VrstaDokumenta = @VrstaDokumenta, DatumIzvrsen = @Datum WHERE IDProdajaRate=@IDProdajaRate And Rata=@Rata"
                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@ID", m_IDFakture)
                        If _Sustav = 0 Then
                            .AddWithValue("@VrstaDokumenta", 1)
                        Else
                            .AddWithValue("@VrstaDokumenta", 2)
                        End If

                        .AddWithValue("@Datum", Now)
                        .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                        .AddWithValue("@Rata", _RataBroj)
                    End With
                    cmd.ExecuteNonQuery()
                End If

                ' lRowCount is 1 after a successful insert and after an update that matched its
                ' row; any other count jumps to the Throw, so nothing is committed.
                If lRowCount = 1 Then
                    'UNOS artikala
                    Dim IDArtikla As Integer

                    'Provjera postoje li artikli... 
                    'Ako je uredi računa onda provjera vraća li smo artikle u skladište... ako postoji stara faktura
                    If Uredi = 1 Then
                        If Not _JeDostavnica And Not _JeProdajaRate Then
                            'Ako se radi update
                            'prvo pošalji artikle nazad na skladište
                            strSQL = "SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND artikal = 1 UNION SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ LEFT OUTER JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura = " & m_IDFakture.ToString & " AND FakturaNormativ.Artikal = 1"
                            If _Sustav = 1 Then
                                ' The leading space limits the rename to table references:
                                ' FakturaNormativ.IDFakturaArtikli keeps its column name because
                                ' that FakturaArtikli follows a dot, not a space.
                                strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                            End If
                            cmd.CommandText = strSQL

                            sdr = cmd.ExecuteReader
                            While sdr.Read
                                ReDim Preserve indexiArtikli(indexArtikla)
                                indexiArtikli.SetValue(CInt(sdr(0)), indexArtikla)
                                indexArtikla += 1
                            End While
                            sdr.Close()
                            sdr = Nothing

                            If indexiArtikli.Length > 0 Then

                                ' Adds back the total sold per article. The WHERE ID IN clause
                                ' limits the update to articles on the invoice; without it the SUM
                                ' subquery would be NULL for every other article and Kolicina +
                                ' NULL would set their quantity to NULL.
                                strSQL = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN (SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) "
                                If _Sustav = 1 Then
                                    strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                End If
                                cmd.CommandText = strSQL
                                cmd.ExecuteNonQuery()

                                ' Components return their recipe quantity times the quantity of
                                ' the composite line: a line of 3 sets whose recipe uses 2 of a
                                ' component adds 2 × 3 = 6 back to that component.
                                strSQL = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM( FakturaNormativ.Kolicina * FakturaArtikli.Kolicina) FROM FakturaNormativ  JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1 AND FakturaNormativ.IDArtikal =  Artikli.ID) where ID IN (SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ  JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1)"

                                If _Sustav = 1 Then
                                    strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                    strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                                End If
                                cmd.CommandText = strSQL
                                cmd.ExecuteNonQuery()
                            End If

                        End If

                        ' Old lines and components are deleted on every edit, so the inserts below
                        ' always write the complete new set.
                        strSQL = "DELETE FROM FakturaArtikli WHERE IDFaktura = " & m_IDFakture.ToString
                        If _Sustav = 1 Then
                            strSQL = strSQL.Replace("FakturaArtikli", "FakturaArtikliMalo")
                        End If
                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                        'obrisi stare normative prije unosa novih
                        strSQL = "DELETE FROM FakturaNormativ WHERE IDFaktura = " & m_IDFakture.ToString
                        If _Sustav = 1 Then
                            strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                        End If
                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                    End If

                    ' Parameters are declared once with fixed types, and only their values change
                    ' per row, so the loop reuses the same parameter objects for every line
                    ' insert.
                    With cmd.Parameters
                        .Clear()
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
                        .Add("@Skonto", DbType.Decimal)
                        .Add("@SkontoPosto", DbType.Decimal)
                    End With

                    ' Every row of m_Tablica becomes one invoice line, and the row's ID column is
                    ' overwritten with the new database ID.
                    For i As Integer = 0 To m_Tablica.Rows.Count - 1 Step 1
                        row = m_Tablica.Rows(i)
                        IDArtikla = CInt(row.Item("IDArtikal"))


                        With cmd.Parameters
                            .Item("@IDArtikal").Value = row.Item("IDArtikal")
                            .Item("@IDFaktura").Value = m_IDFakture
                            .Item("@Sifra").Value = row.Item("Sifra")
                            .Item("@Naziv").Value = row.Item("Naziv")
                            .Item("@Mjera").Value = row.Item("Mjera")
                            .Item("@TBP").Value = row.Item("TBP")
                            .Item("@PorezStopa").Value = row.Item("PorezStopa")
                            .Item("@CijenaNabava").Value = row.Item("CijenaNabava")
                            .Item("@NabCijena").Value = row.Item("NabCijena")
                            .Item("@Cijena").Value = row.Item("Cijena")
                            .Item("@Rabat").Value = row.Item("Rabat")
                            .Item("@RabatPosto").Value = row.Item("RabatPosto")
                            .Item("@PorezIznos").Value = row.Item("PorezIznos")
                            .Item("@Kolicina").Value = row.Item("Kolicina")
                            .Item("@Ukupno").Value = row.Item("Ukupno")
                            .Item("@rbr").Value = row.Item("rbr")
                            .Item("@artikal").Value = row.Item("artikal")
                            .Item("@DodatniTekst").Value = row.Item("DodatniTekst")
                            ' The table's Popust and PopustPosto columns are stored in the Skonto
                            ' and SkontoPosto columns.
                            .Item("@Skonto").Value = row.Item("Popust")
                            .Item("@SkontoPosto").Value = row.Item("PopustPosto")

                        End With

                        ' Only stock articles (artikal = 1) of an invoice that will deduct stock
                        ' are reported back to the caller.
                        If CInt(row.Item("artikal")) = 1 And Not _JeProdajaRate And Not _JeDostavnica Then
                            ReDim Preserve indexiArtikli(indexArtikla)
                            indexiArtikli.SetValue(IDArtikla, indexArtikla)
                            indexArtikla += 1
                        End If

                        strSQL = "INSERT INTO FakturaArtikli (IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto) VALUES (@IDArtikal, @IDFaktura, @Sifra, @Naziv, @Mjera, @TBP, @PorezStopa, @CijenaNabava, @NabCijena, @Cijena, @Rabat, @RabatPosto, @PorezIznos, @Kolicina, @Ukupno, @rbr, @artikal, @DodatniTekst, @Skonto, @SkontoPosto);Select last_insert_rowid()"
                        If _Sustav = 1 Then
                            strSQL = strSQL.Replace("FakturaArtikli", "FakturaArtikliMalo")
                        End If
                        cmd.CommandText = strSQL
                        ' ExecuteScalar returns the new line ID through last_insert_rowid(); a
                        ' NULL or missing result aborts the save.
                        obj = cmd.ExecuteScalar

                        If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then
                            ' Writing the ID back lets the component step select the composite
                            ' rows with ID Is Not NULL. It also leaves m_TablicaAvansi-independent
                            ' line IDs in the column named "ID" that is handed to
                            ' SpremiArtikalDodatno.
                            row.Item("ID") = CInt(obj)
                        Else
                            Throw New Exception("Unos artikala u račun nije uspio !!!")
                        End If

                    Next

                    'Dostavnica
                    'Sustav Maloprodaje - kreiranje računa iz dostavnice
                    If Not _JeProdajaRate Then
                        ' Composite lines (artikal = 2) that were just inserted; installment
                        ' invoices copy no components at all.
                        Dim dr() As DataRow = m_Tablica.Select("artikal = 2 And ID Is Not NULL")
                        If Not _JeDostavnica Then

                            If dr.Length > 0 Then
                                ' The reader results are buffered in the queue so the reader can
                                ' be closed before the same command runs the INSERT; only the
                                ' article ID of each buffered entry is used.
                                Dim Q As Queue = New Queue
                                Dim lKol As Decimal
                                cmd.Parameters.Clear()
                                ' The positional access below depends on this order: index 0 is
                                ' @ID, 1 is @IDFaktura and 3 is @IDNormativ.
                                cmd.Parameters.Add("@ID", DbType.Int32)
                                cmd.Parameters.Add("@IDFaktura", DbType.Int32)
                                cmd.Parameters.Add("@Kolicina", DbType.Decimal)
                                cmd.Parameters.Add("@IDNormativ", DbType.Int32)
                                For i As Integer = 0 To dr.Length - 1 Step 1
                                    lKol = CDec(dr(i).Item("Kolicina"))
                                    Q.Clear()
                                    ' Reads the stock components of the composite article's
                                    ' recipe; their IDs join indexiArtikli so the caller learns of
                                    ' every article whose stock moves.
                                    cmd.CommandText = "Select IDArtikal, Kolicina FROM NormativPraviArtikli WHERE IDNormativ = " & dr(i).Item("IDArtikal").ToString & " And Artikal = 1"
                                    Dim sdr1 As SQLite.SQLiteDataReader = cmd.ExecuteReader
                                    While sdr1.Read

                                        Q.Enqueue(New Object() {sdr1.Item(0), CDec(sdr1.Item(1))})

                                    End While

                                    sdr1.Close()
                                    sdr1 = Nothing
                                    Dim lIDArtikal As Integer

                                    While Q.Count > 0
                                        lIDArtikal = CInt(DirectCast(Q.Dequeue(), Object())(0))
                                        ReDim Preserve indexiArtikli(indexArtikla)
                                        indexiArtikli.SetValue(lIDArtikal, indexArtikla)
                                        indexArtikla += 1
                                    End While

                                    ' Copies every row of the recipe, not only those with Artikal
                                    ' = 1, into the invoice components, linked to the new
                                    ' composite line through @ID.
                                    strSQL = "INSERT INTO FakturaNormativ(IDFakturaArtikli, IDFaktura, IDArtikal, Kolicina, Artikal, rbr) Select @ID, @IDFaktura, IDArtikal, Kolicina, Artikal, rbr FROM NormativPraviArtikli WHERE IDNormativ = @IDNormativ"
                                    If _Sustav = 1 Then
                                        strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                                    End If
                                    cmd.CommandText = strSQL


                                    cmd.Parameters.Item(0).Value = dr(i).Item("ID")
                                    cmd.Parameters.Item(1).Value = m_IDFakture
                                    cmd.Parameters.Item(3).Value = dr(i).Item("IDArtikal")

                                    cmd.ExecuteNonQuery()
                                Next

                            End If
                            ' Deducts stock only when some stock article was collected. The same
                            ' sums as in the edit branch are subtracted instead of added, now read
                            ' from the newly written lines.
                            If indexiArtikli.Length > 0 Then

                                strSQL = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(Kolicina) FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN (SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura =  " & m_IDFakture.ToString & "  AND IDArtikal = Artikli.ID AND artikal = 1) "
                                If _Sustav = 1 Then
                                    strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                End If
                                cmd.CommandText = strSQL
                                cmd.ExecuteNonQuery()
                                ' Same product as on return: a line of 3 sets whose recipe uses 2
                                ' of a component removes 6 from that component's stock.
                                strSQL = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM( FakturaNormativ.Kolicina * FakturaArtikli.Kolicina) FROM FakturaNormativ JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1 AND FakturaNormativ.IDArtikal =  Artikli.ID) where ID IN (SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ  JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura =  " & m_IDFakture.ToString & "  AND FakturaNormativ.Artikal = 1)"
                                If _Sustav = 1 Then
                                    strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                    strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                                End If
                                cmd.CommandText = strSQL
                                cmd.ExecuteNonQuery()
                                ' Copies each stock component's current Artikli.NabCijena into
                                ' NormativNabCijena on the invoice component row, after the stock
                                ' has been deducted.
                                strSQL = "UPDATE FakturaNormativ SET NormativNabCijena=(SELECT NabCijena FROM Artikli WHERE ID = IDArtikal) WHERE FakturaNormativ.IDFaktura = " & m_IDFakture.ToString & " AND FakturaNormativ.Artikal = 1"
                                If _Sustav = 1 Then
                                    strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                    strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                                End If
                                cmd.CommandText = strSQL
                                cmd.ExecuteNonQuery()
                            End If

                        Else
                            'prebacivanje dostavnice u redu
                            If dr.Length > 0 Then
                                For i As Integer = 0 To dr.Length - 1 Step 1
                                    strSQL = "INSERT INTO FakturaNormativ(IDFakturaArtikli, IDFaktura, IDArtikal, Kolicina, Artikal, rbr) Select " & dr(i).Item("ID").ToString & ", " & m_IDFakture.ToString & ", IDArtikal, Kolicina, Artikal, rbr FROM DostavnicaNormativ WHERE IDDostavnicaArtikli = " & dr(i).Item("IDArtikalDostavnica").ToString
                                    If _Sustav = 1 Then
                                        strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                                        strSQL = strSQL.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                                    End If
                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()
                                    ' Runs once per composite line and refreshes all component
                                    ' rows of the invoice each time, so the result matches a
                                    ' single run after the loop.
                                    strSQL = "UPDATE FakturaNormativ SET NormativNabCijena=(SELECT NabCijena FROM Artikli WHERE ID = IDArtikal) WHERE FakturaNormativ.IDFaktura = " & m_IDFakture.ToString & " AND FakturaNormativ.Artikal = 1"
                                    If _Sustav = 1 Then
                                        strSQL = strSQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                                        strSQL = strSQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                                    End If
                                    cmd.CommandText = strSQL
                                    cmd.ExecuteNonQuery()
                                Next
                            End If
                        End If

                    End If


                    ' Receives the shared command, so its writes join this transaction, and gets
                    ' m_Tablica after the ID column has been filled with the new line IDs.
                    If _Sustav = 1 Then
                        kGlavna.SpremiArtikalDodatno(cmd, "FakturaArtikliMaloDodatno", m_Tablica, "ID")
                    Else
                        kGlavna.SpremiArtikalDodatno(cmd, "FakturaArtikliDodatno", m_Tablica, "ID")
                    End If

                    'Delete poreza
                    If Uredi = 1 Then
                        strSQL = "DELETE FROM FakturePorezi WHERE IDFaktura = " & m_IDFakture.ToString
                        If _Sustav = 1 Then
                            strSQL = strSQL.Replace("FakturePorezi", "FaktureMaloPorezi")
                        End If
                        cmd.CommandText = strSQL
                        cmd.ExecuteNonQuery()
                    End If

                    strSQL = "INSERT INTO FakturePorezi(IDFaktura, IDPorez, Stopa, Osnovica, Iznos) Select @IDFaktura, @IDPorez, @Stopa, @Osnovica, @Iznos"
                    If _Sustav = 1 Then
                        strSQL = strSQL.Replace("FakturePorezi", "FaktureMaloPorezi")
                    End If
                    cmd.CommandText = strSQL

                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@IDFaktura", m_IDFakture)
                        .Add("@IDPorez", DbType.Int32)
                        .Add("@Stopa", DbType.Decimal)
                        .Add("@Osnovica", DbType.Decimal)
                        .Add("@Iznos", DbType.Decimal)
                    End With

                    ' An empty filter selects every tax row, sorted ascending by Stopa, so rows
                    ' are inserted in rate order.
                    nizDRporez = m_TablicaPorezi.Select(String.Empty, "Stopa")

                    For i As Integer = 0 To nizDRporez.Length - 1 Step 1
                        cmd.Parameters("@IDPorez").Value = nizDRporez(i).Item("IDPorez")
                        cmd.Parameters("@Stopa").Value = nizDRporez(i).Item("Stopa")
                        cmd.Parameters("@Osnovica").Value = nizDRporez(i).Item("Osnovica")
                        cmd.Parameters("@Iznos").Value = nizDRporez(i).Item("Iznos")

                        cmd.ExecuteNonQuery()
                    Next

                    ' SpremiERacunDodatno receives the same command and so runs inside this
                    ' transaction; a failure there rolls back the whole invoice.
                    SpremiERacunDodatno(cmd)
                    'Privitci
                    'Spremanje novih

                    If Uredi = 1 Then
                        If _TablicaDatoteke.Rows.Count = 0 Then
                            'Obriši priloge iz Fakture
                            cmd.CommandText = "DELETE FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString
                            If _Sustav = 1 Then
                                cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                            End If
                            cmd.ExecuteNonQuery()
                        Else
                            'Nađi priloge koji su već stari u tablici datoteka
                            nizDRporez = _TablicaDatoteke.Select("ID Is Not NULL")
                            If nizDRporez.Length = 0 Then 'Svi su novi  
                                cmd.CommandText = "DELETE FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString
                                If _Sustav = 1 Then
                                    cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                                End If
                                cmd.ExecuteNonQuery()
                            Else 'Ispitajmo koji su se obrisali 
                                ' Builds the kept list: IDs 4 and 9 give "(4,9)". prvi becomes
                                ' True after the first ID, so only later IDs get a leading comma.
                                Dim s As String = "("
                                Dim prvi As Boolean = False
                                For i As Integer = 0 To nizDRporez.Length - 1 Step 1
                                    If prvi Then
                                        s &= "," & nizDRporez(i).Item("ID").ToString
                                    Else
                                        s &= nizDRporez(i).Item("ID").ToString
                                        prvi = True
                                    End If
                                Next
                                s &= ")"
                                cmd.CommandText = "DELETE FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString & " And ID Not In " & s
                                If _Sustav = 1 Then
                                    cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                                End If
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                    End If


                    'INSERT priloga u  datoteke
                    nizDRporez = _TablicaDatoteke.Select("ID Is NULL")
                    If nizDRporez.Length > 0 Then
                        With cmd.Parameters
                            .Clear()
                            .AddWithValue("@IDFaktura", m_IDFakture)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)

                        End With

                        cmd.CommandText = "INSERT INTO FakturePrivitci(IDFaktura,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"
                        If _Sustav = 1 Then
                            cmd.CommandText = cmd.CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                        End If

                        Dim sdf As String
                        Dim Stream As System.IO.FileStream
                        Dim b() As Byte

                        For i As Integer = 0 To nizDRporez.Length - 1 Step 1

                            If System.IO.File.Exists(nizDRporez(i).Item("FilePath").ToString) Then

                                sdf = String.Empty
                                Stream = Nothing
                                ' A missing file is skipped. A failed read or insert of one
                                ' attachment is passed on, and the invoice rolls back.
                                Try

                                    Stream = New System.IO.FileStream(nizDRporez(i).Item("FilePath").ToString, IO.FileMode.Open, IO.FileAccess.Read)
                                    ' A 0-byte file gives ReDim b(-1), an empty array, and is
                                    ' stored as an empty Base64 string. A file longer than Int32
                                    ' fails at CInt and the save rolls back.
                                    ReDim b(CInt(Stream.Length) - 1)
                                    Dim cBytes As Long = Stream.Read(b, 0, CInt(Stream.Length))
                                    Stream.Close()
                                    ' The whole buffer is encoded, so an n-byte file is stored as
                                    ' 4 × ceiling(n / 3) characters; for example, 10 bytes give 16
                                    ' characters.
                                    sdf = Convert.ToBase64String(b, 0, b.Length)
                                    With cmd.Parameters
                                        .Item("@FileName").Value = nizDRporez(i).Item("FileName").ToString
                                        .Item("@File").Value = sdf
                                    End With
                                    cmd.ExecuteNonQuery()
                                Catch ex As Exception
                                    Throw
                                Finally
                                    If Stream IsNot Nothing Then
                                        Stream.Close()
                                    End If
                                End Try

                            End If

                        Next
                    End If


                    'servisni radinici
                    'Promjena za servisne radne naloge
                    'Racun iz radnog naloga....  da se pocisti racun 
                    'stavlja se id racuna u radni nalog

                    'SERVIS
                    If _IndexiServisnePrimke IsNot Nothing Then
                        Dim strUvjet As String = DajIndexiSqlIn(_IndexiServisnePrimke)
                        If strUvjet.Length > 0 Then
                            cmd.CommandText = "UPDATE ServisRacuni Set IDFakture = " & m_IDFakture.ToString & " WHERE IDPrimka In " & strUvjet
                            If _Sustav = 1 Then
                                cmd.CommandText = cmd.CommandText.Replace("IDFakture", "IDFaktureMalo")
                            End If
                            cmd.ExecuteNonQuery()
                        End If
                    End If

                    'Radni Nalog-proizvodnja
                    If IndexiRadniNalogProizvodnja IsNot Nothing Then
                        Dim strUvjet As String = DajIndexiSqlIn(IndexiRadniNalogProizvodnja)
                        If strUvjet.Length > 0 Then
                            ' The link stores _Sustav next to the invoice ID, so it records which
                            ' invoice table the ID belongs to.
                            cmd.CommandText = "UPDATE RadniNalogVeza Set IDFaktura = " & m_IDFakture.ToString & ", SustavFaktura =" & _Sustav.ToString & "  WHERE ID In " & strUvjet
                            cmd.ExecuteNonQuery()
                        End If
                    End If

                    ' Commit is reached only when every step above ran without an exception.
                    tran.Commit()
                    Odgovor = True
                Else

                    Throw New Exception("Unos nije uspio !!!")
                End If

            Catch ex As Exception
                ' tran is Nothing only if opening the connection or starting the transaction
                ' failed.
                If tran IsNot Nothing Then
                    tran.Rollback()
                End If

                bLogger.Error("NovaFaktura - SpremiFakturu", ex)
                Poruka = ex.Message
                Odgovor = False
            Finally
                ' Closed here as well as by Using, so the connection is released on both the
                ' success and failure paths.
                veza.Close()
                tran = Nothing
            End Try
        End Using

        ' These follow-up steps run only after a successful commit and do not change the saved
        ' invoice.
        If Odgovor Then
            ' When an edit moved the invoice to another partner, PopuniPartnerDuguje is called for
            ' the previous partner; nothing here calls it for m_Partner.
            If Uredi > 0 AndAlso _StariPartner <> m_Partner Then
                kGlavna.PopuniPartnerDuguje(_StariPartner)
            End If

            ' Errors from PopuniProsjecnu are swallowed, so they cannot turn a committed save into
            ' a reported failure.
            Try
                kGlavna.PopuniProsjecnu(_Sustav, m_IDFakture)
            Catch ex As Exception

            End Try


            'Obris to do
            If _JePeriodcni AndAlso _IDPeriodicnog <> 0 Then
                ' Removes the periodic to-do entry (Vrsta 1) only when exactly one row matches.
                nizDRporez = kGlavna.TablaToDo.Select("ID = " & _IDPeriodicnog.ToString & " And Vrsta = 1")
                If nizDRporez.Length = 1 Then
                    kGlavna.TablaToDo.Rows.Remove(nizDRporez(0))
                End If
            End If

            If _JeProdajaRate AndAlso _IDProdajaRate <> 0 Then
                ' Installment to-do entries use Vrsta 0 and are keyed by the sale ID.
                nizDRporez = kGlavna.TablaToDo.Select("ID = " & _IDProdajaRate.ToString & " And Vrsta = 0")
                If nizDRporez.Length = 1 Then
                    kGlavna.TablaToDo.Rows.Remove(nizDRporez(0))
                End If
            End If

        Else
            ' Only the message text is shown here; the full exception was already logged in the
            ' Catch.
            MsgBox("Opis greške :" & vbNewLine & Poruka, MsgBoxStyle.Critical, "Spremanje računa - Greška")
        End If

        Return Odgovor
    End Function


End Class
