' Imports rows staged in the DataSet MojSet into a SQLite database through one shared
' SQLiteCommand, one table at a time. Within each table, only rows whose Akcija is 0, 1 or 2 are
' written: 0 and 2 insert and store the generated key in the row's NoviID column, and 1 updates by
' ID. Flat tables and the parent tables Partneri, Normativ and NormativPravi use INSERT and UPDATE
' text built from their DataTable columns. Partner contacts and normative items use fixed
' statements, and they pass the parent table name and the staged key to UvozDajNoviID; those
' parent rows get NoviID in the earlier methods. Each method replaces the command's text and
' parameters, and progress is reported through the UvozTablicaNapred, UvozPodatakaUkupno and
' UvozPodatakNapred events.
Imports System.Data.SQLite
Imports Tipovi

Partial Public Class SinkronizacijaBaze : Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

    'fja koja uvozi podatke (osnovne tablice bez podtablica)
    Private Function UvozSifrarnika(ByVal dbKomanda As SQLiteCommand, ByVal ArtikliUvozKolicina As Boolean) As Byte

        ' Tables are imported in this array order, each one completely before the next. The
        ' statements are rebuilt for each table from the columns of the DataTable of the same name
        ' in MojSet.
        Dim TriTablice As String() = {"Grupe", "GrupePartnera", "Mjere", "NacinPlacanja", "Operateri", "Skladista", "Vozila", "Artikli", "Porezi", "Usluge"}

        Dim ListaRedaka As DataRow()
        Dim Parameteri As SQLiteParameterCollection
        Dim i, j, k As Integer
        Dim NoviID As Object
        Dim Insert, Update As String
        Dim InsertData, UpdateData As String
        Dim StatusString As String

        Insert = String.Empty
        Update = String.Empty
        InsertData = String.Empty
        UpdateData = String.Empty

        For k = 0 To TriTablice.Length - 1
            ' One UvozTablicaNapred is raised per table, even when that table has no rows to
            ' import.
            RaiseEvent UvozTablicaNapred(TriTablice(k))


            'stvori komandu da bi kompajler rpz
            Insert = "INSERT INTO " + TriTablice(k) + " ("
            Update = "UPDATE " + TriTablice(k) + " SET "
            InsertData = String.Empty
            UpdateData = String.Empty

            ' Only Akcija 0, 1 or 2 is picked, so a row with -1, for example, is left out. A table
            ' with no such rows gets no statements and no count event.
            ListaRedaka = MojSet.Tables(TriTablice(k)).Select("Akcija > -1 AND Akcija < 3")

            'ako ima podataka za unos
            If ListaRedaka.Length > 0 Then

                ' UvozPodatakaUkupno gives the row total, and UvozPodatakNapred below is raised
                ' once per row, so the two match.
                RaiseEvent UvozPodatakaUkupno(ListaRedaka.Length)

                Parameteri = dbKomanda.Parameters
                ' Parameters are rebuilt for each table because their number and types follow this
                ' table's columns.
                Parameteri.Clear()

                ' Columns 1 to Count-7 are imported, so column 0 and the last six columns are left
                ' out. With 12 columns, j runs from 1 to 5, and column j becomes parameter j-1,
                ' which is the index used later when values are filled in.
                For j = 1 To MojSet.Tables(TriTablice(k)).Columns.Count - 7

                    Parameteri.Add(UvozKomandaDajParametar(MojSet.Tables(TriTablice(k)).Columns(j)))

                    ' ID still gets a parameter, which WHERE ID = @ID needs. It is kept out of the
                    ' insert column list and the SET list, so on insert the database generates the
                    ' key.
                    If MojSet.Tables(TriTablice(k)).Columns(j).ColumnName <> "ID" Then
                        If InsertData.Length > 0 Then
                            InsertData += ", " + MojSet.Tables(TriTablice(k)).Columns(j).ColumnName
                        Else
                            InsertData = MojSet.Tables(TriTablice(k)).Columns(j).ColumnName
                        End If

                        If UpdateData.Length > 0 Then
                            UpdateData += ", @" + MojSet.Tables(TriTablice(k)).Columns(j).ColumnName
                        Else
                            UpdateData = "@" + MojSet.Tables(TriTablice(k)).Columns(j).ColumnName
                        End If

                        ' Column 1 never enters the SET list. Column 2 opens it without a comma,
                        ' and later columns add ", name=@name". With ID at column 1 and columns A
                        ' and B at 2 and 3, the result is UPDATE T SET  A=@A, B=@B WHERE ID = @ID.
                        Select Case j
                            Case 2
                                Update += " " + MojSet.Tables(TriTablice(k)).Columns(j).ColumnName + "=@" + MojSet.Tables(TriTablice(k)).Columns(j).ColumnName
                            Case Is > 2
                                Update += ", " + MojSet.Tables(TriTablice(k)).Columns(j).ColumnName + "=@" + MojSet.Tables(TriTablice(k)).Columns(j).ColumnName
                        End Select
                    End If
                Next

                Update += " WHERE ID = @ID"
                ' The insert ends with SELECT last_insert_rowid(), so ExecuteScalar returns the
                ' key just generated. For example: INSERT INTO T (A, B) VALUES (@A, @B);SELECT
                ' last_insert_rowid().
                Insert += InsertData + ") VALUES (" + UpdateData + ");SELECT last_insert_rowid()"

                Parameteri = Nothing

                For i = 0 To ListaRedaka.Length - 1

                    RaiseEvent UvozPodatakNapred()

                    ' Values are copied by position, which relies on the parameters having been
                    ' added above in the same column order.
                    For j = 1 To MojSet.Tables(TriTablice(k)).Columns.Count - 7
                        dbKomanda.Parameters(j - 1).Value = ListaRedaka(i).Item(j)
                    Next

                    ' Akcija is compared as text, and the filter above limits it to the three
                    ' cases handled below.
                    StatusString = ListaRedaka(i)("Akcija").ToString

                    'ovisi o tipu operacije
                    Select Case StatusString
                        Case "0" 'insert
                            dbKomanda.CommandText = Insert
                            NoviID = dbKomanda.ExecuteScalar
                            ' The generated key is kept in NoviID next to the staged ID, so the
                            ' DataSet holds both keys of each inserted row.
                            ListaRedaka(i)("NoviID") = NoviID

                        Case "1" 'update
                            ' Without ArtikliUvozKolicina, the Kolicina assignment is cut out of
                            ' the update text. Update itself is changed, so it stays cut for the
                            ' remaining Artikli rows, and @Kolicina is still bound but unused. The
                            ' text only matches when Kolicina is not the first column in the SET
                            ' list.
                            If TriTablice(k) = "Artikli" AndAlso Not ArtikliUvozKolicina Then
                                Update = Update.Replace(", Kolicina=@Kolicina", String.Empty)
                            End If
                            dbKomanda.CommandText = Update
                            dbKomanda.ExecuteNonQuery()

                        ' Akcija 2 runs the same insert as 0 and also records NoviID.
                        Case "2" 'insert ponovo
                            dbKomanda.CommandText = Insert
                            NoviID = dbKomanda.ExecuteScalar
                            ListaRedaka(i)("NoviID") = NoviID

                    End Select

                Next

            End If

        Next

    End Function

    'fja za uvoz podataka tablica koje imaju pod tablice
    Private Function UvozOsnovnihSaPodTablicom(ByVal dbKomanda As SQLiteCommand) As Byte

        ' Uses the same generated-statement import as UvozSifrarnika, here for the parent tables
        ' and without the Kolicina rule. Their child rows are written separately by
        ' UvozOsnovnihPartneriKontakti and UvozOsnovnihSaPodTablicom_UnosPodTablice.
        Dim DvijeTablice As String() = {"Partneri", "Normativ", "NormativPravi"}

        Dim ListaRedaka As DataRow()
        Dim Parameteri As SQLiteParameterCollection
        Dim i, j, k As Integer
        Dim NoviID As Object
        Dim Insert, Update As String
        Dim InsertData, UpdateData As String
        Dim StatusString As String

        Insert = String.Empty
        Update = String.Empty
        InsertData = String.Empty
        UpdateData = String.Empty

        'uvozim prve 3 tablice
        For k = 0 To DvijeTablice.Length - 1
            RaiseEvent UvozTablicaNapred(DvijeTablice(k))


            'stvori komandu da bi kompajler rpz
            Insert = "INSERT INTO " + DvijeTablice(k) + " ("
            Update = "UPDATE " + DvijeTablice(k) + " SET "
            InsertData = String.Empty
            UpdateData = String.Empty

            ListaRedaka = MojSet.Tables(DvijeTablice(k)).Select("Akcija > -1 AND Akcija < 3")

            'ako ima podataka za unos
            If ListaRedaka.Length > 0 Then

                RaiseEvent UvozPodatakaUkupno(ListaRedaka.Length)

                Parameteri = dbKomanda.Parameters
                Parameteri.Clear()

                For j = 1 To MojSet.Tables(DvijeTablice(k)).Columns.Count - 7

                    Parameteri.Add(UvozKomandaDajParametar(MojSet.Tables(DvijeTablice(k)).Columns(j)))

                    If MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName <> "ID" Then
                        If InsertData.Length > 0 Then
                            InsertData += ", " + MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName
                        Else
                            InsertData = MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName
                        End If

                        If UpdateData.Length > 0 Then
                            UpdateData += ", @" + MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName
                        Else
                            UpdateData = "@" + MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName
                        End If

                        Select Case j
                            Case 2
                                Update += " " + MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName + "=@" + MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName
                            Case Is > 2
                                Update += ", " + MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName + "=@" + MojSet.Tables(DvijeTablice(k)).Columns(j).ColumnName
                        End Select
                    End If
                Next

                Update += " WHERE ID = @ID"
                Insert += InsertData + ") VALUES (" + UpdateData + ");SELECT last_insert_rowid()"

                Parameteri = Nothing

                For i = 0 To ListaRedaka.Length - 1

                    RaiseEvent UvozPodatakNapred()

                    For j = 1 To MojSet.Tables(DvijeTablice(k)).Columns.Count - 7
                        dbKomanda.Parameters(j - 1).Value = ListaRedaka(i).Item(j)
                    Next

                    StatusString = ListaRedaka(i)("Akcija").ToString

                    'ovisi o tipu operacije
                    Select Case StatusString
                        Case "0" 'insert
                            dbKomanda.CommandText = Insert
                            NoviID = dbKomanda.ExecuteScalar
                            ' These NoviID values belong to Partneri, Normativ and NormativPravi,
                            ' the table names that the child steps later pass to UvozDajNoviID.
                            ListaRedaka(i)("NoviID") = NoviID

                        Case "1" 'update
                            dbKomanda.CommandText = Update
                            dbKomanda.ExecuteNonQuery()

                        Case "2" 'insert ponovo
                            dbKomanda.CommandText = Insert
                            NoviID = dbKomanda.ExecuteScalar
                            ListaRedaka(i)("NoviID") = NoviID

                    End Select

                Next

            End If


        Next

    End Function

    'fja za uvoz kontakata (zasebno)
    Private Function UvozOsnovnihPartneriKontakti(ByVal dbKomanda As SQLiteCommand) As Byte

        ' The insert leaves out ID, so @ID is read only by the update statement.
        Dim Insert As String = "INSERT INTO PartneriKontakti (Ime, Email, Telefoni, IDPartner) VALUES (@Ime, @Email, @Telefoni, @IDPartner)"
        Dim Update As String = "UPDATE PartneriKontakti SET Ime=@Ime, Email=@Email, Telefoni = @Telefoni, IDPartner=@IDPartner WHERE ID = @ID"

        Dim ListaRedakaKontakti As DataRow()
        ' A partner is chosen if its Akcija is 0 to 2 or its RowStatus is -2. Contacts are visited
        ' only through these partners.
        Dim Partneri As DataRow() = MojSet.Tables("Partneri").Select("(Akcija > -1 AND Akcija < 3) OR RowStatus = -2")

        Dim k, i As Integer

        RaiseEvent UvozTablicaNapred("PartneriKontakti")

        If Partneri.Length > 0 Then

            ' Parameters are added once for all partners, in the order ID, Ime, Email, Telefoni,
            ' IDPartner. The positional writes Item(0) to Item(4) below depend on this order.
            With dbKomanda.Parameters
                .Clear()
                .Add("@ID", DbType.Int32)
                .Add("@Ime", DbType.String)
                .Add("@Email", DbType.String)
                .Add("@Telefoni", DbType.String)
                .Add("@IDPartner", DbType.Int32)
            End With

            ' The total counts every contact with Akcija 0 to 2, whichever partner it belongs to.
            RaiseEvent UvozPodatakaUkupno(MojSet.Tables("PartneriKontakti").Select("Akcija > -1 AND Akcija < 3").Length)

            'petlja za unos partnera
            For k = 0 To Partneri.Length - 1

                'zapiši kontakte
                ListaRedakaKontakti = MojSet.Tables("PartneriKontakti").Select("IDPartner = " + Partneri(k)("ID").ToString())

                ' Contacts are matched on the partner's staged ID, because IDPartner in the
                ' DataSet still holds that staged value.
                If ListaRedakaKontakti.Length > 0 Then

                    For i = 0 To ListaRedakaKontakti.Length - 1

                        Select Case ListaRedakaKontakti(i)("Akcija").ToString()
                            Case "0", "2"
                                dbKomanda.CommandText = Insert
                            Case "1"
                                dbKomanda.CommandText = Update
                            Case Else
                                ' Any other Akcija skips the contact before the progress event, so
                                ' skipped rows do not advance progress.
                                Continue For
                        End Select

                        RaiseEvent UvozPodatakNapred()

                        With dbKomanda.Parameters
                            ' @ID is filled only for updates. On an insert it may keep a previous
                            ' contact's value, which the insert text never reads.
                            If ListaRedakaKontakti(i)("Akcija").ToString() = "1" Then
                                .Item(0).Value = ListaRedakaKontakti(i)("ID")
                            End If
                            .Item(1).Value = ListaRedakaKontakti(i)("Ime")
                            .Item(2).Value = ListaRedakaKontakti(i)("Email")
                            .Item(3).Value = ListaRedakaKontakti(i)("Telefoni")
                            ' IDPartner is not written as staged but passed through UvozDajNoviID
                            ' with the table name Partneri.
                            .Item(4).Value = UvozDajNoviID("Partneri", CInt(ListaRedakaKontakti(i)("IDPartner")))
                        End With

                        dbKomanda.ExecuteNonQuery()

                    Next

                End If

            Next

        End If


    End Function


    'fja koja uvozi osnovne i njene podatkovne tablice (Partneri npr.)
    'normativ i normativPravi
    Private Function UvozOsnovnihSaPodTablicom_UnosPodTablice(ByVal dbKomanda As SQLiteCommand) As Byte

        'treba svaki put posebno unostiti osnovne i pod tablice, za razliku od šifarnika, koji se mogu u isto vrijeme 
        Dim Tablice As String() = {"Normativ", "NormativPravi"}
        ' For Normativ and then NormativPravi, writes the item rows of each selected header into
        ' the matching items table, one header at a time.
        Dim DbTablica As String
        Dim ListaReakaNormativArtikli, ListaRedakaNormativ As DataRow()
        Dim p As Integer
        Dim i, k As Integer
        Dim insertNormativ As String
        Dim sp As SQLiteParameterCollection

        insertNormativ = String.Empty

        'za svaku od 2 tablice normativ i normativPravi, dohvati podatke
        For k = 0 To Tablice.Length - 1

            'uzmi redke normativa
            ListaRedakaNormativ = MojSet.Tables(Tablice(k)).Select("(Akcija > -1 AND Akcija < 3) OR RowStatus = -2")

            'ako ima nešto
            If ListaRedakaNormativ.Length > 0 Then

                'u novoj bazi ID povezuje tablice, ime mi tablica nije bitno, već ID
                Select Case Tablice(k)
                    ' The items table name is also used as the DataTable name in MojSet. The
                    ' NormativPravi insert has no Rabat column.
                    Case "Normativ"

                        DbTablica = "NormativArtikli"
                        insertNormativ = "INSERT INTO " + DbTablica + " (IDNormativ, IDArtikal, Artikal, Kolicina, Rabat, rbr) VALUES (@IDNormativ, @IDArtikal, @Artikal, @Kolicina, @Rabat, @rbr)"

                    Case "NormativPravi"

                        DbTablica = "NormativPraviArtikli"
                        insertNormativ = "INSERT INTO " + DbTablica + " (IDNormativ, IDArtikal, Artikal, Kolicina, rbr) VALUES (@IDNormativ, @IDArtikal, @Artikal, @Kolicina, @rbr)"

                End Select

                'petlja za normativ (redci)
                For p = 0 To ListaRedakaNormativ.Length - 1

                    ' Items are found by the header's staged ID. A header with no staged items
                    ' writes nothing and deletes nothing, so any items it already has in the
                    ' database stay as they are.
                    ListaReakaNormativArtikli = MojSet.Tables(DbTablica).Select("IDNormativ = " + ListaRedakaNormativ(p)("ID").ToString)

                    'prođi kroz redke
                    If ListaReakaNormativArtikli.Length > 0 Then

                        'prvo sve to obriši ako je normativ obrisan
                        If ListaRedakaNormativ(p)("Akcija").ToString = "1" Then
                            ' When the header's Akcija is 1, its database items with IDNormativ
                            ' equal to the header's own ID are deleted before the reinsert. An
                            ' updated header therefore ends with exactly its staged items, keyed
                            ' the same way as the header update's WHERE ID = @ID.
                            dbKomanda.CommandText = "DELETE FROM " + DbTablica + " WHERE IDNormativ = @IDNormativ"
                            dbKomanda.Parameters.Clear()
                            dbKomanda.Parameters.AddWithValue("@IDNormativ", ListaRedakaNormativ(p)("ID"))
                            dbKomanda.ExecuteNonQuery()
                        End If

                        dbKomanda.CommandText = insertNormativ

                        ' Parameters are re-added for every header because the delete above clears
                        ' them and leaves only @IDNormativ.
                        sp = dbKomanda.Parameters
                        sp.Clear()
                        sp.Add("@IDNormativ", DbType.Int32)
                        sp.Add("@IDArtikal", DbType.Int32)
                        sp.Add("@Artikal", DbType.Byte)
                        sp.Add("@Kolicina", DbType.Decimal)
                        sp.Add("@Rabat", DbType.Decimal)
                        sp.Add("@rbr", DbType.Int32)

                        sp = Nothing

                        For i = 0 To ListaReakaNormativArtikli.Length - 1

                            With dbKomanda.Parameters

                                ' The header key is passed through UvozDajNoviID with the header
                                ' table's name. The item key goes through Artikli when Artikal is
                                ' "1" and through Usluge otherwise.
                                .Item("@IDNormativ").Value = UvozDajNoviID(Tablice(k), CInt(ListaReakaNormativArtikli(i)("IDNormativ")))
                                If ListaReakaNormativArtikli(i)("Artikal").ToString = "1" Then
                                    .Item("@IDArtikal").Value = UvozDajNoviID("Artikli", CInt(ListaReakaNormativArtikli(i)("IDArtikal")))
                                Else
                                    .Item("@IDArtikal").Value = UvozDajNoviID("Usluge", CInt(ListaReakaNormativArtikli(i)("IDArtikal")))
                                End If
                                .Item("@Kolicina").Value = ListaReakaNormativArtikli(i)("Kolicina")
                                .Item("@Artikal").Value = ListaReakaNormativArtikli(i)("Artikal")
                                ' Rabat is set only for NormativArtikli. For NormativPraviArtikli
                                ' the @Rabat parameter stays empty, and that insert does not
                                ' reference it.
                                If DbTablica = "NormativArtikli" Then
                                    .Item("@Rabat").Value = ListaReakaNormativArtikli(i)("Rabat")
                                End If
                                .Item("@rbr").Value = ListaReakaNormativArtikli(i)("rbr")

                            End With

                            dbKomanda.ExecuteNonQuery()

                        Next

                    End If

                Next

            End If

        Next

    End Function


End Class
