' Marks invoices paid or unpaid and carries that change into payment records, bank-account
' movements and fund postings; it also builds printable delivery-note references for an invoice.
' CheckFakture makes the change inside one SQLite transaction and hands the same command to
' RijesiFondove, so fund rows are written or removed in that transaction too. Only after commit
' does it adjust the in-memory account balance, refresh every fund RijesiFondove collected, and
' write a log entry. RijesiFondove splits an invoice's margin, purchase value and tax among funds,
' and DodajPodUplatuIsplatu passes percentage shares down the fund tree. When _Sustav is 1,
' queries are redirected to the Malo family of tables by text replacement.
Option Compare Text
Imports Baza.Tipovi
Imports System.Data.SQLite
Imports ExcelExportLib
Imports Baza.Pdv
Imports System.Windows.Forms
Imports Raverus.Fiskalizacija
Imports Jezici
Imports Jezici.Jezik

Partial Public Class Fakture

    ''' <summary>
    ''' Toggles the paid state of the invoice in redak and returns True only if the database change
    ''' committed. IDZiro selects the account that receives a generated inflow; -1 skips that step.
    ''' Errors are shown in a message box and reported as False, not thrown.
    ''' </summary>
    Public Function CheckFakture(ByVal redak As DataRow, ByVal IDZiro As Integer) As Boolean

        ' A stored Placeno of 0 gives oznaka 1 (mark paid); any other value leaves oznaka at 0
        ' (mark unpaid).
        Dim oznaka As Integer
        If CInt(redak.Item("Placeno")) = 0 Then
            oznaka = 1
        End If
        CheckFakture = False

        ' Filled by RijesiFondove with IDs of funds whose postings changed; it is read only after
        ' the transaction succeeds.
        Dim TablicaFondRefresh As New ArrayList
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim dbTrans As SQLiteTransaction = Nothing
            Try
                kGlavna.Popunjavam = True
                veza.Open()
                dbTrans = veza.BeginTransaction
                Dim Komanda As String
                ' The date is a parameter because it is either the current time or NULL, depending
                ' on oznaka.
                Komanda = "UPDATE Fakture SET Placeno = " & oznaka.ToString & ", PlacenoDatum = @PlacenoDatum WHERE ID = " & redak.Item("ID").ToString
                ' Replaces every "Fakture" in the text; this statement names that table only once,
                ' so only the table name changes.
                If _Sustav = 1 Then Komanda = Komanda.Replace("Fakture", "FaktureMalo")
                Dim dbKom As New SQLiteCommand(Komanda, veza)
                dbKom.Transaction = dbTrans
                If oznaka = 1 Then
                    dbKom.Parameters.AddWithValue("@PlacenoDatum", Now)
                Else
                    dbKom.Parameters.AddWithValue("@PlacenoDatum", DBNull.Value)
                End If
                ' Exactly one updated row is required; anything else throws below and rolls back
                ' the transaction.
                Dim kolicina As Integer = dbKom.ExecuteNonQuery
                If kolicina = 1 Then
                    If oznaka > 0 Then
                        ' The payment amount is read by subquery from the invoice's stored total,
                        ' inside the same transaction; rbr is always 0 here.
                        Komanda = "INSERT INTO FakturePlacanje (IDFakture, Datum, Iznos, rbr) VALUES (" & redak.Item("ID").ToString & ", @PlacenoDatum, (SELECT Sveukupno FROM Fakture WHERE ID =" & redak.Item("ID").ToString & "), 0)"
                        If _Sustav = 1 Then
                            ' FakturePlacanje is replaced first, so the later " Fakture "
                            ' replacement touches only the subquery's table.
                            Komanda = Komanda.Replace(" FakturePlacanje ", " FaktureMaloPlacanje ")
                            Komanda = Komanda.Replace(" Fakture ", " FaktureMalo ")
                        End If
                        dbKom.CommandText = Komanda
                        dbKom.ExecuteNonQuery()
                    End If
                    If oznaka = 1 Then
                        If IDZiro > -1 Then
                            Dim IDFakturePlacanje As Integer
                            ' Takes the ID of the payment row just inserted; -1 is used if none is
                            ' found.
                            Komanda = "SELECT ID FROM FakturePlacanje WHERE IDFakture = " & redak.Item("ID").ToString
                            If _Sustav = 1 Then Komanda = Komanda.Replace(" FakturePlacanje ", " FaktureMaloPlacanje ")
                            dbKom.CommandText = Komanda
                            Dim vr = dbKom.ExecuteScalar
                            If vr IsNot Nothing Then
                                If Not vr.Equals(DBNull.Value) Then
                                    IDFakturePlacanje = CInt(vr)
                                Else
                                    IDFakturePlacanje = -1
                                End If
                            Else
                                IDFakturePlacanje = -1
                            End If
                            ' Vrsta 1 and VrstaDokumenta = _Sustav mark this as an
                            ' invoice-generated inflow; the unpaid branch deletes by these same
                            ' values, so both places must stay in step.
                            dbKom.CommandText = "INSERT INTO ZiracPromet(Datum, Iznos, Vrsta, Komentar, IDZirac, IDDokument, VrstaDokumenta) VALUES (@Datum, @Iznos, 1, @Komentar, @IDZirac,@IDDokument, " & _Sustav.ToString & ")"
                            ' Clearing drops @PlacenoDatum from the earlier statements before the
                            ' new parameters are added.
                            With dbKom.Parameters : .Clear()
                                .AddWithValue("@Datum", Now)
                                .AddWithValue("@Iznos", CDec(redak.Item("Sveukupno")))
                                .AddWithValue("@Komentar", "Uplata generirana plaćanjem izlaznog računa br." & Chr(34) & redak.Item("Broj").ToString & Chr(34))
                                .AddWithValue("@IDZirac", IDZiro)
                                .AddWithValue("@IDDokument", IDFakturePlacanje)
                            End With
                            dbKom.ExecuteNonQuery()
                        End If
                    Else
                        ' Account movements are deleted before the payment rows, because the
                        ' subquery finds them through those payment IDs.
                        Komanda = "DELETE FROM  ZiracPromet WHERE IDDokument 
                        IN (SELECT ID FROM FakturePlacanje WHERE IDFakture =" & redak.Item("ID").ToString & ") And Vrsta = 1 AND VrstaDokumenta = " & _Sustav.ToString
                        If _Sustav = 1 Then Komanda = Komanda.Replace(" FakturePlacanje ", " FaktureMaloPlacanje ")
                        dbKom.CommandText = Komanda
                        dbKom.ExecuteNonQuery()

                        Komanda = "DELETE FROM FakturePlacanje WHERE IDFakture = " & redak.Item("ID").ToString
                        If _Sustav = 1 Then Komanda = Komanda.Replace(" FakturePlacanje ", " FaktureMaloPlacanje ")
                        dbKom.CommandText = Komanda
                        dbKom.ExecuteNonQuery()
                    End If
                    ' Shares the command and transaction; RijesiFondove rethrows its errors, so a
                    ' fund failure also rolls back the flag and payment changes.
                    RijesiFondove(dbKom, oznaka = 1, CInt(redak.Item("ID")), TablicaFondRefresh)
                    dbTrans.Commit()
                    ' The caller's row is updated only after commit, so on failure it still shows
                    ' the old state.
                    redak.Item("Placeno") = oznaka
                    CheckFakture = True
                Else
                    Throw New Exception("Promjena nije uspijela !!!")
                End If
            Catch ex As Exception
                If dbTrans IsNot Nothing Then dbTrans.Rollback()
                CheckFakture = False
                MsgBox(ex.Message)
            Finally
                veza.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using
        ' The open account view's cached balance is adjusted only when it shows the same account
        ' that received the movement.
        If CheckFakture AndAlso kGlavna.kZiroUplateIsplate IsNot Nothing Then
            If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro
                Dim RedoviZiro() As DataRow = kGlavna.TablaZiro.Select("ID = " & IDZiro.ToString)
                If RedoviZiro.Length = 1 Then
                    kGlavna.Popunjavam = True
                    If oznaka = 1 Then
                        ' Example: balance 100 and invoice total 25 give 125 when marking paid, or
                        ' 75 when marking unpaid.
                        RedoviZiro(0).Item("Stanje") = CDec(RedoviZiro(0).Item("Stanje")) + CDec(redak.Item("Sveukupno"))
                    Else
                        RedoviZiro(0).Item("Stanje") = CDec(RedoviZiro(0).Item("Stanje")) - CDec(redak.Item("Sveukupno"))
                    End If
                    kGlavna.Popunjavam = False
                End If
            End If
        End If
        ' Runs only after a commit. The list can hold the same fund more than once, and each entry
        ' triggers its own refresh.
        If TablicaFondRefresh.Count > 0 And CheckFakture Then
            For i = 0 To TablicaFondRefresh.Count - 1
                kGlavna.RefreshFond(CInt(TablicaFondRefresh.Item(i)), True)
            Next
        End If

        If CheckFakture = True Then

            'ispravak - dodane pogodnosti logiranja
            If bLog IsNot Nothing Then
                Try

                    Dim redakSnimiti As DataRow
                    ' Looks up the row in Tablica by ID; if it is missing, the exception is
                    ' swallowed by the empty Catch and nothing is logged.
                    redakSnimiti = Tablica.Select("ID = " & redak.Item("ID").ToString)(0)
                    Dim kopijaRedak As String

                    kopijaRedak = bLog.SerijalizirajXML(redakSnimiti)

                    ' Log code 93 is written when the row is now paid and 94 when it is now
                    ' unpaid; a logging failure never changes the result.
                    If redak.Item("Placeno").ToString = "1" Then


                        bLog.Upis(93, redakSnimiti.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(redakSnimiti.Item("Partner"))), kopijaRedak, CInt(redakSnimiti.Item("ID")), _Sustav)



                    Else


                        bLog.Upis(94, redakSnimiti.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(redakSnimiti.Item("Partner"))), kopijaRedak, CInt(redakSnimiti.Item("ID")), _Sustav)


                    End If

                Catch ex As Exception

                End Try


            End If
        End If

    End Function
    ''' <summary>
    ''' Writes (when _Placeno) or removes the fund postings for one invoice through the caller's
    ''' command and transaction, adding every touched fund ID to _TablicaFondRefresh. Any exception
    ''' is rethrown to the caller. It returns True when postings were inserted or the removal ran,
    ''' and False when there was nothing to insert.
    ''' </summary>
    Public Function RijesiFondove(ByVal dbKomanda As SQLiteCommand, ByVal _Placeno As Boolean, ByVal id_faktura As Integer, ByVal _TablicaFondRefresh As ArrayList) As Boolean

        ' Evaluated outside the Try: if no fund has Uvjetan = -1, indexing the empty result throws
        ' straight to the caller.
        Dim IDFondPorez As Integer = CInt(kGlavna.TablicaFondovi.Select("Uvjetan = -1")(0).Item("ID"))
        Try

            ' Removes parameters left on the shared command by the caller's earlier statements.
            dbKomanda.Parameters.Clear()
            If _Placeno Then

                ' Staging table for new postings. Its auto-increment IDs let child rows reference
                ' their top-level row through IDPrometParent before anything is inserted.
                Dim TablicaPrometi As New DataTable("Prometi")
                With TablicaPrometi.Columns

                    .Add("ID", GetType(Integer))

                    .Item("ID").AutoIncrementSeed = 1
                    .Item("ID").AutoIncrement = True


                    .Add("IDFond", GetType(Integer))
                    .Add("Iznos", GetType(Decimal))
                    .Add("Komentar", GetType(String))
                    .Add("IDPrometParent", GetType(Integer))
                End With
                ' Seeds the local IDs at MAX(ID)+1 of FondoviPrometi, so the staged IDs are
                ' inserted as real keys that follow the existing rows; with an empty table IFNULL
                ' yields 0 and the seed becomes 1.
                dbKomanda.CommandText = "Select IFNULL(MAX(ID),0) FROM FondoviPrometi"
                Dim ObjectID As Object = dbKomanda.ExecuteScalar
                If ObjectID IsNot Nothing Then
                    TablicaPrometi.Columns.Item("ID").AutoIncrementSeed = CInt(ObjectID) + 1
                End If
                Dim IDFondPrometi As Integer = -1
                ' One entry per known tax ID, starting at zero, accumulates the invoice's tax per
                ' rate.
                Dim HashPorezi As New Hashtable
                For a = 0 To kGlavna.TablaPorezi.Rows.Count - 1
                    HashPorezi.Add(CInt(kGlavna.TablaPorezi.Rows(a).Item("ID")), 0.0)
                Next
                If _Sustav = 0 Then
                    ' Per invoice line, the fund comes from Usluge, Artikli or NormativPravi
                    ' depending on artikal (0, 1 or 2). Lines without a fund are excluded, and
                    ' totals are grouped per fund and tax rate, ordered by fund, so the same
                    ' fund's rows arrive together.
                    dbKomanda.CommandText = "Select Case artikal When 0 Then (Select IDFond FROM Usluge WHERE ID = IDArtikal) When 1 Then (Select IDFond FROM Artikli WHERE ID = IDArtikal) When 2 Then (Select IDFond FROM NormativPravi WHERE ID = IDArtikal) End As IDFond, T1.TBP As IDPorez, SUM(PorezIznos) As PorezIznos, SUM(CijenaNabava * Kolicina) As NabavaIznos, SUM((Cijena - CIjenaNabava)* Kolicina) As ZaradaIznos FROM FakturaArtikli T1 LEFT OUTER JOIN Fakture T2 On T1.IDFaktura = T2.ID WHERE T2.ID = " & id_faktura.ToString & " And IDFond Is Not NULL GROUP BY T2.Datum, IDFond, T1.TBP  ORDER BY IDFond"

                Else
                    dbKomanda.CommandText = "Select Case artikal When 0 Then (Select IDFond FROM Usluge WHERE ID = IDArtikal) When 1 Then (Select IDFond FROM Artikli WHERE ID = IDArtikal) When 2 Then (Select IDFond FROM NormativPravi WHERE ID = IDArtikal) End As IDFond, T1.TBP As IDPorez, SUM(PorezIznos) As PorezIznos, SUM(CijenaNabava * Kolicina) As NabavaIznos, SUM((Cijena - CIjenaNabava)* Kolicina) As ZaradaIznos FROM FakturaArtikliMalo T1 LEFT OUTER JOIN FaktureMalo T2 On T1.IDFaktura = T2.ID WHERE T2.ID = " & id_faktura.ToString & " And IDFond Is Not NULL GROUP BY T2.Datum, IDFond, T1.TBP  ORDER BY IDFond"

                End If


                Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader
                Dim Nabava_Iznos As Decimal
                Dim Zarada_Iznos As Decimal
                Dim ZapisAktivan As Boolean
                ' Example: rows (fund 5, tax 1, tax 10, purchase 40, margin 20), (fund 5, tax 2,
                ' 5, 10, 8), (fund 7, tax 1, 3, 30, 12). The result is fund 5 margin 28, fund 7
                ' margin 12, purchase 80, and taxes 13 and 5.
                While dbCitac.Read
                    If ZapisAktivan = False Then
                        IDFondPrometi = CInt(dbCitac.Item("IDFond"))
                        _TablicaFondRefresh.Add(IDFondPrometi)

                        Nabava_Iznos = CDec(dbCitac.Item("NabavaIznos"))
                        Zarada_Iznos = CDec(dbCitac.Item("ZaradaIznos"))
                        HashPorezi.Item(CInt(dbCitac.Item("IDPorez"))) = CDec(dbCitac.Item("PorezIznos"))
                        ZapisAktivan = True
                    Else
                        ' Purchase value and tax are summed across all funds, because they go to
                        ' single funds after the loop. Only the margin is tracked per fund.
                        Nabava_Iznos = Math.Round(CDec(dbCitac.Item("NabavaIznos")) + Nabava_Iznos, 2)
                        HashPorezi.Item(CInt(dbCitac.Item("IDPorez"))) = Math.Round(CDec(dbCitac.Item("PorezIznos")) + CDec(HashPorezi.Item(CInt(dbCitac.Item("IDPorez")))), 2)
                        ' While the fund stays the same its margin keeps growing; a new fund
                        ' closes the previous one.
                        If CInt(dbCitac.Item("IDFond")) = IDFondPrometi Then
                            Zarada_Iznos = Math.Round(CDec(dbCitac.Item("ZaradaIznos")) + Zarada_Iznos, 2)
                        Else
                            ' Closes the previous fund's margin as a top-level posting, with no
                            ' amount check at this point, before switching to the new fund.
                            Dim rNoviPrijenos As DataRow = TablicaPrometi.NewRow
                            rNoviPrijenos.Item("IDFond") = IDFondPrometi
                            rNoviPrijenos.Item("Iznos") = Zarada_Iznos

                            TablicaPrometi.Rows.Add(rNoviPrijenos)
                            ' Child funds are visited in RbrFondParent order. Each call here
                            ' starts from 0 already paid, so every direct child takes its
                            ' percentage of the full margin.
                            Dim RedFondovi() As DataRow = kGlavna.TablicaFondovi.Select("IDFondParent = " & IDFondPrometi.ToString, "RbrFondParent")
                            If RedFondovi.Length > 0 Then
                                For b = 0 To RedFondovi.Length - 1
                                    DodajPodUplatuIsplatu(RedFondovi(b), Zarada_Iznos, 0, rNoviPrijenos, TablicaPrometi)
                                Next
                            End If

                            IDFondPrometi = CInt(dbCitac.Item("IDFond"))
                            _TablicaFondRefresh.Add(IDFondPrometi)
                            Zarada_Iznos = CDec(dbCitac.Item("ZaradaIznos"))
                        End If
                    End If
                End While
                dbCitac.Close()
                dbCitac = Nothing
                ' After the loop the last fund is still open; its margin is posted only when it is
                ' positive.
                If ZapisAktivan Then
                    If Zarada_Iznos > 0 Then
                        Dim rNoviPrijenos As DataRow = TablicaPrometi.NewRow
                        rNoviPrijenos.Item("IDFond") = IDFondPrometi
                        rNoviPrijenos.Item("Iznos") = Zarada_Iznos

                        TablicaPrometi.Rows.Add(rNoviPrijenos)
                        Dim RedFondovi() As DataRow = kGlavna.TablicaFondovi.Select("IDFondParent = " & IDFondPrometi.ToString, "RbrFondParent")
                        If RedFondovi.Length > 0 Then
                            For b = 0 To RedFondovi.Length - 1
                                DodajPodUplatuIsplatu(RedFondovi(b), Zarada_Iznos, 0, rNoviPrijenos, TablicaPrometi)
                            Next
                        End If

                    End If
                    ' The whole invoice's purchase value goes to the single fund marked Uvjetan =
                    ' -3, with a fixed comment.
                    If Nabava_Iznos > 0 Then
                        Dim rNoviPrijenos As DataRow = TablicaPrometi.NewRow
                        rNoviPrijenos.Item("IDFond") = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                        _TablicaFondRefresh.Add(CInt(rNoviPrijenos.Item("IDFond")))

                        rNoviPrijenos.Item("Iznos") = Nabava_Iznos
                        rNoviPrijenos.Item("Komentar") = "Nabavna vrijednost prodane robe"

                        TablicaPrometi.Rows.Add(rNoviPrijenos)
                    End If
                    For Each Porez As DictionaryEntry In HashPorezi
                        ' Rates that stayed at zero, or were negative, produce no posting.
                        If CDec(Porez.Value) > 0 Then
                            Dim rNoviPrijenos As DataRow = TablicaPrometi.NewRow
                            ' Each tax total goes to the fund whose IDPorez matches. If none
                            ' exists, the Catch below passes the error to the caller before any insert.
                            rNoviPrijenos.Item("IDFond") = kGlavna.TablicaFondovi.Select("IDPorez = " & Porez.Key.ToString)(0).Item("ID")
                            _TablicaFondRefresh.Add(CInt(rNoviPrijenos.Item("IDFond")))
                            rNoviPrijenos.Item("Iznos") = CDec(Porez.Value)
                            TablicaPrometi.Rows.Add(rNoviPrijenos)
                            Porez.Value = 0
                        End If
                    Next
                End If

                ' Existing postings are replaced only when there is something new to write;
                ' otherwise the database is left as it is.
                If TablicaPrometi.Rows.Count > 0 Then
                    ' Deleting earlier rows for this document first means marking an invoice paid
                    ' again does not double its postings.
                    dbKomanda.CommandText = "DELETE FROM FondoviPrometi WHERE IDDokument  = " & id_faktura.ToString & " And VrstaDokument= " & _Sustav.ToString
                    If dbKomanda.ExecuteNonQuery > 0 Then
                        _TablicaFondRefresh.Add(IDFondPorez)
                    End If
                    ' All rows of one run share one timestamp.
                    Dim vrijeme As Date = Now
                    dbKomanda.CommandText = "INSERT INTO FondoviPrometi(ID, IDFond, IDDokument, VrstaDokument, Datum, Iznos, Komentar, IDPrometParent) VALUES (@ID, @IDFond, @IDDokument, @VrstaDokument, @Datum, @Iznos, @Komentar, @IDPrometParent)"
                    With dbKomanda.Parameters
                        .Add("@ID", Data.DbType.Int32)
                        .Add("@IDFond", Data.DbType.Int32)
                        .Add("@IDDokument", Data.DbType.Int32)
                        .Add("@VrstaDokument", Data.DbType.Int32)
                        .Add("@Datum", Data.DbType.DateTime)
                        .Add("@Iznos", Data.DbType.Decimal)
                        .Add("@Komentar", Data.DbType.String)
                        .Add("@IDPrometParent", Data.DbType.String)
                    End With
                    ' Inserts use the staged IDs, so the parent links set in DodajPodUplatuIsplatu
                    ' stay valid in the database.
                    For I = 0 To TablicaPrometi.Rows.Count - 1
                        With dbKomanda.Parameters
                            .Item("@ID").Value = TablicaPrometi.Rows(I).Item("ID")
                            .Item("@IDFond").Value = TablicaPrometi.Rows(I).Item("IDFond")
                            .Item("@IDDokument").Value = id_faktura
                            .Item("@VrstaDokument").Value = _Sustav
                            .Item("@Datum").Value = vrijeme
                            .Item("@Iznos").Value = TablicaPrometi.Rows(I).Item("Iznos")
                            .Item("@Komentar").Value = TablicaPrometi.Rows(I).Item("Komentar")
                            .Item("@IDPrometParent").Value = TablicaPrometi.Rows(I).Item("IDPrometParent")

                        End With
                        dbKomanda.ExecuteNonQuery()
                    Next
                    RijesiFondove = True
                End If
            Else


                ' Top-level funds (rows with no parent) are collected before deletion so their
                ' views can be refreshed afterwards.
                dbKomanda.CommandText = "Select IDFond FROM FondoviPrometi WHERE IDDokument = " & id_faktura.ToString & " And VrstaDokument = " & _Sustav.ToString & " And IDPrometParent Is NULL GROUP BY IDFond"
                Dim dbCitac As SQLiteDataReader = dbKomanda.ExecuteReader
                While dbCitac.Read
                    _TablicaFondRefresh.Add(CInt(dbCitac(0)))
                End While
                dbCitac.Close()
                dbCitac = Nothing

                ' The tax fund's rows are deleted on their own so the affected-row count shows
                ' whether that fund needs a refresh. The next statement then removes everything
                ' left for the document.
                dbKomanda.CommandText = "DELETE FROM FondoviPrometi WHERE IDDokument = " & id_faktura.ToString & " And VrstaDokument= " & _Sustav.ToString & " And IDFond =" & IDFondPorez.ToString
                If dbKomanda.ExecuteNonQuery > 0 Then
                    _TablicaFondRefresh.Add(IDFondPorez)
                End If
                dbKomanda.CommandText = "DELETE FROM FondoviPrometi WHERE IDDokument = " & id_faktura.ToString & " And VrstaDokument = " & _Sustav.ToString
                dbKomanda.ExecuteNonQuery()
                RijesiFondove = True
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a posting for one child fund and, recursively, for its own children, returning the
    ''' amount given to this fund. _Iznos is the amount being divided and Uplaceno is the part
    ''' already taken by earlier siblings. Every descendant row, at any depth, gets IDPrometParent
    ''' pointing at the same top-level row. Exceptions are swallowed and the amount set so far is
    ''' returned.
    ''' </summary>
    Private Function DodajPodUplatuIsplatu(ByVal redakFond As DataRow, ByVal _Iznos As Decimal, ByVal Uplaceno As Decimal, ByVal _Redak_Parent As DataRow, ByVal _TablicaPrometi As DataTable) As Decimal
        Try
            Dim Posto As Decimal = CDec(redakFond.Item("Posto"))
            ' Percentage share rounded to cents. Example: Posto 30 of 28.00 gives 8.40.
            DodajPodUplatuIsplatu = Math.Round((_Iznos / 100) * Posto, 2)
            ' The share is capped at what is left. Example: parent 28, first child 70% takes
            ' 19.60; a second child at 50% would get 14.00, but is capped to 8.40.
            If _Iznos - Uplaceno < DodajPodUplatuIsplatu Then
                DodajPodUplatuIsplatu = _Iznos - Uplaceno
            End If
            ' A zero or negative share adds no row and stops the recursion below this fund.
            If DodajPodUplatuIsplatu > 0 Then
                Dim rNoviPrijenos As DataRow = _TablicaPrometi.NewRow
                rNoviPrijenos.Item("IDFond") = redakFond.Item("ID")
                rNoviPrijenos.Item("Iznos") = DodajPodUplatuIsplatu
                rNoviPrijenos.Item("IDPrometParent") = _Redak_Parent.Item("ID")
                _TablicaPrometi.Rows.Add(rNoviPrijenos)
                Dim RedFondovi() As DataRow = kGlavna.TablicaFondovi.Select("IDFondParent  =" & redakFond.Item("ID").ToString, "RbrFondParent")
                If RedFondovi.Length > 0 Then
                    Dim vr As Decimal = 0
                    ' Within one level, vr accumulates what earlier siblings took, so the cap
                    ' above applies between them.
                    For a = 0 To RedFondovi.Length - 1
                        vr += DodajPodUplatuIsplatu(RedFondovi(a), DodajPodUplatuIsplatu, vr, _Redak_Parent, _TablicaPrometi)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns the invoice's StornoREF, or -1 when the row is missing, the value is NULL or the
    ''' query fails.
    ''' </summary>
    Public Function DajStornoREF(ByVal _id_racun As Integer) As Integer
        DajStornoREF = -1
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()

                Dim dbKomanda As New SQLiteCommand("Select StornoREF FROM Fakture WHERE ID = " & _id_racun.ToString, veza)
                If _Sustav = 1 Then dbKomanda.CommandText = "Select StornoREF FROM FaktureMalo WHERE ID = " & _id_racun.ToString
                Dim Obj As Object = dbKomanda.ExecuteScalar
                If Obj IsNot Nothing Then
                    If Not Obj.Equals(DBNull.Value) Then
                        DajStornoREF = CInt(Obj)
                    End If
                End If
            Catch ex As Exception
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Returns a text listing every non-cancelled delivery note linked to the invoice. The number
    ''' format follows the company numbering setting, the date is optional, and entries are
    ''' separated by ", " or, with noviRed, each ends in a line break. On error it returns whatever
    ''' was built so far.
    ''' </summary>
    Public Function DajOtpremniceZaIspis(ByVal _id_racun As Integer, ByVal UkljuciDatum As Boolean, Optional noviRed As Boolean = False) As String
        DajOtpremniceZaIspis = String.Empty

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()

                Dim dbKom As New SQLiteCommand("Select Broj, Datum, BrojDodatno FROM Dostavnice WHERE storno = 0 And IDFaktura = " & _id_racun.ToString, veza)
                If _Sustav = 1 Then
                    dbKom.CommandText = dbKom.CommandText.Replace("Dostavnice", "DostavniceMalo")
                End If
                Dim dbCitac As SQLiteDataReader = dbKom.ExecuteReader(CommandBehavior.CloseConnection)
                Dim broj_raisat As String
                While dbCitac.Read
                    broj_raisat = String.Empty
                    ' A separator is added only after text already exists; in line-break mode the
                    ' trailing newline separates entries.
                    If DajOtpremniceZaIspis.Length > 0 Then
                        If noviRed = False Then
                            DajOtpremniceZaIspis += ", "
                        End If
                    End If
                    Select Case bOpcijeTvrtka.NumeriranjeRacuna
                        Case 0 'SEQ_G
                            ' "00#" pads to at least three digits: number 7 gives "007/" plus the
                            ' four-digit year.
                            broj_raisat = Format(dbCitac.Item("Broj"), "00#") & "/" & Format(dbCitac.Item("Datum"), "yyyy")
                        Case 1
                            ' Year, dash, two-digit month, then the padded number with no
                            ' separator between month and number.
                            broj_raisat = Format(dbCitac.Item("Datum"), "yyyy") & "-" & Format(dbCitac.Item("Datum"), "MM") & Format(dbCitac.Item("Broj"), "00#")
                        Case 2 'USER
                            ' Template mode: each <…> token is replaced with a date part, the
                            ' number or the extra number. An empty template falls back to the
                            ' default format.
                            If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                Dim tString As String = bOpcijeTvrtka.NumeriranjeCustomString
                                tString = tString.Replace("<G>", Format(dbCitac.Item("Datum"), "%y"))
                                tString = tString.Replace("<GG>", Format(dbCitac.Item("Datum"), "yy"))
                                tString = tString.Replace("<GGG>", Format(dbCitac.Item("Datum"), "yyy"))
                                tString = tString.Replace("<GGGG>", Format(dbCitac.Item("Datum"), "yyyy"))
                                tString = tString.Replace("<M>", Format(dbCitac.Item("Datum"), "%M"))
                                tString = tString.Replace("<MM>", Format(dbCitac.Item("Datum"), "MM"))
                                tString = tString.Replace("<MMM>", Format(dbCitac.Item("Datum"), "MMM"))
                                tString = tString.Replace("<MMMM>", Format(dbCitac.Item("Datum"), "MMMM"))
                                tString = tString.Replace("<D>", Format(dbCitac.Item("Datum"), "%d"))
                                tString = tString.Replace("<DD>", Format(dbCitac.Item("Datum"), "dd"))
                                tString = tString.Replace("<DDD>", Format(dbCitac.Item("Datum"), "ddd"))
                                tString = tString.Replace("<DDDD>", Format(dbCitac.Item("Datum"), "dddd"))
                                ' Plain <B> inserts the number unpadded; longer B tokens are
                                ' handled by the loop below.
                                tString = tString.Replace("<B>", dbCitac.Item("Broj").ToString)
                                ' For each length, a token of i+1 B's is replaced by the number
                                ' padded to i+1 digits. Example: <BBB> uses "00#", so 7 becomes
                                ' "007".
                                For i = 1 To tString.Length - 1
                                    Dim Zamjena As String = "<"
                                    For a = 0 To i
                                        Zamjena += "B"
                                    Next
                                    Zamjena += ">"
                                    Dim Brojevi As String = String.Empty
                                    For a = 0 To i - 1
                                        Brojevi += "0"
                                    Next
                                    Brojevi += "#"
                                    tString = tString.Replace(Zamjena, Format(dbCitac.Item("Broj"), Brojevi))
                                Next
                                ' <DODATNO> becomes the extra number, or is removed when that
                                ' column is NULL.
                                If IsDBNull(dbCitac.Item("BrojDodatno")) = False Then
                                    tString = tString.Replace("<DODATNO>", dbCitac.Item("BrojDodatno").ToString)
                                Else
                                    tString = tString.Replace("<DODATNO>", String.Empty)
                                End If
                                broj_raisat = tString
                            Else
                                broj_raisat = Format(dbCitac.Item("Broj"), "00#") & "/" & Format(dbCitac.Item("Datum"), "yyyy")
                            End If
                    End Select
                    If UkljuciDatum Then
                        ' Two spaces then dd.MM.yyyy are appended after the number.
                        broj_raisat = broj_raisat & "  " & Format(dbCitac.Item("Datum"), "dd.MM.yyyy")
                    End If
                    If noviRed Then
                        broj_raisat += vbNewLine
                    End If
                    DajOtpremniceZaIspis += broj_raisat
                End While
                dbCitac = Nothing
            Catch ex As Exception
            Finally

            End Try
        End Using
    End Function
End Class
