' Builds an in-memory DataSet of the rows in the attached BB database that differ from the main
' database, then classifies each of those rows against the main database. InicijalizirajTablice
' must run first: it creates the DataSet, reads each table's schema and then its rows, and calls
' DodajTipoveZaRelacije between those two passes. DodajRelacije links the loaded tables using the
' descriptions in _TabliceRelacije. The Provijera routines share one SQLiteCommand, looking up
' each incoming row by a key column such as a rate, code, account, name or first name. Each
' routine writes its verdict into the row's NoviID, OpisStatus, RowStatus, Akcija and Prikaz
' columns.
Imports System.Data.SQLite
Imports System.ComponentModel
Partial Public Class SinkronizacijaBaze
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Adds one DataRelation for each row of _TabliceRelacije whose TablicaParent names a table in
    ''' _MojSet. A relation that fails is reported and skipped, and the loop goes on with the rest.
    ''' No return value is assigned, so the result is always 0.
    ''' </summary>
    Private Function DodajRelacije() As Byte
        Dim arrRelacije() As DataRow
        Dim MojeRelacije As DataRelation
        For i As Int32 = 0 To _MojSet.Tables.Count - 1
            ' The table name is placed inside quotes in a DataTable.Select filter expression. The
            ' result holds every relation in which this table is the parent.
            arrRelacije = _TabliceRelacije.Select("TablicaParent = '" & _MojSet.Tables(i).TableName & "'")
            If arrRelacije.Length > 0 Then
                For j As Int32 = 0 To arrRelacije.Length - 1
                    Try
                        ' The child key column is made Int32 before the relation is created.
                        ' DataColumn.DataType can only be changed while the column holds no data;
                        ' otherwise the exception goes to the Catch and the relation is not added.
                        _MojSet.Tables(arrRelacije(j)("TablicaChild").ToString).Columns(arrRelacije(j)("ChildField").ToString).DataType = GetType(Int32)
                        ' Adding a relation from two columns also creates a unique constraint on
                        ' the parent column and a foreign key constraint on the child column. The
                        ' delete rule below relies on that constraint.
                        MojeRelacije = _MojSet.Relations.Add(_MojSet.Tables(arrRelacije(j)("TablicaParent").ToString).Columns(arrRelacije(j)("ParentField").ToString), _MojSet.Tables(arrRelacije(j)("TablicaChild").ToString).Columns(arrRelacije(j)("ChildField").ToString))
                        ' An empty Vrsta keeps the foreign key's default delete rule, Cascade. "1"
                        ' makes deleted parents reset children to the column default, and any
                        ' other non-empty value sets them to null.
                        If arrRelacije(j)("Vrsta").ToString.Length > 0 Then
                            If arrRelacije(j)("Vrsta").ToString = "1" Then
                                MojeRelacije.ChildKeyConstraint.DeleteRule = Rule.SetDefault
                            Else
                                MojeRelacije.ChildKeyConstraint.DeleteRule = Rule.SetNull
                            End If
                        End If
                    Catch ex As Exception
                        ' The message names both tables and both fields, so the bad row in
                        ' _TabliceRelacije can be found. Processing then resumes with the next
                        ' relation.
                        MsgBox(ex.Message & vbNewLine & "Tablica parent = " & arrRelacije(j)("TablicaParent").ToString & vbNewLine & "Field = " & arrRelacije(j)("ParentField").ToString & vbNewLine & "Tablica child = " & arrRelacije(j)("TablicaChild").ToString & vbNewLine & "Field = " & arrRelacije(j)("ChildField").ToString)
                    End Try
                Next
                ' arrRelacije(0) always names the current table, so this only converts a Datum
                ' column on tables that are the parent of at least one relation. Tables with no
                ' relations keep their loaded Datum type.
                If _MojSet.Tables(arrRelacije(0)("TablicaParent").ToString).Columns.Contains("Datum") Then _MojSet.Tables(arrRelacije(0)("TablicaParent").ToString).Columns("Datum").DataType = GetType(DateTime)
            End If
        Next
    End Function

    ''' <summary>
    ''' Creates a fresh DataSet and two lookup tables, then loads rows through dbKomanda. The
    ''' command must be on a connection where the comparison database is attached under the schema
    ''' name BB.
    ''' </summary>
    Private Function InicijalizirajTablice(ByVal dbKomanda As SQLiteCommand) As Byte
        Dim dbCitac As SQLiteDataReader
        ' Every call replaces _MojSet, so any relations or rows from an earlier call are dropped.
        _MojSet = New DataSet("Baza")
        ' The two lookup tables stay outside _MojSet, so the table loops below never touch them.
        _TablicaPartneriZaFilter = New DataTable("PartneriZaFilter")
        With _TablicaPartneriZaFilter.Columns
            .Add("ID", GetType(Int32))
            .Add("Naziv", GetType(String))
        End With
        _TablicaPoreziZaFilter = New DataTable("PoreziZaFilter")
        With _TablicaPoreziZaFilter.Columns
            .Add("ID", GetType(Int32))
            .Add("Naziv", GetType(String))
        End With
        ' Constraints are switched off before any table is added, so keys from FillSchema and
        ' relations added later do not reject rows while they are loaded or changed.
        _MojSet.EnforceConstraints = False

        Dim Tablice As DataTable = New DataTable("Tablice")
        With Tablice.Columns
            .Add("Naziv", GetType(String))
        End With
        Dim dbRedak As DataRow = Nothing

        RaiseEvent ProgresOpis("Učitavam osnovne tablice")
        ' Values are copied by position, so the SELECT column order (ID, then Naziv) must match
        ' the order in which the columns were added above.
        dbKomanda.CommandText = "SELECT ID, Naziv FROM BB.Partneri"
        dbCitac = dbKomanda.ExecuteReader
        With dbCitac
            While .Read()
                dbRedak = _TablicaPartneriZaFilter.NewRow
                For i As Int32 = 0 To .FieldCount - 1
                    dbRedak(i) = .Item(i)
                Next
                _TablicaPartneriZaFilter.Rows.Add(dbRedak)
            End While
            ' The same command object is reused for every query, so each reader is closed before
            ' the command text is replaced.
            .Close()
        End With
        dbKomanda.CommandText = "SELECT ID, Naziv FROM BB.Porezi"
        dbCitac = dbKomanda.ExecuteReader
        With dbCitac
            While .Read()
                dbRedak = _TablicaPoreziZaFilter.NewRow
                For i As Int32 = 0 To .FieldCount - 1
                    dbRedak(i) = .Item(i)
                Next
                _TablicaPoreziZaFilter.Rows.Add(dbRedak)
            End While
            .Close()
        End With

        RaiseEvent ProgresOpis("Učitavam tablice")
        ' The unqualified sqlite_master lists the main database's tables, so the table names come
        ' from main, not from BB. Internal sqlite tables and tables whose names start with XP are
        ' left out.
        dbKomanda.CommandText = "SELECT name  FROM SQLITE_MASTER where type='table' AND name NOT LIKE('sqlite%') AND name NOT LIKE('XP%') ORDER BY name"
        dbCitac = dbKomanda.ExecuteReader
        With dbCitac
            While .Read()
                ' Each table starts empty and gets its columns from FillSchema below.
                _MojSet.Tables.Add(.Item(0).ToString)
            End While
            .Close()
        End With
        RaiseEvent ProgresOpis("Učitavam podatke")
        For i As Int32 = 0 To _MojSet.Tables.Count - 1

            ' Any database table whose name contains "Filter" gets neither a schema nor data, and
            ' stays an empty table in _MojSet.
            If Not _MojSet.Tables(i).TableName.Contains("Filter") Then
                ' EXCEPT returns the BB rows that have no identical row, including rowid, in the
                ' main table. For example, if BB holds rowids 1–3 and main holds 1 and a changed
                ' 2, rows 2 and 3 are returned. Both tables need the same number of columns.
                ' Embedded double quotes in the name are doubled so it stays a valid quoted
                ' identifier.
                dbKomanda.CommandText = "SELECT rowid AS RowID,* FROM BB.""" & _MojSet.Tables(i).TableName.Replace("""", """""") & """ EXCEPT SELECT  rowid AS RowID,* FROM """ & _MojSet.Tables(i).TableName.Replace("""", """""") & """"

                Dim adapter As New SQLiteDataAdapter(dbKomanda)

                ' The first pass reads only column definitions and keys. No rows exist yet when
                ' DodajTipoveZaRelacije runs.
                adapter.FillSchema(_MojSet.Tables(i), SchemaType.Source)
            End If
        Next
        ' This call sits after every table has a schema and before any table has rows.
        DodajTipoveZaRelacije()
        For i As Int32 = 0 To _MojSet.Tables.Count - 1
            If Not _MojSet.Tables(i).TableName.Contains("Filter") Then
                dbKomanda.CommandText = "SELECT rowid AS RowID,* FROM BB.""" & _MojSet.Tables(i).TableName.Replace("""", """""") & """ EXCEPT SELECT  rowid AS RowID,* FROM """ & _MojSet.Tables(i).TableName.Replace("""", """""") & """"

                Dim adapter As New SQLiteDataAdapter(dbKomanda)

                ' The second pass runs the same query and loads only the differing BB rows into
                ' the prepared tables.
                adapter.Fill(_MojSet.Tables(i))
            End If
        Next
    End Function
    ''' <summary>
    ''' Matches each incoming Porezi row to a main-database row with the same Stopa and Stopa1, then
    ''' records which columns differ. The table must already have NoviID, OpisStatus, RowStatus,
    ''' Akcija and Prikaz columns.
    ''' </summary>
    Private Function ProvijeraPoreza(ByVal dbKomanda As SQLiteCommand) As Byte
        With dbKomanda.Parameters
            .Clear()
            .Add("@Stopa", DbType.Decimal)
            .Add("@Stopa1", DbType.Decimal)

        End With
        Dim dbCitac As SQLiteDataReader

        For i As Int32 = 0 To MojSet.Tables("Porezi").Rows.Count - 1
            Dim Postoji As Boolean = False
            Dim ID As Object
            ' NoviID starts as the incoming ID and is replaced only when a row with matching rates
            ' is found.
            MojSet.Tables("Porezi").Rows(i)("NoviID") = MojSet.Tables("Porezi").Rows(i)("ID")
            With dbKomanda
                ' The unqualified table name resolves to the main database before the attached BB
                ' one.
                .CommandText = "SELECT ID FROM Porezi WHERE Stopa = @Stopa AND Stopa1=@Stopa1"
                Dim Opis As String = String.Empty
                With .Parameters
                    .Item("@Stopa").Value = MojSet.Tables("Porezi").Rows(i)("Stopa")
                    .Item("@Stopa1").Value = MojSet.Tables("Porezi").Rows(i)("Stopa1")
                End With
                ID = .ExecuteScalar

                ' ExecuteScalar gives Nothing when no row matches and DBNull when the matching ID
                ' is null. Neither case counts as a match. Unlike the code-based checks, a match
                ' that returns the row's own ID still sets Postoji.
                If (ID IsNot Nothing AndAlso ID.Equals(System.DBNull.Value) = False) Then
                    Postoji = True
                    MojSet.Tables("Porezi").Rows(i)("NoviID") = ID
                End If
                ' NoviID is used as a rowid, so ID values are treated as rowids of the main table.
                .CommandText = "SELECT  rowid AS RowID,* FROM Porezi WHERE rowid = " & CLng(MojSet.Tables("Porezi").Rows(i)("NoviID")).ToString
                dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                If dbCitac.Read() Then
                    ' Position 0 is RowID in both the reader and the DataTable, so comparison
                    ' starts at 1. The first FieldCount columns of the DataTable must be in the
                    ' reader's order. Values are compared as ToString text, so the same number
                    ' written differently counts as a change.
                    For j As Int32 = 1 To dbCitac.FieldCount - 1
                        If dbCitac.GetName(j) <> "ID" AndAlso MojSet.Tables("Porezi").Rows(i)(j).ToString <> dbCitac(j).ToString Then
                            Opis = Opis & vbNewLine & MojSet.Tables("Porezi").Columns(j).ColumnName
                        End If
                    Next
                    MojSet.Tables("Porezi").Rows(i)("OpisStatus") = Opis
                    ' Worked example: incoming ID 5 with rates 25/0 matches main ID 3, and only
                    ' Naziv differs. Opis is then a newline followed by "Naziv", giving Prikaz 1,
                    ' Akcija 2 and RowStatus 2. With no differences the result is Prikaz -1 and
                    ' Akcija 3.
                    If Postoji Then
                        If Opis.Length = 0 Then
                            MojSet.Tables("Porezi").Rows(i)("Prikaz") = -1
                            MojSet.Tables("Porezi").Rows(i)("Akcija") = 3
                        Else
                            MojSet.Tables("Porezi").Rows(i)("Prikaz") = 1
                            MojSet.Tables("Porezi").Rows(i)("Akcija") = 2
                        End If
                        MojSet.Tables("Porezi").Rows(i)("RowStatus") = 2
                    Else
                        MojSet.Tables("Porezi").Rows(i)("RowStatus") = 1
                        MojSet.Tables("Porezi").Rows(i)("Akcija") = 1
                        MojSet.Tables("Porezi").Rows(i)("Prikaz") = 1
                    End If
                Else
                    ' No main row has this rowid, so OpisStatus stays empty and both statuses are
                    ' 0.
                    MojSet.Tables("Porezi").Rows(i)("OpisStatus") = Opis
                    MojSet.Tables("Porezi").Rows(i)("RowStatus") = 0
                    MojSet.Tables("Porezi").Rows(i)("Akcija") = 0
                    MojSet.Tables("Porezi").Rows(i)("Prikaz") = 1
                End If

                dbCitac.Close()
            End With
        Next
        ' Clearing the parameters leaves the shared command free of this routine's parameters for
        ' the next caller.
        dbKomanda.Parameters.Clear()
    End Function
    ''' <summary>
    ''' Applies the same classification to five tables, using the Sifra column as the key. The table
    ''' names are fixed, so they are joined into the SQL text directly.
    ''' </summary>
    Private Function ProvijeraPoSifri(ByVal dbKomanda As SQLiteCommand) As Byte
        With dbKomanda.Parameters
            .Clear()
            .Add("@Sifra", DbType.String)
        End With
        Dim dbCitac As SQLiteDataReader
        Dim setNaziva() As String = New String() {"Artikli", "Usluge", "Valute", "NormativPravi", "Normativ"}
        For k As Int32 = 0 To setNaziva.Length - 1
            ' Each row starts with NoviID equal to its own ID. The lookup below can redirect it to
            ' another main row that has the same Sifra.
            For i As Int32 = 0 To MojSet.Tables(setNaziva(k)).Rows.Count - 1
                Dim Postoji As Boolean = False
                MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = MojSet.Tables(setNaziva(k)).Rows(i)("ID")
                With dbKomanda
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE Sifra = @Sifra "
                    Dim Opis As String = String.Empty
                    With .Parameters
                        .Item("@Sifra").Value = MojSet.Tables(setNaziva(k)).Rows(i)("Sifra")
                    End With
                    ' SingleRow means that when several main rows share the code, only the first
                    ' one returned is used.
                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read() Then
                        ' A code found on the row's own ID does not count as a match, so Postoji
                        ' is set only when the code belongs to a different ID.
                        If dbCitac.Item("ID").ToString <> MojSet.Tables(setNaziva(k)).Rows(i)("ID").ToString Then
                            MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = dbCitac.Item("ID")
                            Postoji = True
                        End If
                    End If
                    dbCitac.Close()
                    ' Reads either the code-matched row or, when there was no redirect, the main
                    ' row with the incoming row's own rowid. The columns are then compared as in
                    ' ProvijeraPoreza.
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE rowid = " & CLng(MojSet.Tables(setNaziva(k)).Rows(i)("NoviID")).ToString

                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read Then
                        For j As Int32 = 1 To dbCitac.FieldCount() - 1
                            If dbCitac.GetName(j) <> "ID" AndAlso MojSet.Tables(setNaziva(k)).Rows(i)(j).ToString <> dbCitac(j).ToString Then
                                Opis = Opis & vbNewLine & MojSet.Tables(setNaziva(k)).Columns(j).ColumnName
                            End If
                        Next
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        ' Matched on code: no differences gives Prikaz -1 and Akcija 3. Otherwise
                        ' Akcija is 2 when the differing names include "Sifra" and 1 when they do
                        ' not. RowStatus is 2 either way.
                        If Postoji Then
                            If Opis.Length = 0 Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = -1
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 3
                            Else
                                ' Contains checks a substring, so any differing column whose name
                                ' contains "Sifra" also gives Akcija 2.
                                If Opis.Contains("Sifra") Then
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                                Else
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                                End If
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                            End If
                            MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 2
                        Else
                            ' Worked example: incoming ID 10 with code A1, no A1 in main, and main
                            ' rowid 10 holding code B7. Opis then contains "Sifra", so RowStatus
                            ' is 1 and Akcija is 2.
                            MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 1
                            If Opis.Contains("Sifra") Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                            Else
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                            End If
                            MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                        End If
                    Else
                        ' No main row has this rowid, so the row is marked 0/0 and shown.
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                    End If
                    dbCitac.Close()
                End With
            Next
        Next
        dbKomanda.Parameters.Clear()
    End Function
    ''' <summary>
    ''' Applies the same code-match rules to the Zirac table, using the Ziro column as the key. An
    ''' account that is found on a different ID redirects NoviID to that ID.
    ''' </summary>
    Private Function ProvijeraZiro(ByVal dbKomanda As SQLiteCommand) As Byte
        With dbKomanda.Parameters
            .Clear()
            .Add("@Ziro", DbType.String)
        End With
        Dim dbCitac As SQLiteDataReader
        Dim setNaziva() As String = New String() {"Zirac"}
        For k As Int32 = 0 To setNaziva.Length - 1
            For i As Int32 = 0 To MojSet.Tables(setNaziva(k)).Rows.Count - 1
                Dim Postoji As Boolean = False

                MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = MojSet.Tables(setNaziva(k)).Rows(i)("ID")
                With dbKomanda
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE Ziro = @Ziro "
                    Dim Opis As String = String.Empty
                    With .Parameters
                        .Item("@Ziro").Value = MojSet.Tables(setNaziva(k)).Rows(i)("Ziro")
                    End With
                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read() Then
                        ' As with Sifra, an account found on the row's own ID does not count as a
                        ' match.
                        If dbCitac.Item("ID").ToString <> MojSet.Tables(setNaziva(k)).Rows(i)("ID").ToString Then
                            MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = dbCitac.Item("ID")
                            Postoji = True
                        End If
                    End If
                    dbCitac.Close()
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE rowid = " & CLng(MojSet.Tables(setNaziva(k)).Rows(i)("NoviID")).ToString

                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read Then
                        For j As Int32 = 1 To dbCitac.FieldCount() - 1
                            If dbCitac.GetName(j) <> "ID" AndAlso MojSet.Tables(setNaziva(k)).Rows(i)(j).ToString <> dbCitac(j).ToString Then
                                Opis = Opis & vbNewLine & MojSet.Tables(setNaziva(k)).Columns(j).ColumnName
                            End If
                        Next
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        If Postoji Then
                            If Opis.Length = 0 Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = -1
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 3
                            Else
                                ' Substring test: any differing column whose name contains "Ziro"
                                ' gives Akcija 2.
                                If Opis.Contains("Ziro") Then
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                                Else
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                                End If
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                            End If
                            MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 2
                        Else
                            ' No match on account, but the same rowid exists: RowStatus 1, with
                            ' Akcija chosen by the same "Ziro" test.
                            MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 1
                            If Opis.Contains("Ziro") Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                            Else
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                            End If
                            MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                        End If
                    Else
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                    End If
                    dbCitac.Close()
                End With
            Next
        Next
        ' Leaves the shared command with no parameters.
        dbKomanda.Parameters.Clear()
    End Function

    ''' <summary>
    ''' Applies the same rules to six tables, using Naziv as the key. Matching is exact text
    ''' equality in SQLite, so names that differ only in case or spacing do not match.
    ''' </summary>
    Private Function ProvijeraPoNazivu(ByVal dbKomanda As SQLiteCommand) As Byte
        With dbKomanda.Parameters
            .Clear()
            .Add("@Naziv", DbType.String)
        End With

        'Partneri Grupe Mjere GrupePartnera Skladista Vozila
        Dim dbCitac As SQLiteDataReader
        Dim setNaziva() As String = New String() {"Partneri", "Grupe", "Mjere", "GrupePartnera", "Skladista", "Vozila"}
        For k As Int32 = 0 To setNaziva.Length - 1
            For i As Int32 = 0 To MojSet.Tables(setNaziva(k)).Rows.Count - 1
                Dim Postoji As Boolean = False

                MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = MojSet.Tables(setNaziva(k)).Rows(i)("ID")
                With dbKomanda
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE Naziv = @Naziv "
                    Dim Opis As String = String.Empty
                    With .Parameters
                        .Item("@Naziv").Value = MojSet.Tables(setNaziva(k)).Rows(i)("Naziv")
                    End With
                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read() Then
                        ' A name found on a different ID redirects NoviID and sets Postoji. A name
                        ' found on the row's own ID does not.
                        If dbCitac.Item("ID").ToString <> MojSet.Tables(setNaziva(k)).Rows(i)("ID").ToString Then
                            MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = dbCitac.Item("ID")
                            Postoji = True
                        End If
                    End If
                    dbCitac.Close()
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE rowid = " & CLng(MojSet.Tables(setNaziva(k)).Rows(i)("NoviID")).ToString

                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read Then
                        For j As Int32 = 1 To dbCitac.FieldCount() - 1
                            If dbCitac.GetName(j) <> "ID" AndAlso MojSet.Tables(setNaziva(k)).Rows(i)(j).ToString <> dbCitac(j).ToString Then
                                Opis = Opis & vbNewLine & MojSet.Tables(setNaziva(k)).Columns(j).ColumnName
                            End If
                        Next
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        If Postoji Then
                            If Opis.Length = 0 Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = -1
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 3
                            Else
                                ' Substring test: any differing column whose name contains "Naziv"
                                ' gives Akcija 2.
                                If Opis.Contains("Naziv") Then
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                                Else
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                                End If
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                            End If
                            MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 2
                        Else
                            ' No name match, but the same rowid exists: RowStatus 1, and Akcija is
                            ' 2 when a Naziv column differs, otherwise 1.
                            MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 1
                            If Opis.Contains("Naziv") Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                            Else
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                            End If
                            MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                        End If
                    Else
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                    End If
                    dbCitac.Close()
                End With
            Next
        Next
        ' Leaves the shared command with no parameters.
        dbKomanda.Parameters.Clear()
    End Function
    ''' <summary>
    ''' Applies the rules to Operateri and PartneriKontakti, using Ime as the key. A differing
    ''' IDPartner column takes priority and forces RowStatus 0 and Akcija 0.
    ''' </summary>
    Private Function ProvijeraPoImenu(ByVal dbKomanda As SQLiteCommand) As Byte
        With dbKomanda.Parameters
            .Clear()
            .Add("@Ime", DbType.String)
        End With

        Dim dbCitac As SQLiteDataReader
        Dim setNaziva() As String = New String() {"Operateri", "PartneriKontakti"}
        For k As Int32 = 0 To setNaziva.Length - 1
            For i As Int32 = 0 To MojSet.Tables(setNaziva(k)).Rows.Count - 1
                Dim Postoji As Boolean = False

                MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = MojSet.Tables(setNaziva(k)).Rows(i)("ID")
                With dbKomanda
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE Ime = @Ime "
                    Dim Opis As String = String.Empty
                    With .Parameters
                        .Item("@Ime").Value = MojSet.Tables(setNaziva(k)).Rows(i)("Ime")
                    End With
                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read() Then
                        ' Only a first-name match on a different ID counts, the same as the other
                        ' key lookups.
                        If dbCitac.Item("ID").ToString <> MojSet.Tables(setNaziva(k)).Rows(i)("ID").ToString Then
                            MojSet.Tables(setNaziva(k)).Rows(i)("NoviID") = dbCitac.Item("ID")
                            Postoji = True
                        End If
                    End If
                    dbCitac.Close()
                    .CommandText = "SELECT  rowid AS RowID,* FROM " & setNaziva(k) & " WHERE rowid = " & CLng(MojSet.Tables(setNaziva(k)).Rows(i)("NoviID")).ToString

                    dbCitac = .ExecuteReader(CommandBehavior.SingleRow)
                    If dbCitac.Read Then
                        For j As Int32 = 1 To dbCitac.FieldCount() - 1
                            If dbCitac.GetName(j) <> "ID" AndAlso MojSet.Tables(setNaziva(k)).Rows(i)(j).ToString <> dbCitac(j).ToString Then
                                Opis = Opis & vbNewLine & MojSet.Tables(setNaziva(k)).Columns(j).ColumnName
                            End If
                        Next
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        If Postoji Then
                            If Opis.Length = 0 Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = -1
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 3
                                ' Unlike the other routines, RowStatus is set inside each branch
                                ' here, because the IDPartner case needs 0 instead of 2.
                                MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 2
                            Else
                                ' IDPartner is tested before Ime. A row whose partner link differs
                                ' is marked 0/0 even when Ime also differs.
                                If Opis.Contains("IDPartner") Then
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 0
                                    MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 0
                                Else
                                    If Opis.Contains("Ime") Then
                                        MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                                    Else
                                        MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                                    End If
                                    MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 2
                                End If
                                MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                            End If

                        Else
                            ' Without a name match, the same IDPartner rule applies first.
                            ' Otherwise RowStatus is 1, and Akcija is 2 if Ime differs and 1 if
                            ' not.
                            If Opis.Contains("IDPartner") Then
                                MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 0
                                MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 0
                            Else
                                MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 1
                                If Opis.Contains("Ime") Then
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 2
                                Else
                                    MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 1
                                End If
                            End If
                            MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                        End If
                    Else
                        ' No main row has this rowid, so the row is marked 0/0 and shown, as in
                        ' the other routines.
                        MojSet.Tables(setNaziva(k)).Rows(i)("OpisStatus") = Opis
                        MojSet.Tables(setNaziva(k)).Rows(i)("RowStatus") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Akcija") = 0
                        MojSet.Tables(setNaziva(k)).Rows(i)("Prikaz") = 1
                    End If
                    dbCitac.Close()
                End With
            Next
        Next
        ' Leaves the shared command with no parameters.
        dbKomanda.Parameters.Clear()
    End Function
End Class
