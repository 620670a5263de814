' Withdraws an invoice's cancellation, deletes an invoice with its dependent records, and rebuilds
' the displayed invoice numbers. When _Sustav is 1, every statement is aimed at the retail tables:
' names gain "Malo" or a document kind changes from 1 to 2. Each database method opens its own
' connection and runs a read-only check first. It then makes all its changes in one transaction,
' which is committed only when the final statement on the invoice header affects exactly one row.
' Any exception rolls the transaction back, shows a MsgBox and returns False. The in-memory tables
' of kGlavna, kDostavnice and kPonude are kept in step with the database, and setting Numeriranje
' rewrites the Broj column of Tablica.
Imports System.Data.SQLite

Partial Public Class Fakture
    Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Returns True only after the header update commits. Stock changes only when storno is 0,
    ''' _JeRate is False and no delivery note points at the invoice.
    ''' </summary>
    Public Function PonistiStornoFakture(ByVal m_IDFakture As Integer, ByVal storno As Integer, ByVal _JeRate As Boolean) As Boolean
        Dim postoji As Boolean
        Dim Uspjeh As Boolean
        Dim cTransaction As SQLiteTransaction = Nothing

        Using cm_Konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' kGlavna.Popunjavam stays True for the whole operation and is reset in Finally
                ' whatever the outcome.
                kGlavna.Popunjavam = True
                ' Accepting pending edits first means the RejectChanges in Catch undoes only the
                ' quantity edits made by this call.
                kGlavna.TablaArtikli.AcceptChanges()

                cm_Konekcija.Open()

                Dim cm_Komanda As New SQLiteCommand("SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = @IDFakture", cm_Konekcija)
                ' _Sustav 1 counts links in the retail delivery-note table instead.
                If _Sustav = 1 Then
                    cm_Komanda.CommandText = "SELECT COUNT(*) FROM DostavniceMalo WHERE IDFaktura = @IDFakture"
                End If
                With cm_Komanda.Parameters
                    .Clear()
                    .AddWithValue("@IDFakture", m_IDFakture)
                End With
                Dim ret As Object = cm_Komanda.ExecuteScalar
                ' postoji stays False when the count is zero, Nothing or DBNull.
                If ret IsNot Nothing AndAlso Not ret.Equals(DBNull.Value) AndAlso CInt(ret) > 0 Then postoji = True

                ret = Nothing
                ' The transaction starts after the read-only count, and every later statement
                ' reuses this one command, so attaching it once covers them all.
                cTransaction = cm_Konekcija.BeginTransaction()
                cm_Komanda.Transaction = cTransaction

                If storno = 0 And Not _JeRate And Not postoji Then
                    'Ako je dodavanje onda vratiti proslo stanje
                    Dim mArtikli As New DataTable
                    With mArtikli.Columns
                        .Add("ID_Artikla", GetType(System.Int32))
                        .Add("Kolicina", GetType(Decimal))
                    End With

                    If _Sustav = 1 Then
                        cm_Komanda.CommandText = "SELECT IDArtikal, Kolicina FROM FakturaArtikliMalo WHERE IDFaktura = @IDFakture AND artikal = 1"
                    Else
                        cm_Komanda.CommandText = "SELECT IDArtikal, Kolicina FROM FakturaArtikli WHERE IDFaktura = @IDFakture AND artikal = 1"
                    End If

                    Dim mRowArtikli As DataRow
                    ' Each reader is closed before the command runs again, since the command is
                    ' reused for the next query.
                    Dim readerArtikli As SQLiteDataReader = cm_Komanda.ExecuteReader()
                    Do While readerArtikli.Read()
                        mRowArtikli = mArtikli.NewRow
                        For i As Integer = 0 To readerArtikli.FieldCount - 1
                            mRowArtikli(i) = readerArtikli(i)
                        Next
                        mArtikli.Rows.Add(mRowArtikli)
                    Loop
                    readerArtikli.Close() : readerArtikli = Nothing

                    If _Sustav = 1 Then
                        ' A component's amount is its normative quantity times the line quantity;
                        ' for example, 0.5 per unit on a line of 4 gives 2.
                        cm_Komanda.CommandText = "SELECT FakturaMaloNormativ.IDArtikal, FakturaMaloNormativ.Kolicina * FakturaArtikliMalo.Kolicina FROM FakturaMaloNormativ LEFT OUTER JOIN FakturaArtikliMalo ON FakturaMaloNormativ.IDFakturaArtikli = FakturaArtikliMalo.ID WHERE FakturaMaloNormativ.IDFaktura = @IDFakture AND FakturaMaloNormativ.Artikal = 1"
                    Else
                        cm_Komanda.CommandText = "SELECT FakturaNormativ.IDArtikal, FakturaNormativ.Kolicina * FakturaArtikli.Kolicina FROM FakturaNormativ LEFT OUTER JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID WHERE FakturaNormativ.IDFaktura = @IDFakture AND FakturaNormativ.Artikal = 1"
                    End If

                    readerArtikli = cm_Komanda.ExecuteReader()
                    Do While readerArtikli.Read()
                        mRowArtikli = mArtikli.NewRow
                        For i As Integer = 0 To readerArtikli.FieldCount - 1
                            mRowArtikli(i) = readerArtikli(i)
                        Next
                        mArtikli.Rows.Add(mRowArtikli)
                    Loop
                    readerArtikli.Close() : readerArtikli = Nothing

                    'Vratiti artikle u prijašnje stanje
                    If mArtikli.Rows.Count > 0 Then
                        ' Each gathered pair is subtracted on its own, so an article that appears
                        ' both as a line and as a component is reduced twice.
                        cm_Komanda.CommandText = "UPDATE Artikli SET kolicina = kolicina - @kolicina WHERE ID = @IDArtikla"
                        With cm_Komanda.Parameters
                            .Clear()
                            .Add(New SQLiteParameter("@IDArtikla", DbType.Int32))
                            .Add(New SQLiteParameter("@kolicina", DbType.Decimal))
                        End With
                        For i As Integer = 0 To mArtikli.Rows.Count - 1
                            cm_Komanda.Parameters(0).Value = mArtikli.Rows(i)(0)
                            cm_Komanda.Parameters(1).Value = mArtikli.Rows(i)(1)
                            ' The cached TablaArtikli row is adjusted only when exactly one
                            ' database row changed, by the same amount; for example, stock 10 with
                            ' a pair of 3 gives 7 in both places.
                            If cm_Komanda.ExecuteNonQuery = 1 Then
                                Dim mRowsArtikala As DataRow() = kGlavna.TablaArtikli.Select("ID = " & mArtikli.Rows(i)(0).ToString, String.Empty)
                                If mRowsArtikala.Length = 1 Then
                                    mRowsArtikala(0)("Kolicina") = CDec(mRowsArtikala(0)("Kolicina")) - CDec(mArtikli.Rows(i)(1))
                                End If
                            End If
                        Next
                    End If
                End If

                'Staviti da je storno ponisten
                Dim m_Komanda As String = "UPDATE Fakture SET storno = 0 WHERE ID = " & m_IDFakture.ToString
                ' The invoice ID is concatenated into the text, and Replace switches the single
                ' table name to FaktureMalo.
                If _Sustav = 1 Then m_Komanda = m_Komanda.Replace("Fakture", "FaktureMalo")
                cm_Komanda.CommandText = m_Komanda
                ' Anything other than one affected row throws into Catch, which also rolls back
                ' the stock updates made above.
                If cm_Komanda.ExecuteNonQuery = 1 Then
                    Uspjeh = True
                    cTransaction.Commit()
                    ' Makes the in-memory quantity edits the new baseline only after the commit
                    ' has succeeded.
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Storniranje fakture nije uspijelo !!!")
                End If
            Catch ex As Exception
                Uspjeh = False
                ' cTransaction is still Nothing if the failure came before BeginTransaction, for
                ' example in Open or the count query.
                If cTransaction IsNot Nothing Then cTransaction.Rollback()
                ' Restores TablaArtikli to the state accepted at the start.
                kGlavna.TablaArtikli.RejectChanges()
                MsgBox(ex.Message)
            Finally
                cm_Konekcija.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using


        Return Uspjeh
    End Function

    ''' <summary>
    ''' Returns False without any message when the invoice is fiscalized. Article IDs whose stock is
    ''' restored are appended to indexiArtikli after its existing entries, and kGlavna.TablaArtikli
    ''' itself is not changed here.
    ''' </summary>
    Public Function BrisiFakturu(ByVal m_IDFakture As Integer, ByVal storno As Integer, ByVal _JeRate As Boolean, ByRef indexiArtikli() As Integer) As Boolean
        Dim postoji As Boolean
        Dim Uspjeh As Boolean
        Dim cTransaction As SQLiteTransaction = Nothing
        ' New IDs are appended after any existing ones; for example, 2 incoming entries and 3
        ' found IDs give a length of 5, with the new IDs at indexes 2 to 4.
        Dim iUkupno As Integer = indexiArtikli.Length

        Using cm_Konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                cm_Konekcija.Open()

                'Vidjeti jeli se povezana faktura nalazi u dostavnici
                Dim cm_Komanda As New SQLiteCommand("SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = @IDFakture", cm_Konekcija)
                If _Sustav = 1 Then
                    cm_Komanda.CommandText = "SELECT COUNT(*) FROM DostavniceMalo WHERE IDFaktura = @IDFakture"
                End If
                With cm_Komanda.Parameters
                    .Clear()
                    .AddWithValue("@IDFakture", m_IDFakture)
                End With
                Dim ret As Object = cm_Komanda.ExecuteScalar
                If ret IsNot Nothing AndAlso Not ret.Equals(DBNull.Value) AndAlso CInt(ret) > 0 Then postoji = True

                '13.07.2022.
                'Ne dozvoliti brisanje ako je fiskaliziran
                cm_Komanda.CommandText = "SELECT COUNT(*) " & _
                "FROM FiskalizacijaRacuni " & _
                "WHERE JIR <> '----------'  AND ZK IS NOT NULL AND IDRacun = @IDFakture AND VrstaRacun = " & _Sustav.ToString

                ' The invoice counts as fiscalized when a row for this ID and for VrstaRacun equal
                ' to _Sustav has a JIR different from the dashed value and a non-null ZK.
                ret = cm_Komanda.ExecuteScalar
                ' This Return still runs Finally, which closes the connection, and no transaction
                ' exists yet, so nothing needs rolling back.
                If ret IsNot Nothing AndAlso Not ret.Equals(DBNull.Value) AndAlso CInt(ret) > 0 Then Return False

                cTransaction = cm_Konekcija.BeginTransaction()
                cm_Komanda.Transaction = cTransaction

                Dim arrArtikli As Boolean
                ' Stock is restored under the same condition used when withdrawing a cancellation.
                If storno = 0 And Not _JeRate And Not postoji Then
                    'Ako je dodavanje onda vratiti proslo stanje
                    Dim m_Komanda As String = "SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura = @IDFakture AND artikal = 1 " & _
                    "UNION " & _
                    "SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ LEFT OUTER JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura = @IDFakture AND FakturaNormativ.Artikal = 1"
                    ' UNION removes duplicate IDs, so each article is reported once. The leading
                    ' space in the search text matches only table references, which leaves the
                    ' column IDFakturaArtikli (preceded by a dot) unchanged.
                    If _Sustav = 1 Then
                        m_Komanda = m_Komanda.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                        m_Komanda = m_Komanda.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                    End If
                    cm_Komanda.CommandText = m_Komanda

                    With cm_Komanda.Parameters
                        .Clear()
                        .AddWithValue("@IDFakture", m_IDFakture)
                    End With

                    Dim reader As SQLiteDataReader = cm_Komanda.ExecuteReader()
                    Do While reader.Read
                        ' The array grows by one element for every row read.
                        Array.Resize(indexiArtikli, iUkupno + 1)
                        indexiArtikli.SetValue(CType(reader(0), Integer), iUkupno)
                        iUkupno = iUkupno + 1
                        arrArtikli = True
                    Loop
                    reader.Close() : reader = Nothing


                    ' arrArtikli is True only when at least one ID was read, so both stock updates
                    ' are skipped for an invoice with no stocked lines.
                    If arrArtikli Then
                        ' Adds back the summed quantity of the direct lines per article. The IN
                        ' filter limits the update to articles on this invoice, so the SUM is
                        ' never NULL for unrelated rows; for example, two lines of one article
                        ' with 2 and 3 add 5.
                        m_Komanda = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM FakturaArtikli WHERE IDFaktura = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN (SELECT IDArtikal FROM FakturaArtikli WHERE IDFaktura = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) "
                        If _Sustav = 1 Then m_Komanda = m_Komanda.Replace(" FakturaArtikli", " FakturaArtikliMalo")

                        cm_Komanda.CommandText = m_Komanda
                        cm_Komanda.ExecuteNonQuery()

                        ' Adds back the component amounts per article, each being the normative
                        ' quantity times the line quantity. For example, 0.25 on a line of 8 plus
                        ' 1 on a line of 2 adds 4.
                        m_Komanda = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM( FakturaNormativ.Kolicina * FakturaArtikli.Kolicina) FROM FakturaNormativ  JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura = @IDFakture AND FakturaNormativ.Artikal = 1 AND FakturaNormativ.IDArtikal =  Artikli.ID) where ID IN (SELECT FakturaNormativ.IDArtikal FROM FakturaNormativ  JOIN FakturaArtikli ON FakturaNormativ.IDFakturaArtikli = FakturaArtikli.ID  WHERE FakturaNormativ.IDFaktura = @IDFakture AND FakturaNormativ.Artikal = 1)"
                        If _Sustav = 1 Then
                            m_Komanda = m_Komanda.Replace(" FakturaArtikli", " FakturaArtikliMalo")
                            m_Komanda = m_Komanda.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                        End If

                        cm_Komanda.CommandText = m_Komanda
                        cm_Komanda.ExecuteNonQuery()
                    End If
                End If

                'Brisati dodatne troškove
                Dim mKomanda As String = "DELETE FROM FakturaArtikliIno WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("FakturaArtikliIno", "FakturaArtikliMaloIno")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Brisati stavke dodatno
                cm_Komanda.CommandText = "DELETE FROM FakturaArtikliDodatno WHERE ID IN (SELECT ID FROM FakturaArtikli WHERE IDFaktura = " & m_IDFakture.ToString & ")"
                If _Sustav = 1 Then
                    cm_Komanda.CommandText = cm_Komanda.CommandText.Replace("FakturaArtikli", "FakturaArtikliMalo")
                    cm_Komanda.CommandText = cm_Komanda.CommandText.Replace("FakturaArtikliDodatno", "FakturaArtikliMaloDodatno")
                End If
                cm_Komanda.ExecuteNonQuery()

                'Brisati stavke
                mKomanda = "DELETE FROM FakturaArtikli WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("FakturaArtikli", "FakturaArtikliMalo")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                '17.07.2020.
                'Brisati poreze
                mKomanda = "DELETE FROM FakturePorezi WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("FakturePorezi", "FaktureMaloPorezi")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Brisati normative
                mKomanda = "DELETE FROM FakturaNormativ WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace(" FakturaNormativ", " FakturaMaloNormativ")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                ' Follows the same order for the pass-through tables: the additional rows first,
                ' while FakturaArtikliProlazni can still supply their IDs.
                cm_Komanda.CommandText = "DELETE FROM FakturaArtikliProlazniDodatno WHERE ID IN (SELECT ID FROM FakturaArtikliProlazni WHERE IDFaktura = " & m_IDFakture.ToString & ")"
                If _Sustav = 1 Then
                    cm_Komanda.CommandText = cm_Komanda.CommandText.Replace("FakturaArtikli", "FakturaArtikliMalo")
                    cm_Komanda.CommandText = cm_Komanda.CommandText.Replace("FakturaArtikliProlazniDodatno", "FakturaArtikliMaloProlazniDodatno")
                End If
                cm_Komanda.ExecuteNonQuery()

                'Brisati artikle u prolazu
                mKomanda = "DELETE FROM FakturaArtikliProlazni WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("FakturaArtikliProlazni", "FakturaArtikliMaloProlazni")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Uklanjanje fakture od servisnih racuna 
                mKomanda = "UPDATE ServisRacuni SET IDFakture = -1 WHERE IDFakture = " & m_IDFakture.ToString
                ' Service invoices are kept but unlinked with -1. In retail mode both occurrences
                ' of the column become IDFaktureMalo, while the table name stays the same.
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("IDFakture", "IDFaktureMalo")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                mKomanda = "UPDATE Dostavnice SET IDFaktura = NULL WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("Dostavnice", "DostavniceMalo")
                cm_Komanda.CommandText = mKomanda

                ' Cached delivery-note rows are cleared only if the database changed at least one
                ' row and kDostavnice currently holds the same system. Their Racun is cleared as
                ' well.
                If cm_Komanda.ExecuteNonQuery > 0 Then
                    If kDostavnice.Sustav = _Sustav Then
                        Dim mRowsDost As DataRow() = kDostavnice.Tablica.Select("IDFaktura = " & m_IDFakture.ToString, String.Empty)
                        If mRowsDost.Length > 0 Then
                            For i As Integer = 0 To mRowsDost.Length - 1
                                mRowsDost(i)("IDFaktura") = DBNull.Value
                                mRowsDost(i)("Racun") = DBNull.Value
                            Next
                        End If
                    End If
                End If

                'Brisati povezane dostavnice
                mKomanda = "DELETE FROM FakturaDostavnice WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("FakturaDostavnice", "FakturaMaloDostavnice")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Brisati rate
                mKomanda = "DELETE FROM Rate WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 1"
                ' Installments use document kind 1 for the base tables and 2 for retail; the
                ' periodic and payment deletes below follow the same pattern.
                If _Sustav = 1 Then mKomanda = mKomanda.Replace(" AND VrstaDokumenta = 1", " AND VrstaDokumenta = 2")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Brisati periodički izvršeno
                mKomanda = "DELETE FROM PeriodicniIzvrseno WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = 1"
                If _Sustav = 1 Then mKomanda = mKomanda.Replace(" AND VrstaDokumenta = 1", " AND VrstaDokumenta = 2")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Brisati plaćanja
                mKomanda = "DELETE FROM FakturePlacanje WHERE IDFakture = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("FakturePlacanje", "FaktureMaloPlacanje")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Brisati priloge
                mKomanda = "DELETE FROM FakturePrivitci WHERE IDFaktura = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                '03.07.2022.
                'Brisati zapise iz FiskalizacijaRacuni
                cm_Komanda.CommandText = "DELETE FROM FiskalizacijaRacuni WHERE IDRacun = " & m_IDFakture.ToString & " AND VrstaRacun = " & _Sustav.ToString
                cm_Komanda.ExecuteNonQuery()

                '13.03.2023.
                'Brisati iz ERacuni
                mKomanda = "DELETE FROM ERacuni WHERE IDDokument = " & m_IDFakture.ToString & " AND VrstaDokumenta = " & (Sustav + 1).ToString
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                ' Work-order links are kept but have both the invoice ID and its system cleared.
                mKomanda = "UPDATE RadniNalogVeza " & _
                "Set IDFaktura = NULL, SustavFaktura = NULL " & _
                "WHERE IDFaktura = " & m_IDFakture.ToString & " And SustavFaktura = " & _Sustav.ToString
                cm_Komanda.CommandText = mKomanda
                cm_Komanda.ExecuteNonQuery()

                'Brisanje fakture
                mKomanda = "DELETE FROM Fakture WHERE ID = " & m_IDFakture.ToString
                If _Sustav = 1 Then mKomanda = mKomanda.Replace("Fakture", "FaktureMalo")
                cm_Komanda.CommandText = mKomanda

                ' The commit depends on the header delete removing exactly one row. Afterwards
                ' only the first kPonude row pointing at this invoice loses its document ID,
                ' number and kind.
                If cm_Komanda.ExecuteNonQuery() = 1 Then
                    Uspjeh = True
                    cTransaction.Commit()
                    Dim Row As DataRow() = kPonude.Tablica.Select("IDDokument = " & m_IDFakture.ToString, String.Empty)
                    If Row.Length > 0 Then
                        Row(0)("IDDokument") = DBNull.Value
                        Row(0)("BrojDokumenta") = DBNull.Value
                        Row(0)("Vrsta") = DBNull.Value
                    End If
                Else
                    Throw New Exception("Brisanje fakture nije uspijelo !!!")
                End If
            Catch ex As Exception
                Uspjeh = False
                If cTransaction IsNot Nothing Then cTransaction.Rollback()
                MsgBox(ex.Message)
            Finally
                cm_Konekcija.Close()
            End Try
        End Using

        ' Logging runs after the connection is closed. It reads the row from Me.Tablica, which
        ' this method does not remove, serialises it to XML and writes entry 53 with the number
        ' and partner name. Any failure here, including a missing row, is ignored and leaves the
        ' result unchanged.
        If Uspjeh AndAlso bLog IsNot Nothing Then
            Try
                Dim racun As DataRow = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim ss As String = bLog.SerijalizirajXML(racun)
                bLog.Upis(53, racun("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(racun("Partner"))), ss, CInt(racun("ID")), _Sustav)
            Catch ex As Exception

            End Try
        End If

        Return Uspjeh
    End Function

    ''' <summary>
    ''' Saves the previous scheme in staroNumeriranje, stores the new one in the company options,
    ''' and renumbers only when the value actually changed.
    ''' </summary>
    Public WriteOnly Property Numeriranje As Byte
        Set(value As Byte)
            staroNumeriranje = bOpcijeTvrtka.NumeriranjeRacuna
            bOpcijeTvrtka.NumeriranjeRacuna = value
            If staroNumeriranje <> bOpcijeTvrtka.NumeriranjeRacuna Then
                PromijeniNumeriranje()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rewrites Broj for every row of Tablica from BrojInt, Datum and BrojDodatno, without touching
    ''' the database. Scheme values other than 0, 1 and 2 leave Broj as it is, and any exception is
    ''' ignored.
    ''' </summary>
    Private Function PromijeniNumeriranje() As Byte
        Try
            ' _Popunjavam stays True during the rewrite and is reset in Finally.
            _Popunjavam = True

            If Tablica.Rows.Count > 0 Then
                ' Suspends notifications while the rows are rewritten; EndLoadData in Finally
                ' resumes them.
                Tablica.BeginLoadData()
                For i As Integer = 0 To Tablica.Rows.Count - 1
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0
                            ' The number is padded to at least three digits and followed by the
                            ' four-digit year; for example, 7 gives "007/" plus the year, and 1234
                            ' stays "1234".
                            Tablica.Rows(i)("Broj") = Format(Tablica.Rows(i)("BrojInt"), "00#") & "/" & Format(Tablica.Rows(i)("Datum"), "yyyy")
                        Case 1
                            ' The four-digit year, a dash, the two-digit month and then the padded
                            ' number; for example, month 03 and BrojInt 7 give the year followed
                            ' by "-03007".
                            Tablica.Rows(i)("Broj") = Format(Tablica.Rows(i)("Datum"), "yyyy") & "-" & Format(Tablica.Rows(i)("Datum"), "MM") & Format(Tablica.Rows(i)("BrojInt"), "00#")
                        Case 2

                            ' An empty custom pattern falls back to scheme 0.
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim novoNumeriranje As String = bOpcijeTvrtka.NumeriranjeCustomString
                                ' Tokens carry angle brackets, so replacing "<G>" cannot touch
                                ' "<GG>". "%y" is a single custom specifier and gives the year
                                ' without a leading zero.
                                novoNumeriranje = novoNumeriranje.Replace("<G>", Format(Tablica.Rows(i)("Datum"), "%y"))
                                novoNumeriranje = novoNumeriranje.Replace("<GG>", Format(Tablica.Rows(i)("Datum"), "yy"))
                                novoNumeriranje = novoNumeriranje.Replace("<GGG>", Format(Tablica.Rows(i)("Datum"), "yyy"))
                                novoNumeriranje = novoNumeriranje.Replace("<GGGG>", Format(Tablica.Rows(i)("Datum"), "yyyy"))

                                novoNumeriranje = novoNumeriranje.Replace("<M>", Format(Tablica.Rows(i)("Datum"), "%M"))
                                novoNumeriranje = novoNumeriranje.Replace("<MM>", Format(Tablica.Rows(i)("Datum"), "MM"))
                                ' The MMM, MMMM, ddd and dddd forms produce month and day names in
                                ' the current culture.
                                novoNumeriranje = novoNumeriranje.Replace("<MMM>", Format(Tablica.Rows(i)("Datum"), "MMM"))
                                novoNumeriranje = novoNumeriranje.Replace("<MMMM>", Format(Tablica.Rows(i)("Datum"), "MMMM"))

                                novoNumeriranje = novoNumeriranje.Replace("<D>", Format(Tablica.Rows(i)("Datum"), "%d"))
                                novoNumeriranje = novoNumeriranje.Replace("<DD>", Format(Tablica.Rows(i)("Datum"), "dd"))
                                novoNumeriranje = novoNumeriranje.Replace("<DDD>", Format(Tablica.Rows(i)("Datum"), "ddd"))
                                novoNumeriranje = novoNumeriranje.Replace("<DDDD>", Format(Tablica.Rows(i)("Datum"), "dddd"))

                                ' "<B>" is the plain number with no padding.
                                novoNumeriranje = novoNumeriranje.Replace("<B>", Tablica.Rows(i)("BrojInt").ToString)

                                ' Turns a token of j+1 B's into a format of j zeros and "#"; for
                                ' example, "<BBB>" becomes "00#", so 7 gives "007". The bound is
                                ' taken once from the string's length, which is enough for any B
                                ' token the string can hold.
                                For j As Integer = 1 To novoNumeriranje.Length - 1
                                    Dim OvakoTrazim As String = "<"
                                    For u As Integer = 0 To j
                                        OvakoTrazim = OvakoTrazim & "B"
                                    Next
                                    OvakoTrazim = OvakoTrazim & ">"
                                    Dim OvakoZamjenjujem As String = String.Empty
                                    For y As Integer = 0 To j - 1
                                        OvakoZamjenjujem = OvakoZamjenjujem & "0"
                                    Next
                                    OvakoZamjenjujem = OvakoZamjenjujem & "#"

                                    novoNumeriranje = novoNumeriranje.Replace(OvakoTrazim, Format(Tablica.Rows(i)("BrojInt"), OvakoZamjenjujem))
                                Next

                                ' "<DODATNO>" becomes BrojDodatno, or is removed when BrojDodatno
                                ' is null.
                                If Not IsDBNull(Tablica.Rows(i)("BrojDodatno")) Then
                                    novoNumeriranje = novoNumeriranje.Replace("<DODATNO>", Tablica.Rows(i)("BrojDodatno").ToString)
                                Else
                                    novoNumeriranje = novoNumeriranje.Replace("<DODATNO>", String.Empty)
                                End If

                                Tablica.Rows(i)("Broj") = novoNumeriranje
                            Else
                                Tablica.Rows(i)("Broj") = Format(Tablica.Rows(i)("BrojInt"), "00#") & "/" & Format(Tablica.Rows(i)("Datum"), "yyyy")
                            End If

                    End Select

                Next
            End If

        Catch ex As Exception

        Finally
            ' Runs even when the table is empty or a row failed, so loading is always ended and
            ' the flag reset.
            Tablica.EndLoadData()
            _Popunjavam = False
        End Try

    End Function

End Class
