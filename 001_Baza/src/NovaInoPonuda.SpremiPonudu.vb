' Saves one offer with its header, item lines, extra item texts, extra item data and file
' attachments inside a single SQLite transaction, and returns whether the save succeeded.
' SpremiPonudu decides between insert and update from Uredi. It writes the header first to get the
' offer ID, then uses that ID for every child table, so the order of steps matters. Any exception
' rolls everything back, logs it and shows a message box. Only after a commit does it check the
' exchange rate and remove finished entries from kGlavna.TablaToDo.
Option Compare Text

Imports System.IO
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Baza.ModulPoruka

Partial Public Class NovaInoPonuda
    Implements IDisposable, INotifyPropertyChanged

#Region "Local Variables"
    ''' <summary>
    ''' Header totals, bound to the Iznos, Rabat, Ukupno, Porez and Sveukupno columns of Ponude on
    ''' both insert and update.
    ''' </summary>
    Private m_Iznos As Decimal
    Private m_Rabat As Decimal
    Private m_Ukupno As Decimal
    Private m_Porez As Decimal
    Private m_SveUkupno As Decimal
    ''' <summary>
    ''' A rate sale is entered through UnesiProdajuNaRate only when this is set and the offer is not
    ''' being edited.
    ''' </summary>
    Private _UnosProdajeRate As NovaProdajaRate
    Private _JeProdajaRate As Boolean
    ''' <summary>
    ''' _RataBroj and _IDProdajaRate together pick the single Rate row that gets this offer's ID
    ''' after the header is saved.
    ''' </summary>
    Private _RataBroj As Integer
    Private _IDProdajaRate As Integer
    ''' <summary>
    ''' When _JePeriodcni is set and _IDPeriodicnog is nonzero, the save writes a PeriodicniIzvrseno
    ''' row and then removes the matching to-do entry.
    ''' </summary>
    Private _IDPeriodicnog As Integer
    Public _JePeriodcni As Boolean
    ''' <summary>
    ''' Written to the header's Skonto column. The per-line discount comes from each row's Popust
    ''' column instead.
    ''' </summary>
    Private _Popust As Decimal
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns True only after the transaction commits. On any failure the database is left as it
    ''' was before the call, and a message box is shown, except when the licence check fails, which
    ''' returns False silently.
    ''' </summary>
    Public Function SpremiPonudu() As Boolean

        Dim _Rezultat As Object
        Dim _RowsAffected As Integer

        Dim _Uspjesno As Boolean = False
        Dim _OpisGreske As String = String.Empty
        ' Option Compare Text makes these licence comparisons case-insensitive, so "demo" passes
        ' as well as "DEMO".
        If Not (kGlavna.Licenca = "UNLIMITED" Or kGlavna.Licenca = "DEMO") Then Return _Uspjesno

        Using _Konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim Transakcija As SQLiteTransaction = Nothing
            Dim Prvi As Boolean
            Try

                Dim _Upit As String = String.Empty
                Dim _Red As DataRow
                Dim SviPrivitci() As DataRow = Nothing

                _Konekcija.Open()
                Transakcija = _Konekcija.BeginTransaction
                Dim _Komanda As New SQLiteCommand(String.Empty, _Konekcija)
                ' If the base currency has changed since the items were priced, the item currency
                ' is reset and the row-changed handler is run directly, with Nothing for both
                ' arguments. This happens before the header amounts are bound below.
                If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                    _IDValuteZaArtikle = kGlavna.IDOsnovneValute
                    PostelajIDValuteZaArtikle()
                    m_TablaArtikli_RowChanged(Nothing, Nothing)
                End If
                ' Not applies to the comparison, so this reads as Uredi <> 1. A rate sale is
                ' therefore never re-entered when an existing offer is edited.
                If Not Uredi = 1 And _JeProdajaRate Then
                    If _UnosProdajeRate IsNot Nothing Then
                        If UnesiProdajuNaRate(_Komanda) Then
                            _JeProdajaRate = True
                        Else
                            Throw New Exception("Unos prodaje na rate nije uspio !!!")
                        End If
                    End If
                End If
                ' Uredi = 0 means a new offer. Any other value updates the row identified by
                ' m_IDPonude, and only the value 1 also triggers the child-row deletions further
                ' down.
                If Uredi = 0 Then
                    _Komanda.CommandText = "INSERT INTO Ponude ( Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno, Odgoda, BrojDodatno, Komentar, IspisJezik, IDValuta, Jedinica, Tecaj, Izradio, Model, PozivBroj, Skonto) VALUES ( @Broj, @Datum, @Partner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno,  0, @Odgoda, @BrojDodatno, @Komentar, @IspisJezik, @IDValuta, @Jedinica, @Tecaj, @Izradio, @Model, @PozivBroj, @Skonto);SELECT last_insert_rowid()"
                Else
                    _Komanda.CommandText = "UPDATE Ponude SET Broj = @Broj, Datum = @Datum, Partner = @Partner, Iznos = @Iznos, Rabat = @Rabat, Ukupno = @Ukupno, Porez = @Porez, Sveukupno = @Sveukupno, storno = 0, Odgoda = @Odgoda, BrojDodatno=@BrojDodatno, Komentar = @Komentar, IspisJezik=@IspisJezik, IDValuta=@IDValuta, Jedinica=@Jedinica, Tecaj =@Tecaj, Izradio=@Izradio, Model=@Model, PozivBroj =@PozivBroj, Skonto=@Skonto WHERE ID = @ID"
                End If

                ' The transaction is attached after CommandText is set but before the first
                ' execution. Every later statement reuses this one command, so they all run inside
                ' the same transaction.
                _Komanda.Transaction = Transakcija

                With _Komanda.Parameters
                    .Clear()
                    If Uredi > 0 Then
                        ''''popravak davanje upita ID-a
                        .AddWithValue("@ID", m_IDPonude)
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
                    .AddWithValue("@BrojDodatno", _BrojDodatno)
                    ' An empty comment is stored as NULL rather than an empty string. Izradio,
                    ' Model and PozivBroj below follow the same rule.
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If
                    .AddWithValue("@IspisJezik", _IspisJezik)
                    .AddWithValue("@IDValuta", _IDValuta)
                    .AddWithValue("@Jedinica", _TecajJedinica)
                    .AddWithValue("@Tecaj", _Tecaj)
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

                End With

                ' For an insert, the appended SELECT last_insert_rowid() makes ExecuteScalar
                ' return the new ID in the same round trip. That ID becomes m_IDPonude, which keys
                ' every child row written afterwards.
                If Uredi = 0 Then
                    _Rezultat = _Komanda.ExecuteScalar
                    If _Rezultat IsNot Nothing AndAlso _Rezultat IsNot DBNull.Value Then
                        m_IDPonude = CInt(_Rezultat)
                        _RowsAffected = 1
                    Else
                        Throw New Exception("Unos ponude nije uspio !!!")
                    End If
                Else
                    ' An update whose ID matches no row affects 0 rows. That falls through to the
                    ' exception at the end of the block, and the whole save is rolled back.
                    _RowsAffected = _Komanda.ExecuteNonQuery()
                End If

                If _RowsAffected = 1 Then

                    If _JePeriodcni AndAlso _IDPeriodicnog <> 0 Then

                        _Komanda.CommandText = "INSERT INTO PeriodicniIzvrseno (IDPeriodicni, IDDokument, VrstaDokumenta, Datum) VALUES (@IDPeriodicni, @IDDokument, @VrstaDokumenta, @Datum)"

                        With _Komanda.Parameters
                            .Clear()
                            .AddWithValue("@IDPeriodicni", _IDPeriodicnog)
                            .AddWithValue("@IDDokument", m_IDPonude)
                            ' The document kind value 0 is written here and again in the Rate
                            ' update below.
                            .AddWithValue("@VrstaDokumenta", 0)
                            .AddWithValue("@Datum", Now())

                        End With

                        _Komanda.ExecuteNonQuery()

                    End If

                    If _JeProdajaRate Then

                        ' This marks the instalment as done by this offer. It runs for both new
                        ' and edited offers whenever _JeProdajaRate is set.
                        _Komanda.CommandText = "UPDATE Rate SET IDDokument=@ID, VrstaDokumenta = @VrstaDokumenta, DatumIzvrsen = @Datum WHERE IDProdajaRate=@IDProdajaRate AND Rata=@Rata"

                        With _Komanda.Parameters
                            .Clear()
                            .AddWithValue("@ID", m_IDPonude)
                            .AddWithValue("@VrstaDokumenta", 0)
                            .AddWithValue("@Datum", Now())
                            .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                            .AddWithValue("@Rata", _RataBroj)
                        End With

                        _Komanda.ExecuteNonQuery()

                    End If

                    ' When editing, all existing item lines and their extra-text rows are deleted,
                    ' and the whole table is then reinserted. Line IDs therefore change on every
                    ' save.
                    If Uredi = 1 Then
                        _Komanda.CommandText = "DELETE FROM PonudaArtikli WHERE IDPonuda = " & m_IDPonude.ToString
                        _Komanda.ExecuteNonQuery()
                        _Komanda.CommandText = "DELETE FROM PonudaArtikliIno WHERE IDPonuda = " & m_IDPonude.ToString
                        _Komanda.ExecuteNonQuery()
                    End If
                    ' The full parameter set is declared once and only its values change per row.
                    ' @IDPonuda, @NazivOsnovni and @DodatniTekstOsnovni are not in the item
                    ' insert, but they are kept here so the PonudaArtikliIno insert can reuse them
                    ' without rebinding.
                    With _Komanda.Parameters
                        .Clear()
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@IDPonuda", DbType.Int32)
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

                    _Upit = "INSERT INTO PonudaArtikli (IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto) VALUES (@IDArtikal, @IDPonuda, @Sifra, @Naziv, @Mjera, @TBP, @PorezStopa, @CijenaNabava, @NabCijena, @Cijena, @Rabat, @RabatPosto, @PorezIznos, @Kolicina, @Ukupno, @rbr, @artikal, @DodatniTekst, @Skonto, @SkontoPosto);SELECT last_insert_rowid()"

                    For i As Integer = 0 To m_Tablica.Rows.Count - 1

                        ' CommandText is reset on every pass because the extra-text insert in the
                        ' previous iteration replaced it.
                        _Komanda.CommandText = _Upit
                        _Red = m_Tablica.Rows(i)

                        With _Komanda.Parameters
                            .Item("@IDArtikal").Value = _Red("IDArtikal")
                            .Item("@IDPonuda").Value = m_IDPonude
                            .Item("@Sifra").Value = _Red("Sifra")
                            .Item("@Naziv").Value = _Red("Naziv")
                            .Item("@Mjera").Value = _Red("Mjera")
                            .Item("@TBP").Value = _Red("TBP")
                            .Item("@PorezStopa").Value = _Red("PorezStopa")
                            .Item("@CijenaNabava").Value = _Red("CijenaNabava")
                            .Item("@NabCijena").Value = _Red("NabCijena")
                            .Item("@Cijena").Value = _Red("Cijena")
                            .Item("@Rabat").Value = _Red("Rabat")
                            .Item("@RabatPosto").Value = _Red("RabatPosto")
                            .Item("@PorezIznos").Value = _Red("PorezIznos")
                            .Item("@Kolicina").Value = _Red("Kolicina")
                            .Item("@Ukupno").Value = _Red("Ukupno")
                            .Item("@rbr").Value = _Red("rbr")
                            .Item("@artikal").Value = _Red("artikal")
                            .Item("@DodatniTekst").Value = _Red("DodatniTekst")
                            .Item("@NazivOsnovni").Value = _Red("NazivOsnovni")
                            .Item("@DodatniTekstOsnovni").Value = _Red("DodatniTekstOsnovni")
                            ' The row's Popust and PopustPosto columns are stored in the Skonto
                            ' and SkontoPosto columns.
                            .Item("@Skonto").Value = _Red("Popust")
                            .Item("@SkontoPosto").Value = _Red("PopustPosto")
                        End With

                        _Rezultat = _Komanda.ExecuteScalar()

                        If _Rezultat IsNot Nothing AndAlso _Rezultat IsNot DBNull.Value Then
                            ' The new line ID is written back into the in-memory row.
                            ' SpremiArtikalDodatno below receives m_Tablica together with the "ID"
                            ' column name.
                            _Red("ID") = CInt(_Rezultat)
                            ' Or evaluates both sides. An extra-text row is written when either
                            ' text is non-empty; for example, an empty NazivOsnovni with a
                            ' non-empty DodatniTekstOsnovni still inserts a row.
                            If _Red("NazivOsnovni").ToString.Length > 0 Or _Red("DodatniTekstOsnovni").ToString.Length > 0 Then
                                _Komanda.CommandText = "INSERT INTO PonudaArtikliIno (IDPonuda, IDPonudaArtikal, Naziv, DodatniTekst) VALUES (@IDPonuda, " + _Rezultat.ToString + ", @NazivOsnovni, @DodatniTekstOsnovni)"
                                _Komanda.ExecuteNonQuery()
                            End If
                        Else
                            Throw New Exception("Unos normativa u račun nije uspio !!!")
                        End If
                    Next

                    kGlavna.SpremiArtikalDodatno(_Komanda, "PonudaArtikliDodatno", m_Tablica, "ID")

                    ' On edit, stored attachments whose IDs are no longer in _TablicaDatoteke are
                    ' deleted. Rows without an ID are new files and are handled after this block.
                    If Uredi = 1 Then

                        If _TablicaDatoteke.Rows.Count = 0 Then

                            _Komanda.CommandText = "DELETE FROM PonudePrivitci WHERE IDPonuda = " + m_IDPonude.ToString
                            _Komanda.ExecuteNonQuery()

                        Else

                            SviPrivitci = _TablicaDatoteke.Select("ID IS NOT NULL")

                            If SviPrivitci.Length = 0 Then

                                _Komanda.CommandText = "DELETE FROM PonudePrivitci WHERE IDPonuda = " + m_IDPonude.ToString
                                _Komanda.ExecuteNonQuery()

                            Else

                                ' Prvi starts as False because it has no initializer, so the first
                                ' ID goes in without a comma. For example, kept IDs 4 and 7 give
                                ' "(4,7)", which deletes every other attachment of this offer.
                                Dim _Uvjet As String = "("

                                For j As Integer = 0 To SviPrivitci.Length - 1

                                    If Prvi Then
                                        _Uvjet += "," + SviPrivitci(j)("ID").ToString
                                    Else
                                        _Uvjet += SviPrivitci(j)("ID").ToString
                                        Prvi = True
                                    End If

                                Next

                                _Uvjet += ")"
                                _Komanda.CommandText = "DELETE FROM PonudePrivitci WHERE IDPonuda = " + m_IDPonude.ToString + " AND ID NOT IN " + _Uvjet
                                _Komanda.ExecuteNonQuery()

                            End If

                        End If

                    End If

                    ' Runs for both insert and edit. Only rows without an ID are new files that
                    ' still need to be stored.
                    SviPrivitci = _TablicaDatoteke.Select("ID IS NULL")

                    If SviPrivitci.Length > 0 Then

                        With _Komanda.Parameters
                            .Clear()
                            ' The parameter is named @IDFaktura, but it fills the IDPonuda column.
                            .AddWithValue("@IDFaktura", m_IDPonude)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)
                        End With

                        _Komanda.CommandText = "INSERT INTO PonudePrivitci(IDPonuda,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"

                        For j As Integer = 0 To SviPrivitci.Length - 1

                            ' A path that no longer exists on disk is skipped without an error, so
                            ' that attachment is simply not saved.
                            If File.Exists(SviPrivitci(j)("FilePath").ToString) Then

                                Dim FileToConvert As FileStream = Nothing
                                Dim rawData As Byte() = Nothing
                                Dim _Base64Privitak As String = String.Empty

                                Try

                                    FileToConvert = New FileStream(SviPrivitci(j)("FilePath").ToString, FileMode.Open, FileAccess.Read)
                                    ' The file length is converted with CInt, so a file over 2 GB
                                    ' overflows here. The exception is passed on below and the
                                    ' save rolls back.
                                    rawData = New Byte(CInt(FileToConvert.Length) - 1) {}
                                    Dim br As Long = FileToConvert.Read(rawData, 0, CInt(FileToConvert.Length))
                                    FileToConvert.Close()

                                    ' The file bytes are stored as Base64 text in the File column,
                                    ' not as a binary blob.
                                    _Base64Privitak = Convert.ToBase64String(rawData, 0, rawData.Length)

                                    With _Komanda.Parameters
                                        .Item("@FileName").Value = SviPrivitci(j)("FileName").ToString
                                        .Item("@File").Value = _Base64Privitak
                                    End With

                                    _Komanda.ExecuteNonQuery()

                                Catch ex As Exception
                                    ' Rethrows so the outer handler rolls back the whole offer; a
                                    ' single unreadable attachment cancels the save. The Finally
                                    ' block closes the stream even when the read fails.
                                    Throw
                                Finally
                                    If FileToConvert IsNot Nothing Then FileToConvert.Close()
                                End Try

                            End If

                        Next

                    End If

                    ' Commit happens only after the header, lines, extra data and attachments have
                    ' all been written.
                    Transakcija.Commit()
                    _Uspjesno = True

                Else
                    Throw New Exception("Unos nije uspio !!!")
                End If
            Catch ex As Exception
                ' Transakcija is still Nothing if opening the connection or starting the
                ' transaction failed, so there is nothing to roll back.
                If Transakcija IsNot Nothing Then
                    Transakcija.Rollback()
                End If
                bLogger.Error("NovaInoPonuda - SpremiPonudu", ex)
                _OpisGreske = ex.Message
                _Uspjesno = False
            Finally
                _Konekcija.Close()
                Transakcija = Nothing
            End Try
        End Using

        ' These steps run only after a successful commit, and outside the transaction. The licence
        ' check returns before reaching this point.
        If _Uspjesno Then
            kGlavna.provjeriTecaj(_Datum, _IDValuta, _TecajJedinica, _Tecaj)
            If _JePeriodcni AndAlso _IDPeriodicnog <> 0 Then
                ' Vrsta = 1 selects the periodic entry and Vrsta = 0 selects the rate entry. An
                ' entry is removed only when exactly one row matches.
                Dim ToDo() = kGlavna.TablaToDo.Select("ID = " + _IDPeriodicnog.ToString + " AND Vrsta = 1")
                If ToDo.Length = 1 Then kGlavna.TablaToDo.Rows.Remove(ToDo(0))
            End If
            If _JeProdajaRate AndAlso _IDProdajaRate <> 0 Then
                Dim ToDo() = kGlavna.TablaToDo.Select("ID = " + _IDProdajaRate.ToString + " AND Vrsta = 0")
                If ToDo.Length = 1 Then kGlavna.TablaToDo.Rows.Remove(ToDo(0))
            End If
        Else
            MsgBox("Opis greške :" & vbCrLf & _OpisGreske, MsgBoxStyle.Critical, "Spremanje ponude - Greška")
        End If

        Return _Uspjesno

    End Function

#End Region

End Class
