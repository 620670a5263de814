' Cancels (stornos) invoices and formats the numbers of offers linked to an invoice for printing.
' Each query works against either the main tables or their "Malo" counterparts, chosen by the
' shared _Sustav value (0 or 1) through string replacement of table or column names.
' DajPonudeZaIspis renders offer numbers in the layout picked by the company numbering options.
' StornoFakture checks the invoice and opens one transaction. Inside it, it returns stock,
' detaches linked records, marks the invoice cancelled and can insert a negated copy, numbered by
' DajBrojRacuna on the same command, then logs the result from the in-memory invoice table.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Math

Partial Public Class Fakture : Implements IDisposable, INotifyPropertyChanged


#Region "Get i Set svojstava"

#End Region

#Region "Svojstva za Ponude"

    ''' <summary>
    ''' Builds printable text listing the non-cancelled offers referenced by the given invoice's
    ''' IDPonuda. Entries are joined with ", " or, when noviRed is set, each is followed by a line
    ''' break. UkljuciDatum adds each offer's full date after its number.
    ''' </summary>
    Public Function DajPonudeZaIspis(_id_racun As Integer, UkljuciDatum As Boolean, Optional noviRed As Boolean = False) As String

        ' Accumulates every formatted offer number; returned as is, so it stays empty when nothing
        ' matches.
        Dim c_racun As String = String.Empty
        Using vezai_konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                vezai_konekcija.Open()

                ' The subquery takes IDPonuda from the invoice row with the given ID, and storno =
                ' 0 skips cancelled offers.
                Dim mKomanda As New SQLiteCommand("Select Broj, Datum, BrojDodatno FROM Ponude WHERE storno = 0 And ID In (Select IDPonuda FROM Fakture WHERE ID = " & _id_racun.ToString & ")", vezai_konekcija)
                ' Replace runs on the whole text but only the subquery names Fakture, so the
                ' Ponude table is untouched.
                If _Sustav = 1 Then mKomanda.CommandText = mKomanda.CommandText.Replace("Fakture", "FaktureMalo")

                Dim mIzraz As String
                ' CloseConnection ties the connection's lifetime to the reader; the Using block
                ' still disposes the connection on exit.
                Dim mReader As SQLiteDataReader = mKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                While mReader.Read

                    mIzraz = String.Empty
                    ' With noviRed, entries are separated by the line break added below instead of
                    ' a comma.
                    If c_racun.Length > 0 And noviRed = False Then c_racun = c_racun & ", "

                    ' Values of NumeriranjeRacuna other than 0, 1 or 2 match no case, leaving
                    ' mIzraz empty so only the optional date and separator are added.
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0
                            ' Broj is padded to at least three digits: 7 gives "007", 1234 stays
                            ' "1234", followed by "/" and the four-digit year.
                            mIzraz = Format(mReader("Broj"), "00#") & "/" & Format(mReader("Datum"), "yyyy")
                        Case 1
                            ' Year, a dash, two-digit month, then the padded number, e.g. month 3
                            ' and Broj 7 give the year followed by "-03007".
                            mIzraz = Format(mReader("Datum"), "yyyy") & "-" & Format(mReader("Datum"), "MM") & Format(mReader("Broj"), "00#")
                        Case 2
                            ' An empty custom pattern falls back to the same layout as case 0.
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                'Serburgacija za custom numeriranje racuna
                                Dim bStr As String = bOpcijeTvrtka.NumeriranjeCustomString
                                ' The angle brackets make each token exact, so "<G>" cannot match
                                ' inside "<GG>". "%y" forces the single-character custom
                                ' specifier, giving the year without a leading zero: a year ending
                                ' in 05 prints "5".
                                bStr = bStr.Replace("<G>", Format(mReader("Datum"), "%y"))
                                bStr = bStr.Replace("<GG>", Format(mReader("Datum"), "yy"))
                                bStr = bStr.Replace("<GGG>", Format(mReader("Datum"), "yyy"))
                                bStr = bStr.Replace("<GGGG>", Format(mReader("Datum"), "yyyy"))
                                bStr = bStr.Replace("<M>", Format(mReader("Datum"), "%M"))
                                bStr = bStr.Replace("<MM>", Format(mReader("Datum"), "MM"))
                                bStr = bStr.Replace("<MMM>", Format(mReader("Datum"), "MMM"))
                                bStr = bStr.Replace("<MMMM>", Format(mReader("Datum"), "MMMM"))
                                bStr = bStr.Replace("<D>", Format(mReader("Datum"), "%d"))
                                bStr = bStr.Replace("<DD>", Format(mReader("Datum"), "dd"))
                                bStr = bStr.Replace("<DDD>", Format(mReader("Datum"), "ddd"))
                                bStr = bStr.Replace("<DDDD>", Format(mReader("Datum"), "dddd"))
                                ' "<B>" inserts Broj without padding; longer B tokens are handled
                                ' by the loop below.
                                bStr = bStr.Replace("<B>", mReader("Broj").ToString)

                                ' This loop handles tokens of two or more B's. The token "<" +
                                ' (v+1) B's + ">" is formatted with v zeros and "#", so "<BBB>"
                                ' gives "00#" and Broj 7 prints as "007". The upper bound is fixed
                                ' at loop start and covers any token that fits in the string.
                                For v = 1 To bStr.Length - 1
                                    Dim bString As String = "<"
                                    For z = 0 To v
                                        bString = bString & "B"
                                    Next
                                    bString = bString & ">"
                                    Dim bArgs As String = String.Empty
                                    For z = 0 To v - 1
                                        bArgs = bArgs & "0"
                                    Next
                                    bArgs = bArgs & "#"
                                    bStr = bStr.Replace(bString, Format(mReader("Broj"), bArgs))
                                Next

                                ' A NULL BrojDodatno makes the "<DODATNO>" token disappear instead
                                ' of printing anything.
                                If IsDBNull(mReader("BrojDodatno")) = False Then
                                    bStr = bStr.Replace("<DODATNO>", mReader("BrojDodatno").ToString)
                                Else
                                    bStr = bStr.Replace("<DODATNO>", String.Empty)
                                End If

                                mIzraz = bStr
                            Else
                                mIzraz = Format(mReader("Broj"), "00#") & "/" & Format(mReader("Datum"), "yyyy")
                            End If
                    End Select

                    ' Two spaces, then the offer date as day.month.year.
                    If UkljuciDatum Then mIzraz = mIzraz & "  " & Format(mReader("Datum"), "dd.MM.yyyy")

                    If noviRed = True Then
                        mIzraz = mIzraz & vbNewLine
                    End If

                    c_racun = c_racun & mIzraz

                End While
                mReader = Nothing

            Catch ex As Exception

            End Try

        End Using

        ' Any exception ends the read loop early, so the text built up to that point is what comes
        ' back.
        Return c_racun

    End Function

#End Region

#Region "Svojstva za Fakturu"

    ''' <summary>
    ''' Returns the next invoice number for the year of datumRacun. When fiscalization has a
    ''' business unit configured, numbering is delegated to it. Otherwise the number is read from
    ''' the database through the caller's command, so it runs inside the caller's transaction.
    ''' </summary>
    Private Function DajBrojRacuna(datumRacun As Date, dbKomanda As SQLiteCommand) As Integer

        ' -1 marks that no number could be obtained.
        Dim vBroj As Integer = -1
        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena Then
            vBroj = kFiskalizacija.DajBrojRacuna(_Sustav, datumRacun)
            Return vBroj
        End If

        Try
            Dim upit As String = String.Empty
            Select Case _Sustav
                Case 0
                    ' Numbering restarts each year: if the highest Broj in that year is 41 the
                    ' result is 42, and with no rows IFNULL turns the empty MAX into 0, giving 1.
                    upit = "Select IFNULL(MAX(Broj),0) +1 FROM Fakture WHERE strftime('%Y',Datum) = '" & datumRacun.Year.ToString & "'"
                Case 1
                    upit = "SELECT IFNULL(MAX(Broj),0) +1 FROM FaktureMalo WHERE strftime('%Y',Datum) = '" & datumRacun.Year.ToString & "'"
            End Select
            ' Overwrites the shared command's text, so the caller must set its own CommandText
            ' again afterwards. The parameters are left as they were.
            dbKomanda.CommandText = upit
            Dim l_obj As Object = dbKomanda.ExecuteScalar
            ' A NULL or missing scalar keeps -1.
            If l_obj IsNot Nothing AndAlso l_obj.Equals(DBNull.Value) = False Then vBroj = CType(l_obj, Integer)

        Catch ex As Exception

        End Try
        ' If the query throws, the exception is swallowed and -1 is returned.
        Return vBroj

    End Function


    ''' <summary>
    ''' Cancels one invoice in a single transaction and returns True on commit. The storno argument
    ''' of 0 (not the stored flag) together with _JeRate False allows stock to be returned.
    ''' KopijaUMinus also inserts a negated copy whose new ID comes back through IDFiskalizacija.
    ''' indexiArtikli gets the IDs of articles whose stock was touched appended to it.
    ''' </summary>
    Public Function StornoFakture(m_IDFakture As Integer, storno As Integer, _JeRate As Boolean, KopijaUMinus As Boolean, DatumStorno As Date, ByRef IDFiskalizacija As Integer, ByRef indexiArtikli() As Integer) As Boolean

        Dim dRet As Boolean

        Dim mTrans As SQLiteTransaction = Nothing
        ' Starting from the array's current length means new IDs are appended after whatever the
        ' caller passed in.
        Dim iUkupno As Integer = indexiArtikli.Length
        Using vezai_konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                vezai_konekcija.Open()


                Dim _SQL As String = "SELECT storno, Datum, Iznos, Rabat, Skonto, Ukupno, Porez, Sveukupno FROM Fakture WHERE ID = @IDFakture"
                ' The surrounding spaces limit the replacement to the exact table name.
                If _Sustav = 1 Then _SQL = _SQL.Replace(" Fakture ", " FaktureMalo ")

                Dim mKomanda As New SQLiteCommand(_SQL, vezai_konekcija)

                'PRIPREMA
                Dim mPar As SQLiteParameterCollection
                mPar = mKomanda.Parameters
                ' The command starts with no parameters; clearing keeps the following AddWithValue
                ' from duplicating a name.
                mPar.Clear()

                'Dohvat rezultata
                mPar.AddWithValue("@IDFakture", m_IDFakture)

                Dim _storno As Integer
                Dim mReader As SQLiteDataReader = mKomanda.ExecuteReader(CommandBehavior.SingleRow)
                Dim _godina As Integer
                Dim _isp_iznos As Decimal
                Dim _rabat As Decimal
                Dim _skonto As Decimal
                Dim _ukupno As Decimal
                Dim _porez As Decimal
                Dim _sveukupno As Decimal
                ' If no row matches, every value stays zero; the later storno UPDATE then affects
                ' no row and the method fails.
                If mReader.Read Then
                    _storno = CType(mReader("storno"), Integer)
                    _godina = CType(mReader("Datum"), Date).Year
                    ' Each stored amount is divided by 7.5345 and rounded to cents with midpoint
                    ' values away from zero: 100 becomes 13.27. These values are used only when
                    ' _ZaIzmijeniti is set.
                    _isp_iznos = Round(CType(mReader("Iznos"), Decimal) / 7.5345, 2, MidpointRounding.AwayFromZero)
                    _rabat = Round(CType(mReader("Rabat"), Decimal) / 7.5345, 2, MidpointRounding.AwayFromZero)
                    _skonto = Round(CType(mReader("Skonto"), Decimal) / 7.5345, 2, MidpointRounding.AwayFromZero)
                    _ukupno = Round(CType(mReader("Ukupno"), Decimal) / 7.5345, 2, MidpointRounding.AwayFromZero)
                    _porez = Round(CType(mReader("Porez"), Decimal) / 7.5345, 2, MidpointRounding.AwayFromZero)
                    _sveukupno = Round(CType(mReader("Sveukupno"), Decimal) / 7.5345, 2, MidpointRounding.AwayFromZero)
                End If
                mReader.Close()

                ' True only when the original invoice's year is below the cutoff year, the storno
                ' date's year is past the one before it, and kGlavna.UcitajEuroIzKune is set. It
                ' selects the converted amounts for the negated copy.
                Dim _ZaIzmijeniti As Boolean = (_godina < 2023 AndAlso DatumStorno.Year > 2022) And kGlavna.UcitajEuroIzKune

                ' This check runs before the transaction starts, so nothing needs undoing and the
                ' catch block only shows the message.
                If _storno > 0 Then Throw New Exception("Račun ne može biti više puta storniran!!!")

                'PRovjeravamo postoje li vezane Dostavnice za račun
                mKomanda.CommandText = "SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = @IDFakture"
                If _Sustav = 1 Then mKomanda.CommandText = mKomanda.CommandText.Replace("Dostavnice", "DostavniceMalo")
                Dim _EX As Object = mKomanda.ExecuteScalar
                Dim DostavnicaVezana As Boolean = False
                If _EX IsNot Nothing AndAlso _EX.Equals(DBNull.Value) = False Then
                    If CType(_EX, Integer) > 0 Then DostavnicaVezana = True
                End If
                _EX = Nothing

                ' Every write from here on is in this transaction, so any exception rolls back all
                ' of them together.
                mTrans = vezai_konekcija.BeginTransaction
                mKomanda.Transaction = mTrans

                ' Stock goes back only for an ordinary cancellation, not for installment invoices
                ' or when delivery notes are linked.
                If storno = 0 And _JeRate = False And DostavnicaVezana = False Then
                    'VRACANJE ARTIKALA U SKLADISTE***********************************************
                    'Provjeravamo jeli faktura ranije tretirala skladi?te i ako jeste vra?amo artikle na sklad

                    Dim PrijasnjaStavka As Boolean = False

                    ' Collects both direct stock items (artikal = 1) and stock components of
                    ' normatives; UNION drops duplicate IDs.
                    _SQL = "SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura = @IDFakture AND artikal = 1 UNION SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ LEFT OUTER JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura = @IDFakture AND FakturaNormativ.Artikal = 1"
                    If _Sustav = 1 Then
                        _SQL = _SQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                        _SQL = _SQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                    End If
                    mKomanda.CommandText = _SQL

                    'PRipremamo parametre
                    mPar = mKomanda.Parameters
                    mPar.Clear()

                    'Punimo parametre
                    mPar.AddWithValue("@IDFakture", m_IDFakture)

                    mReader = mKomanda.ExecuteReader
                    With mReader
                        While .Read
                            ' The ByRef array grows by one slot per returned row.
                            Array.Resize(indexiArtikli, iUkupno + 1)
                            indexiArtikli.SetValue(CType(.Item(0), Integer), iUkupno)
                            iUkupno = iUkupno + 1
                            PrijasnjaStavka = True
                        End While
                        .Close()
                    End With

                    If PrijasnjaStavka = True Then
                        ' The ID IN condition restricts the update to articles on this invoice.
                        ' For any other article, the SUM over no rows is NULL, which would turn
                        ' Kolicina into NULL.
                        _SQL = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM FakturaArtikli WHERE IDFaktura = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN (SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) "
                        If _Sustav = 1 Then _SQL = _SQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                        mKomanda.CommandText = _SQL
                        mKomanda.ExecuteNonQuery()

                        'Vra?anje obrtn materijala na stanje
                        _SQL = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM( FakturaNormativ.Kolicina * FakturaArtikli.Kolicina) FROM FakturaNormativ " &
                           " JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID " &
                           " WHERE FakturaNormativ.IDFaktura = @IDFakture AND FakturaNormativ.Artikal = 1 AND FakturaNormativ.IDArtikal =  Artikli.ID) " &
                           "where ID IN (SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ " &
                           " JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID " &
                           " WHERE FakturaNormativ.IDFaktura = @IDFakture AND FakturaNormativ.Artikal = 1)"

                        If _Sustav = 1 Then
                            _SQL = _SQL.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                            _SQL = _SQL.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                        End If
                        mKomanda.CommandText = _SQL
                        mKomanda.ExecuteNonQuery()
                    End If
                End If

                '-------------

                'Update Servisi IDFakture = -1
                _SQL = "UPDATE ServisRacuni SET IDFakture = -1 WHERE IDFakture = " & m_IDFakture.ToString
                ' For the Malo system, the column name in ServisRacuni is swapped rather than the
                ' table name.
                If _Sustav = 1 Then _SQL = _SQL.Replace("IDFakture", "IDFaktureMalo")
                mKomanda.CommandText = _SQL
                mKomanda.ExecuteNonQuery()

                ' Delivery notes are unlinked so they can be invoiced again.
                _SQL = "UPDATE Dostavnice SET IDFaktura = NULL WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then _SQL = _SQL.Replace("Dostavnice", "DostavniceMalo")
                mKomanda.CommandText = _SQL
                ' Keeps the cached delivery-note table in step with the database, but only when it
                ' currently shows the same system.
                If (mKomanda.ExecuteNonQuery() > 0) AndAlso kDostavnice.Sustav = _Sustav Then
                    Dim DtTmp() As DataRow = kDostavnice.Tablica.Select("IDFaktura = " & m_IDFakture.ToString, String.Empty)
                    If DtTmp.Length > 0 Then
                        For j = 0 To DtTmp.Length - 1
                            DtTmp(j)("IDFaktura") = DBNull.Value
                            DtTmp(j)("Racun") = DBNull.Value
                        Next
                    End If
                End If

                'Noviii servis dokumenti
                _SQL = "DELETE FROM ServisRacuni WHERE IDFakture = " & m_IDFakture.ToString
                ' Same column swap as for the update above.
                If _Sustav = 1 Then _SQL = _SQL.Replace("IDFakture", "IDFaktureMalo")
                mKomanda.CommandText = _SQL
                mKomanda.ExecuteNonQuery()

                'Update radni nalog
                mKomanda.CommandText = "UPDATE RadniNalogVeza SET IDFaktura = NULL, SustavFaktura = NULL WHERE IDFaktura = " & m_IDFakture.ToString & " AND SustavFaktura = " & _Sustav.ToString
                mKomanda.ExecuteNonQuery()

                'Stavljamo Fakturi storno
                _SQL = "UPDATE Fakture SET storno = 1 WHERE ID = " & m_IDFakture.ToString
                If _Sustav = 1 Then _SQL = _SQL.Replace("Fakture", "FaktureMalo")
                mKomanda.CommandText = _SQL

                ' Exactly one row must be marked; zero affected rows throws, rolling back
                ' everything done so far.
                If (mKomanda.ExecuteNonQuery() = 1) Then

                    ' VrstaDokumenta is 1 for the main system and 2 for Malo; installment rows for
                    ' this invoice are removed.
                    _SQL = "DELETE FROM Rate WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 1"
                    If _Sustav = 1 Then _SQL = _SQL.Replace(" AND VrstaDokumenta = 1", " AND VrstaDokumenta = 2")
                    mKomanda.CommandText = _SQL
                    mKomanda.ExecuteNonQuery()

                    'Cisticenje periodicnih
                    _SQL = "DELETE FROM PeriodicniIzvrseno WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 1"
                    If _Sustav = 1 Then _SQL = _SQL.Replace(" AND VrstaDokumenta = 1", " AND VrstaDokumenta = 2")
                    mKomanda.CommandText = _SQL
                    mKomanda.ExecuteNonQuery()

                    If KopijaUMinus Then
                        'Ovisno o opcijama za fakture

                        mKomanda.Parameters.Clear()

                        'Punimo parametre
                        With mKomanda.Parameters
                            .AddWithValue("@Datum", DatumStorno)
                        End With

                        ' The copy is numbered in the year of the storno date, not of the original
                        ' invoice.
                        Dim vBroj As Integer = DajBrojRacuna(CType(mKomanda.Parameters("@Datum").Value, Date), mKomanda)

                        _SQL = "INSERT INTO Fakture (Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno, Odgoda, IDPonuda, BrojDodatno, Komentar, IDNacPlac, DatumOtpreme, Izradio, Model, PozivBroj, Skonto, IDOperater, StornoREF, storno, Prolazna) "
                        ' The converted path uses the rounded values read at the start instead of
                        ' the stored columns.
                        If _ZaIzmijeniti Then

                            mKomanda.Parameters.AddWithValue("@Iznos", _isp_iznos)
                            mKomanda.Parameters.AddWithValue("@Rabat", _rabat)
                            mKomanda.Parameters.AddWithValue("@Skonto", _skonto)
                            mKomanda.Parameters.AddWithValue("@Ukupno", _ukupno)
                            mKomanda.Parameters.AddWithValue("@Porez", _porez)
                            mKomanda.Parameters.AddWithValue("@Sveukupno", _sveukupno)

                            ' Copies the original row with every amount negated. StornoREF gets
                            ' the original ID, storno is set to 1, and IDPonuda and DatumOtpreme
                            ' are cleared. The trailing last_insert_rowid() returns the new row's
                            ' ID as the scalar.
                            _SQL = _SQL & vbNewLine & "SELECT " & vBroj.ToString & ", @Datum,  Partner, -1 * @Iznos, -1 * @Rabat, -1 * @Ukupno, -1 * @Porez, -1 * @Sveukupno, storno, Odgoda, NULL, BrojDodatno, Komentar, IDNacPlac, null, Izradio, Model, PozivBroj, -1 * @Skonto, IDOperater, ID,1, Prolazna FROM Fakture WHERE ID = " & m_IDFakture.ToString & vbNewLine & ";SELECT last_insert_rowid()"
                        Else
                            _SQL = _SQL & vbNewLine & "SELECT " & vBroj.ToString & ", @Datum,  Partner, -1 * Iznos, -1 * Rabat, -1 * Ukupno, -1 * Porez, -1 * Sveukupno, storno, Odgoda, NULL, BrojDodatno, Komentar, IDNacPlac, null, Izradio, Model, PozivBroj, -1 * Skonto, IDOperater, ID,1, Prolazna FROM Fakture WHERE ID = " & m_IDFakture.ToString & vbNewLine & ";SELECT last_insert_rowid()"

                        End If
                        mKomanda.CommandText = _SQL
                        ' Converts both the INSERT target and the source table name for the Malo
                        ' system.
                        If _Sustav = 1 Then mKomanda.CommandText = mKomanda.CommandText.Replace("Fakture", "FaktureMalo")
                        Dim ins_id As Object = mKomanda.ExecuteScalar
                        ' The new invoice's ID is handed back to the caller and used as IDFaktura
                        ' for all copied detail rows.
                        IDFiskalizacija = CInt(ins_id)
                        If ins_id IsNot Nothing AndAlso ins_id.Equals(DBNull.Value) = False Then
                            'Dodavanje artikala KOPIJA U MINUS

                            _SQL = "INSERT INTO FakturaArtikli (IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto) "
                            If _ZaIzmijeniti Then
                                ' Prices keep their sign, converted when required, while quantity,
                                ' discount, tax and total are negated. Kolicina 3 and Ukupno
                                ' 75.345 become -3 and -10.00 on the converted path.
                                _SQL = _SQL &
                                vbNewLine &
                                "SELECT IDArtikal, " & IDFiskalizacija.ToString & ", Sifra, Naziv, Mjera, TBP, PorezStopa, " &
                                "round((CijenaNabava/7.5345),2), " &
                                "round((NabCijena/7.5345),2), " &
                                "round((Cijena/7.5345),2), " &
                                "-1 * round((Rabat/7.5345),2), RabatPosto, -1 * round((PorezIznos/7.5345),2), -1 * Kolicina, -1 * round((Ukupno/7.5345),2), rbr, artikal, DodatniTekst, -1 * round((Skonto/7.5345),2), SkontoPosto " &
                                "FROM FakturaArtikli where IDFaktura = " & m_IDFakture
                            Else
                                _SQL = _SQL &
                                vbNewLine &
                                "SELECT IDArtikal, " & IDFiskalizacija.ToString & ", Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, -1 * Rabat, RabatPosto, -1 * PorezIznos, -1 * Kolicina, -1 * Ukupno, rbr, artikal, DodatniTekst, -1 * Skonto, SkontoPosto " &
                                "FROM FakturaArtikli where IDFaktura = " & m_IDFakture
                            End If
                            mKomanda.CommandText = _SQL

                            ' Runs after the text is set, so the Malo table name applies to both
                            ' the INSERT target and the source.
                            If _Sustav = 1 Then mKomanda.CommandText = mKomanda.CommandText.Replace("FakturaArtikli", "FakturaArtikliMalo")

                            mKomanda.ExecuteNonQuery()

                            'Ubacujemo Prolazne artikle
                            _SQL = "INSERT INTO FakturaArtikliProlazni (IDFaktura, Naziv, Mjera, TBP, PorezStopa, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, DodatniTekst, Skonto, SkontoPosto) "
                            If _ZaIzmijeniti Then

                                _SQL = _SQL &
                                "SELECT  " & IDFiskalizacija.ToString & ", Naziv, Mjera, TBP, PorezStopa, " &
                                "round((NabCijena/7.5345),2), " &
                                "round((Cijena/7.5345),2), " &
                                "-1 * round((Rabat/7.5345),2), -1 * RabatPosto, -1 * round((PorezIznos/7.5345),2), -1 * Kolicina, -1 * round((Ukupno/7.5345),2), rbr, DodatniTekst, -1 * round((Skonto/7.5345),2), SkontoPosto " &
                                "FROM FakturaArtikliProlazni where IDFaktura = " & m_IDFakture
                            Else
                                _SQL = _SQL &
                                "SELECT  " & IDFiskalizacija.ToString & ", Naziv, Mjera, TBP, PorezStopa, NabCijena, Cijena, -1 *Rabat, -1 *RabatPosto, -1 *PorezIznos, -1 *Kolicina, -1 *Ukupno, rbr, DodatniTekst, -1 *Skonto, SkontoPosto " &
                                "FROM FakturaArtikliProlazni where IDFaktura = " & m_IDFakture
                            End If
                            mKomanda.CommandText = _SQL

                            ' Malo counterpart for the prolazni table, applied to both target and
                            ' source.
                            If _Sustav = 1 Then mKomanda.CommandText = mKomanda.CommandText.Replace("FakturaArtikliProlazni", "FakturaArtikliMaloProlazni")

                            mKomanda.ExecuteNonQuery()

                            ' Tax rates are kept and base and amount negated: a base of 200
                            ' becomes -26.54 on the converted path.
                            _SQL = "INSERT INTO FakturePorezi (IDFaktura, IDPorez, Stopa, Osnovica, Iznos) "
                            If _ZaIzmijeniti Then
                                _SQL = _SQL &
                                "SELECT " & IDFiskalizacija.ToString & ", IDPorez, Stopa, " &
                                "-1 * round((Osnovica/7.5345),2), " &
                                "-1 * round((Iznos/7.5345),2) " &
                                "FROM FakturePorezi WHERE IDFaktura = " & m_IDFakture.ToString
                            Else
                                _SQL = _SQL &
                                "SELECT " & IDFiskalizacija.ToString & ", IDPorez, Stopa, -1 * Osnovica, -1 * Iznos FROM FakturePorezi WHERE IDFaktura = " & m_IDFakture.ToString
                            End If
                            mKomanda.CommandText = _SQL

                            If _Sustav = 1 Then mKomanda.CommandText = mKomanda.CommandText.Replace("FakturePorezi", "FaktureMaloPorezi")

                            mKomanda.ExecuteNonQuery()

                            'FINISH********Dodavanje artikala KOPIJA U MINUS

                        Else
                            ' No new ID means the copy failed; the throw rolls back the
                            ' cancellation too.
                            Throw New Exception("Fiskalno storniranje nije uspjelo !!!")
                        End If

                    End If

                    ' Result is set just before commit; if Commit throws, the catch resets it to
                    ' False.
                    dRet = True
                    mTrans.Commit()

                Else
                    Throw New Exception("Storniranje fakture nije uspjelo !!!")

                End If

            Catch ex As Exception
                dRet = False
                ' The transaction is Nothing when the failure happened before BeginTransaction,
                ' e.g. on an already cancelled invoice.
                If mTrans IsNot Nothing Then mTrans.Rollback()
                ' The error is shown to the user here instead of propagating.
                MsgBox(ex.Message)

            Finally
                vezai_konekcija.Close()

            End Try

        End Using

        ' Logging runs only after a committed storno and outside the connection.
        If dRet AndAlso bLog IsNot Nothing Then
            Try

                ' Looks up the invoice in the in-memory table; if no row is found, the indexing
                ' throws and the empty catch skips logging without changing the result.
                Dim _dor As DataRow = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim _XML As String = bLog.SerijalizirajXML(_dor)
                ' Entry code 81 with the invoice number and partner name as the description, plus
                ' the serialized row.
                bLog.Upis(81, _dor("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(_dor("Partner"))), _XML, CInt(_dor("ID")), _Sustav)

            Catch ex As Exception

            End Try

        End If

        Return dRet

    End Function


#End Region


End Class
