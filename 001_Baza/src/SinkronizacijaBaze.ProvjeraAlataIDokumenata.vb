' Checks rows held in the MojSet DataSet against the SQLite database behind a shared
' SQLiteCommand. Each local row gets the names of the columns that differ in OpisStatus, plus the
' codes RowStatus, Akcija and Prikaz. Each check that takes dbKomanda adds its own parameters,
' rewrites CommandText for every query, closes each reader before the next ExecuteReader, and
' clears or removes its parameters at the end so the next check can add its own. Comparisons are
' positional: queries select "rowid AS RowID,*", reader column 0 is skipped, and reader column n
' is compared with local column n, so local tables must keep that column order.
' ProvijeraNormativiGrupeArtikliNaziv fills the NormativArtikli and NormativPraviArtikli tables
' that ProvijeraMasterDetail then walks to pull in or reveal master rows, and
' ProvijeraMasterDetail ends by building fund paths with the recursive DajImeParentFond.
Imports System.Data.SQLite

Partial Public Class SinkronizacijaBaze
    Implements IDisposable
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "FONDOVI"

    ''' <summary>
    ''' Matches each local fund to a database fund by name and parent, then compares every column
    ''' except ID with the database row whose rowid equals the resulting NoviID. A match under a
    ''' different ID with no other change gives Prikaz -1, Akcija 3, RowStatus 2. A match under a
    ''' different ID with changes gives RowStatus 2 and Prikaz 1. The same ID gives RowStatus 1 and
    ''' Prikaz 1. No database row gives RowStatus 0, Akcija 0, Prikaz 1. Where there are changes,
    ''' Akcija is 2 if Naziv or IDFondParent differs, otherwise 1.
    ''' </summary>
    Private Function ProvijeraFondovi(ByVal dbKomanda As SQLiteCommand) As Byte


        Dim _DataReader As SQLiteDataReader
        Dim JeLiRazlicito As Boolean

        Dim Status As String
        Dim UsporedioVrijednost1 As String

        Dim RowIndex As Integer
        Dim ColIndex As Integer

        ' Parameters are cleared first and declared once, so each loop pass only sets their
        ' values. The Clear at the end leaves the command without parameters for the next check.
        With dbKomanda.Parameters
            .Clear()
            .Add("@Naziv", DbType.String)
            .Add("@IDFondParent", DbType.Int32)
            .Add("@NoviID", DbType.Int64)
        End With


        For RowIndex = 0 To MojSet.Tables("Fondovi").Rows.Count - 1

            JeLiRazlicito = False
            ' NoviID starts as the local ID, so the rowid lookup below targets the same fund
            ' unless a name match replaces it.
            MojSet.Tables("Fondovi").Rows(RowIndex)("NoviID") = MojSet.Tables("Fondovi").Rows(RowIndex)("ID")

            ' Two rows count as the same fund when Naziv and IDFondParent both match. A DBNull
            ' parent is sent as NULL, and NULL = NULL is not true in SQL, so a top-level fund
            ' finds no name match here and keeps its own ID.
            dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM Fondovi WHERE Naziv = @Naziv AND IDFondParent=@IDFondParent"
            Status = String.Empty
            With dbKomanda.Parameters
                .Item("@Naziv").Value = MojSet.Tables("Fondovi").Rows(RowIndex)("Naziv")
                .Item("@IDFondParent").Value = MojSet.Tables("Fondovi").Rows(RowIndex)("IDFondParent")
            End With
            _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)

            If _DataReader.Read = True Then
                ' Only a match under a different ID redirects NoviID. Example: local fund ID 7
                ' named A under parent 2, and a database row ID 12 with the same name and parent,
                ' so NoviID becomes 12 and JeLiRazlicito is set.
                If _DataReader("ID").ToString <> MojSet.Tables("Fondovi").Rows(RowIndex)("ID").ToString Then
                    MojSet.Tables("Fondovi").Rows(RowIndex)("NoviID") = _DataReader("ID")
                    JeLiRazlicito = True
                End If
            End If

            _DataReader.Close()

            ' This second lookup reads the row at rowid = NoviID, so the comparison is made
            ' against the matched database fund, not the row at the local ID.
            dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM Fondovi WHERE rowid = @NoviID"
            dbKomanda.Parameters.Item("@NoviID").Value = MojSet.Tables("Fondovi").Rows(RowIndex)("NoviID")


            _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)

            If _DataReader.Read = True Then
                ' Starting at 1 skips RowID, and ID is skipped too, so a redirected match is not
                ' reported as a change of ID. Status gets one newline-prefixed column name for
                ' each difference; a changed Naziv adds vbNewLine + "Naziv".
                For ColIndex = 1 To _DataReader.FieldCount - 1
                    If _DataReader.GetName(ColIndex) = "ID" Then
                        Continue For
                    End If

                    UsporedioVrijednost1 = MojSet.Tables("Fondovi").Rows(RowIndex)(ColIndex).ToString

                    If UsporedioVrijednost1 <> _DataReader(ColIndex).ToString Then
                        Status = Status + vbNewLine + MojSet.Tables("Fondovi").Columns(ColIndex).ColumnName
                    End If
                Next

                MojSet.Tables("Fondovi").Rows(RowIndex)("OpisStatus") = Status

                If JeLiRazlicito = True Then
                    ' Continuing the example: if fund 12 equals local fund 7 in every other
                    ' column, Status stays empty and the row is hidden with Prikaz -1 and Akcija
                    ' 3.
                    If Status.Length = 0 Then
                        MojSet.Tables("Fondovi").Rows(RowIndex)("Prikaz") = -1
                        MojSet.Tables("Fondovi").Rows(RowIndex)("Akcija") = 3
                    Else
                        ' Contains tests for a substring of the collected names, so any differing
                        ' column whose name includes Naziv or IDFondParent also gives Akcija 2.
                        If Status.Contains("Naziv") Or Status.Contains("IDFondParent") Then
                            MojSet.Tables("Fondovi").Rows(RowIndex)("Akcija") = 2
                        Else
                            MojSet.Tables("Fondovi").Rows(RowIndex)("Akcija") = 1
                        End If
                        MojSet.Tables("Fondovi").Rows(RowIndex)("Prikaz") = 1
                    End If

                    MojSet.Tables("Fondovi").Rows(RowIndex)("RowStatus") = 2

                Else
                    ' The same ID, or no name match: RowStatus 1, with Akcija chosen by the same
                    ' rule. The row is shown even when Status is empty.
                    MojSet.Tables("Fondovi").Rows(RowIndex)("RowStatus") = 1
                    If Status.Contains("Naziv") Or Status.Contains("IDFondParent") Then
                        MojSet.Tables("Fondovi").Rows(RowIndex)("Akcija") = 2
                    Else
                        MojSet.Tables("Fondovi").Rows(RowIndex)("Akcija") = 1
                    End If
                    MojSet.Tables("Fondovi").Rows(RowIndex)("Prikaz") = 1
                End If


            Else
                ' No database row exists at NoviID. Status is still empty here, so OpisStatus is
                ' cleared.
                MojSet.Tables("Fondovi").Rows(RowIndex)("OpisStatus") = Status
                MojSet.Tables("Fondovi").Rows(RowIndex)("RowStatus") = 0
                MojSet.Tables("Fondovi").Rows(RowIndex)("Akcija") = 0
                MojSet.Tables("Fondovi").Rows(RowIndex)("Prikaz") = 1
            End If

            _DataReader.Close()

        Next
        dbKomanda.Parameters.Clear()


    End Function

    ''' <summary>
    ''' Walks up the parent chain in TablicaFondovi, putting each ancestor's name and " &gt; " in
    ''' front. Example: fund C with parent 5 (B, whose parent is 2), and fund 2 (A, with no parent),
    ''' gives "A &gt; B &gt; C". Recursion stops when the parent ID is not found exactly once or
    ''' when the found row's IDFondParent is empty, so the chain has to end for the calls to end.
    ''' </summary>
    Public Function DajImeParentFond(ByVal _IDParent As Integer, ByVal odgovor As String, ByVal TablicaFondovi As DataTable) As String

        Dim Pronadji() As DataRow

        ' Select takes a filter expression, so the numeric ID is spliced into it as text.
        Pronadji = TablicaFondovi.Select("ID = " + _IDParent.ToString)
        If Pronadji.Length = 1 Then
            odgovor = Pronadji(0)("Naziv").ToString + " > " + odgovor
            If Pronadji(0)("IDFondParent").ToString.Length > 0 Then
                odgovor = DajImeParentFond(Pronadji(0)("IDFondParent"), odgovor, TablicaFondovi)
            End If
        End If

        Return odgovor

    End Function

#End Region

    ''' <summary>
    ''' For each table named in _ImenaTablicaAlatiArtikli, reads the database row whose rowid equals
    ''' the local RowID and lists the differing columns in OpisStatus. A difference in a column
    ''' whose name contains IDValuta, IDFond, IDZirac or Datum gives RowStatus 0 and Akcija 0, and
    ''' so does a missing database row; otherwise both are 1. Prikaz is always set to 1.
    ''' </summary>
    Private Function ProvijeraAlatiArtikli(ByVal dbKomanda As SQLiteCommand) As Byte


        Dim _DataReader As SQLiteDataReader

        Dim RowIndex As Integer
        Dim ColumnIndex As Integer
        Dim AlatiArtikliIndex As Integer


        Dim Status As String

        ' The @ID parameter object is kept so each pass only sets its value, and it is removed
        ' again at the end.
        Dim ParametarID As SQLiteParameter = dbKomanda.Parameters.Add("@ID", DbType.Int64)


        For AlatiArtikliIndex = 0 To _ImenaTablicaAlatiArtikli.Length - 1

            For RowIndex = 0 To MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows.Count - 1

                Status = String.Empty


                ' A table name cannot be a bound parameter, so it is joined in from the
                ' DataTable's TableName; only the rowid is bound.
                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM " + MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).TableName + " WHERE rowid = @ID"
                ParametarID.Value = MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("RowID")

                _DataReader = dbKomanda.ExecuteReader
                If _DataReader.Read = True Then

                    For ColumnIndex = 1 To _DataReader.FieldCount - 1

                        ' Compares by position from column 1, skipping RowID, so the local columns
                        ' must follow the order rowid, then the database table's own columns.
                        If MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)(ColumnIndex).ToString <> _DataReader(ColumnIndex).ToString Then
                            Status = Status + vbNewLine + MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Columns(ColumnIndex).ColumnName
                        End If
                    Next

                    MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("OpisStatus") = Status


                    'UREDJUJEMO STATUS I AKCIJU

                    If Status.Contains("IDValuta") Or Status.Contains("IDFond") Or Status.Contains("IDZirac") Then

                        ' Contains matches substrings, so a change in IDFondParent also counts as
                        ' IDFond. A changed reference column and a changed Datum column both end
                        ' in 0; a row with no difference ends in 1.
                        MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("RowStatus") = 0
                        MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("Akcija") = 0

                    ElseIf Status.Contains("Datum") Then
                        MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("RowStatus") = 0
                        MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("Akcija") = 0
                    Else
                        MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("RowStatus") = 1
                        MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("Akcija") = 1
                    End If

                    MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("Prikaz") = 1

                Else
                    MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("OpisStatus") = Status
                    MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("RowStatus") = 0
                    MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("Akcija") = 0
                    MojSet.Tables(_ImenaTablicaAlatiArtikli(AlatiArtikliIndex)).Rows(RowIndex)("Prikaz") = 1

                End If

                _DataReader.Close()

            Next

        Next

        dbKomanda.Parameters.Remove(ParametarID)

    End Function

#Region "NORMATIVI"

    ''' <summary>
    ''' Rebuilds NormativArtikli and NormativPraviArtikli from the database for the Normativ and
    ''' NormativPravi rows now in the DataSet. It then appends Sifra and Naziv columns and fills
    ''' them from BB.Artikli or BB.Usluge. The rows are cleared and refilled, but the columns are
    ''' added with Columns.Add, so a second call on the same DataSet throws DuplicateNameException.
    ''' </summary>
    Private Function ProvijeraNormativiGrupeArtikliNaziv(ByVal dbKomanda As SQLiteCommand) As Byte


        ' Clearing first means the loops below hold only rows for the current masters, with no
        ' duplicates from an earlier load.
        _MojSet.Tables("NormativArtikli").Rows.Clear()
        _MojSet.Tables("NormativPraviArtikli").Rows.Clear()

        Dim i As Integer

        Dim _DataReader As SQLiteDataReader
        Dim _DataRow() As Object

        Dim ParametarID As SQLiteParameter = dbKomanda.Parameters.Add("@ID", DbType.Int64)

        'Treba sve dodati u dataset

        For i = 0 To _MojSet.Tables("Normativ").Rows.Count - 1
            dbKomanda.CommandText = "SELECT rowid AS RowID,* FROM BB.NormativArtikli WHERE IDNormativ=@ID"
            ParametarID.Value = _MojSet.Tables("Normativ").Rows(i)("ID")

            _DataReader = dbKomanda.ExecuteReader

            With _DataReader
                ' The buffer is sized to the reader's column count. GetValues fills it and
                ' Rows.Add assigns the values by position, so the local table must order its
                ' columns as rowid, then the table's own columns.
                ReDim _DataRow(.FieldCount - 1)
                Do While .Read

                    .GetValues(_DataRow)
                    _MojSet.Tables("NormativArtikli").Rows.Add(_DataRow)

                Loop
                .Close()
            End With
        Next


        ' The same load for NormativPravi masters, filling NormativPraviArtikli.
        For i = 0 To _MojSet.Tables("NormativPravi").Rows.Count - 1
            dbKomanda.CommandText = "SELECT rowid AS RowID,* FROM BB.NormativPraviArtikli WHERE IDNormativ=@ID"
            ParametarID.Value = _MojSet.Tables("NormativPravi").Rows(i)("ID")

            _DataReader = dbKomanda.ExecuteReader

            With _DataReader
                ReDim _DataRow(.FieldCount - 1)
                Do While .Read

                    .GetValues(_DataRow)
                    _MojSet.Tables("NormativPraviArtikli").Rows.Add(_DataRow)

                Loop
                .Close()
            End With
        Next


        ' Sifra and Naziv are added after loading, at the end of the column list, and the lookups
        ' below fill them.
        _MojSet.Tables("NormativArtikli").Columns.Add("Sifra", GetType(String))
        _MojSet.Tables("NormativArtikli").Columns.Add("Naziv", GetType(String))

        _MojSet.Tables("NormativPraviArtikli").Columns.Add("Sifra", GetType(String))
        _MojSet.Tables("NormativPraviArtikli").Columns.Add("Naziv", GetType(String))

        For i = 0 To _MojSet.Tables("NormativArtikli").Rows.Count - 1


            dbKomanda.CommandText = "SELECT  Sifra, Naziv FROM "

            ' Artikal picks the source table: "1" reads BB.Artikli and "0" reads BB.Usluge. Only
            ' these two values put a table name into the query.
            Select Case _MojSet.Tables("NormativArtikli").Rows(i)("Artikal").ToString
                Case "1"
                    dbKomanda.CommandText = dbKomanda.CommandText + " BB.Artikli "
                Case "0"
                    dbKomanda.CommandText = dbKomanda.CommandText + " BB.Usluge "
            End Select

            dbKomanda.CommandText = dbKomanda.CommandText + "WHERE ID = @ID"
            ' The lookup uses the ID column, not rowid. When nothing is found, Sifra and Naziv
            ' stay DBNull.
            ParametarID.Value = _MojSet.Tables("NormativArtikli").Rows(i)("IDArtikal")

            _DataReader = dbKomanda.ExecuteReader
            If _DataReader.Read Then
                _MojSet.Tables("NormativArtikli").Rows(i)("Sifra") = _DataReader(0)
                _MojSet.Tables("NormativArtikli").Rows(i)("Naziv") = _DataReader(1)

            End If
            _DataReader.Close()
        Next

        ' The same name lookup for NormativPraviArtikli rows, using their own Artikal and
        ' IDArtikal.
        For i = 0 To _MojSet.Tables("NormativPraviArtikli").Rows.Count - 1


            dbKomanda.CommandText = "SELECT  Sifra, Naziv FROM "

            Select Case _MojSet.Tables("NormativPraviArtikli").Rows(i)("Artikal").ToString
                Case "1"
                    dbKomanda.CommandText = dbKomanda.CommandText + " BB.Artikli "
                Case "0"
                    dbKomanda.CommandText = dbKomanda.CommandText + " BB.Usluge "
            End Select

            dbKomanda.CommandText = dbKomanda.CommandText + "WHERE ID = @ID"
            ParametarID.Value = _MojSet.Tables("NormativPraviArtikli").Rows(i)("IDArtikal")

            _DataReader = dbKomanda.ExecuteReader
            If _DataReader.Read Then
                _MojSet.Tables("NormativPraviArtikli").Rows(i)("Sifra") = _DataReader(0)
                _MojSet.Tables("NormativPraviArtikli").Rows(i)("Naziv") = _DataReader(1)

            End If
            _DataReader.Close()
        Next

        dbKomanda.Parameters.Remove(ParametarID)

    End Function

#End Region

#Region "ROBNE_KNJIGE"

#Region "PLANER ZABILJESKE"

    ''' <summary>
    ''' Checks Planer and Zabiljeske rows by reading the database row whose rowid equals the local
    ''' ID. A found row gets RowStatus, Akcija and Prikaz 1 whether or not any column differs, and
    ''' OpisStatus lists the differing names. A missing row gets 0, 0 and 1 and an empty OpisStatus.
    ''' </summary>
    Private Function ProvijeraPlanerZabiljeske(ByVal dbKomanda As SQLiteCommand) As Byte

        Dim _DataReader As SQLiteDataReader

        Dim RowIndex As Integer
        Dim ColumnIndex As Integer

        Dim Status As String

        Dim ParametarID As SQLiteParameter = dbKomanda.Parameters.Add("@ID", DbType.Int64)

        For RowIndex = 0 To MojSet.Tables("Planer").Rows.Count - 1
            Status = String.Empty
            dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM  Planer WHERE rowid = @ID"
            ParametarID.Value = MojSet.Tables("Planer").Rows(RowIndex)("ID")
            _DataReader = dbKomanda.ExecuteReader
            If _DataReader.Read = True Then

                ' Column 0 is RowID and is skipped. From column 1 on, the values are compared as
                ' text with the local columns at the same position; if only one column differs,
                ' OpisStatus becomes a newline followed by that local column's name.
                For ColumnIndex = 1 To _DataReader.FieldCount - 1
                    If MojSet.Tables("Planer").Rows(RowIndex)(ColumnIndex).ToString <> _DataReader(ColumnIndex).ToString Then
                        Status = Status + vbNewLine + MojSet.Tables("Planer").Columns(ColumnIndex).ColumnName
                    End If
                Next

                MojSet.Tables("Planer").Rows(RowIndex)("OpisStatus") = Status
                MojSet.Tables("Planer").Rows(RowIndex)("RowStatus") = 1
                MojSet.Tables("Planer").Rows(RowIndex)("Akcija") = 1
                MojSet.Tables("Planer").Rows(RowIndex)("Prikaz") = 1

            Else

                MojSet.Tables("Planer").Rows(RowIndex)("OpisStatus") = Status
                MojSet.Tables("Planer").Rows(RowIndex)("RowStatus") = 0
                MojSet.Tables("Planer").Rows(RowIndex)("Akcija") = 0
                MojSet.Tables("Planer").Rows(RowIndex)("Prikaz") = 1

            End If
            _DataReader.Close()
        Next


        ' Zabiljeske gets the same treatment as Planer, with its own rowid lookup and the same
        ' codes.
        For RowIndex = 0 To MojSet.Tables("Zabiljeske").Rows.Count - 1
            Status = String.Empty
            dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM  Zabiljeske WHERE rowid = @ID"
            ParametarID.Value = MojSet.Tables("Zabiljeske").Rows(RowIndex)("ID")
            _DataReader = dbKomanda.ExecuteReader
            If _DataReader.Read = True Then

                For ColumnIndex = 1 To _DataReader.FieldCount - 1
                    If MojSet.Tables("Zabiljeske").Rows(RowIndex)(ColumnIndex).ToString <> _DataReader(ColumnIndex).ToString Then
                        Status = Status + vbNewLine + MojSet.Tables("Zabiljeske").Columns(ColumnIndex).ColumnName
                    End If
                Next

                MojSet.Tables("Zabiljeske").Rows(RowIndex)("OpisStatus") = Status
                MojSet.Tables("Zabiljeske").Rows(RowIndex)("RowStatus") = 1
                MojSet.Tables("Zabiljeske").Rows(RowIndex)("Akcija") = 1
                MojSet.Tables("Zabiljeske").Rows(RowIndex)("Prikaz") = 1

            Else

                MojSet.Tables("Zabiljeske").Rows(RowIndex)("OpisStatus") = Status
                MojSet.Tables("Zabiljeske").Rows(RowIndex)("RowStatus") = 0
                MojSet.Tables("Zabiljeske").Rows(RowIndex)("Akcija") = 0
                MojSet.Tables("Zabiljeske").Rows(RowIndex)("Prikaz") = 1

            End If
            _DataReader.Close()
        Next

        dbKomanda.Parameters.Remove(ParametarID)

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Makes sure each detail row's master is in the DataSet and visible. The pairs are
    ''' NormativArtikli to Normativ, NormativPraviArtikli to NormativPravi, PartneriKontakti to
    ''' Partneri, ZiracPromet to Zirac, Tecaj to Valute, and FondoviPrometi with a negative
    ''' VrstaDokument to Fondovi. A missing master is read from the database by its ID column and
    ''' added with RowStatus -2, Akcija -2 and Prikaz 1. A master that is present but has Prikaz -1
    ''' is shown again with the same codes. The method then appends GeneriraniNaziv to Fondovi and
    ''' fills it with the full parent path.
    ''' </summary>
    Private Function ProvijeraMasterDetail(ByVal dbKomanda As SQLiteCommand) As Byte

        'Kontaktni tabovi 
        'Tablice normativa 

        Dim _DataReader As SQLiteDataReader

        Dim NormativArtikliIndex As Integer
        Dim NormativPraviArtikliIndex As Integer
        Dim PartneriKontaktiIndex As Integer
        Dim ZiracPrometIndex As Integer
        Dim TecajIndex As Integer
        Dim FondoviPrometiIndex As Integer
        Dim ColumnIndex As Integer


        Dim FondoviTable As DataTable

        Dim RowNew As DataRow
        Dim MojRow() As DataRow
        Dim Naziv As String

        Dim ParametarID As SQLiteParameter = dbKomanda.Parameters.Add("@ID", DbType.Int64)

        'S obzirom da može bit situacija da je master označen za brisanje, detili idu na prikaz da se ne zbuni korisnik
        'Znaći za svaki slučaj nadopunjujemo sa matsаr definicijom 

        For NormativArtikliIndex = 0 To MojSet.Tables("NormativArtikli").Rows.Count - 1
            ' Select filters on the detail's IDNormativ; when the master is present, only the
            ' first match is used.
            MojRow = MojSet.Tables("Normativ").Select("ID = " + MojSet.Tables("NormativArtikli").Rows(NormativArtikliIndex)("IDNormativ").ToString)
            If MojRow.Length = 0 Then
                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM Normativ WHERE ID = @ID"
                ParametarID.Value = MojSet.Tables("NormativArtikli").Rows(NormativArtikliIndex)("IDNormativ")
                _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
                If _DataReader.Read = True Then
                    RowNew = MojSet.Tables("Normativ").NewRow
                    ' Every reader column, starting with RowID, is copied by position, so the
                    ' master table's columns must follow the same order. RowStatus, Akcija and
                    ' Prikaz are then set by name.
                    For ColumnIndex = 0 To _DataReader.FieldCount - 1
                        RowNew(ColumnIndex) = _DataReader(ColumnIndex)
                    Next
                    RowNew("RowStatus") = -2
                    RowNew("Akcija") = -2
                    RowNew("Prikaz") = 1
                    MojSet.Tables("Normativ").Rows.Add(RowNew)
                End If
                _DataReader.Close()
            Else
                ' A hidden master (Prikaz -1) is made visible and marked -2, while a visible
                ' master keeps its existing codes.
                If MojRow(0)("Prikaz").ToString = "-1" Then
                    MojRow(0)("Prikaz") = 1
                    MojRow(0)("RowStatus") = -2
                    MojRow(0)("Akcija") = -2
                End If
            End If
        Next

        For NormativPraviArtikliIndex = 0 To MojSet.Tables("NormativPraviArtikli").Rows.Count - 1
            MojRow = MojSet.Tables("NormativPravi").Select("ID = " + MojSet.Tables("NormativPraviArtikli").Rows(NormativPraviArtikliIndex)("IDNormativ").ToString)
            If MojRow.Length = 0 Then
                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM NormativPravi WHERE ID = @ID"
                ParametarID.Value = MojSet.Tables("NormativPraviArtikli").Rows(NormativPraviArtikliIndex)("IDNormativ")
                _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
                If _DataReader.Read = True Then
                    RowNew = MojSet.Tables("NormativPravi").NewRow
                    For ColumnIndex = 0 To _DataReader.FieldCount - 1
                        RowNew(ColumnIndex) = _DataReader(ColumnIndex)
                    Next
                    RowNew("RowStatus") = -2
                    RowNew("Akcija") = -2
                    RowNew("Prikaz") = 1
                    MojSet.Tables("NormativPravi").Rows.Add(RowNew)
                End If
                _DataReader.Close()
            Else
                If MojRow(0)("Prikaz").ToString = "-1" Then
                    MojRow(0)("Prikaz") = 1
                    MojRow(0)("RowStatus") = -2
                    MojRow(0)("Akcija") = -2
                End If
            End If
        Next

        'Contact 
        For PartneriKontaktiIndex = 0 To MojSet.Tables("PartneriKontakti").Rows.Count - 1
            MojRow = MojSet.Tables("Partneri").Select("ID = " + MojSet.Tables("PartneriKontakti").Rows(PartneriKontaktiIndex)("IDPartner").ToString)
            If MojRow.Length = 0 Then
                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM Partneri WHERE ID = @ID"
                ParametarID.Value = MojSet.Tables("PartneriKontakti").Rows(PartneriKontaktiIndex)("IDPartner")
                _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
                If _DataReader.Read = True Then
                    RowNew = MojSet.Tables("Partneri").NewRow
                    For ColumnIndex = 0 To _DataReader.FieldCount - 1
                        RowNew(ColumnIndex) = _DataReader(ColumnIndex)
                    Next
                    RowNew("RowStatus") = -2
                    RowNew("Akcija") = -2
                    RowNew("Prikaz") = 1
                    MojSet.Tables("Partneri").Rows.Add(RowNew)
                End If
                _DataReader.Close()

            Else
                If MojRow(0)("Prikaz").ToString = "-1" Then
                    MojRow(0)("Prikaz") = 1
                    MojRow(0)("RowStatus") = -2
                    MojRow(0)("Akcija") = -2
                End If
            End If
        Next

        For ZiracPrometIndex = 0 To MojSet.Tables("ZiracPromet").Rows.Count - 1
            MojRow = MojSet.Tables("Zirac").Select("ID = " + MojSet.Tables("ZiracPromet").Rows(ZiracPrometIndex)("IDZirac").ToString)
            If MojRow.Length = 0 Then
                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM Zirac WHERE ID = @ID"
                ParametarID.Value = MojSet.Tables("ZiracPromet").Rows(ZiracPrometIndex)("IDZirac")
                _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
                If _DataReader.Read = True Then
                    RowNew = MojSet.Tables("Zirac").NewRow
                    For ColumnIndex = 0 To _DataReader.FieldCount - 1
                        RowNew(ColumnIndex) = _DataReader(ColumnIndex)
                    Next
                    RowNew("RowStatus") = -2
                    RowNew("Akcija") = -2
                    RowNew("Prikaz") = 1
                    MojSet.Tables("Zirac").Rows.Add(RowNew)
                End If
                _DataReader.Close()
            Else
                If MojRow(0)("Prikaz").ToString = "-1" Then
                    MojRow(0)("Prikaz") = 1
                    MojRow(0)("RowStatus") = -2
                    MojRow(0)("Akcija") = -2
                End If
            End If
        Next

        For TecajIndex = 0 To MojSet.Tables("Tecaj").Rows.Count - 1
            MojRow = MojSet.Tables("Valute").Select("ID = " + MojSet.Tables("Tecaj").Rows(TecajIndex)("IDValuta").ToString)
            If MojRow.Length = 0 Then
                dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM Valute WHERE ID = @ID"
                ParametarID.Value = MojSet.Tables("Tecaj").Rows(TecajIndex)("IDValuta")
                _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
                If _DataReader.Read = True Then
                    RowNew = MojSet.Tables("Valute").NewRow
                    For ColumnIndex = 0 To _DataReader.FieldCount - 1
                        RowNew(ColumnIndex) = _DataReader(ColumnIndex)
                    Next
                    RowNew("RowStatus") = -2
                    RowNew("Akcija") = -2
                    RowNew("Prikaz") = 1
                    MojSet.Tables("Valute").Rows.Add(RowNew)
                End If
                _DataReader.Close()
            Else
                If MojRow(0)("Prikaz").ToString = "-1" Then
                    MojRow(0)("Prikaz") = 1
                    MojRow(0)("RowStatus") = -2
                    MojRow(0)("Akcija") = -2
                End If
            End If
        Next

        For FondoviPrometiIndex = 0 To MojSet.Tables("FondoviPrometi").Rows.Count - 1

            ' Only FondoviPrometi rows with a negative VrstaDokument pull in their fund; the other
            ' rows are hidden with Prikaz -1 and codes -2. CInt needs VrstaDokument to hold a
            ' number.
            If CInt(MojSet.Tables("FondoviPrometi").Rows(FondoviPrometiIndex)("VrstaDokument")) < 0 Then

                MojRow = MojSet.Tables("Fondovi").Select("ID = " + MojSet.Tables("FondoviPrometi").Rows(FondoviPrometiIndex)("IDFond").ToString)
                If MojRow.Length = 0 Then
                    dbKomanda.CommandText = "SELECT  rowid AS RowID,* FROM Fondovi WHERE ID = @ID"
                    ParametarID.Value = MojSet.Tables("FondoviPrometi").Rows(FondoviPrometiIndex)("IDFond")
                    _DataReader = dbKomanda.ExecuteReader(CommandBehavior.SingleRow)
                    If _DataReader.Read = True Then
                        RowNew = MojSet.Tables("Fondovi").NewRow
                        For ColumnIndex = 0 To _DataReader.FieldCount - 1
                            RowNew(ColumnIndex) = _DataReader(ColumnIndex)
                        Next
                        RowNew("RowStatus") = -2
                        RowNew("Akcija") = -2
                        RowNew("Prikaz") = 1
                        MojSet.Tables("Fondovi").Rows.Add(RowNew)
                    End If
                    _DataReader.Close()
                Else
                    ' This undoes the Prikaz -1 that ProvijeraFondovi gives a fund matched under
                    ' another ID with no changes, whenever a pulled-in FondoviPrometi row refers
                    ' to that fund.
                    If MojRow(0)("Prikaz").ToString = "-1" Then
                        MojRow(0)("Prikaz") = 1
                        MojRow(0)("RowStatus") = -2
                        MojRow(0)("Akcija") = -2
                    End If
                End If

            Else

                MojSet.Tables("FondoviPrometi").Rows(FondoviPrometiIndex)("Prikaz") = -1
                MojSet.Tables("FondoviPrometi").Rows(FondoviPrometiIndex)("RowStatus") = -2
                MojSet.Tables("FondoviPrometi").Rows(FondoviPrometiIndex)("Akcija") = -2

            End If

        Next

        'Fondovi naziv
        FondoviTable = New DataTable
        ' FondoviTable holds every fund in BB.Fondovi, not just those in the DataSet, so
        ' DajImeParentFond can reach ancestors that were never loaded locally.
        With FondoviTable.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDFondParent", GetType(Integer))

        End With

        dbKomanda.CommandText = "SELECT ID, Naziv, IDFondParent FROM BB.Fondovi"
        _DataReader = dbKomanda.ExecuteReader()

        With _DataReader
            Do While .Read
                FondoviTable.Rows.Add(_DataReader(0), _DataReader(1), _DataReader(2))
            Loop
            .Close()
        End With

        ' @ID is no longer needed, because the path building below works only on DataTables.
        dbKomanda.Parameters.Remove(ParametarID)

        ' The column is added after the loops above, so funds just added as masters also get a
        ' path. Columns.Add throws DuplicateNameException if GeneriraniNaziv already exists, so
        ' this runs once per DataSet.
        MojSet.Tables("Fondovi").Columns.Add("GeneriraniNaziv", GetType(String))

        For FondoviPrometiIndex = 0 To MojSet.Tables("Fondovi").Rows.Count - 1
            Naziv = MojSet.Tables("Fondovi").Rows(FondoviPrometiIndex)("Naziv").ToString
            ' The local fund's own Naziv is the last segment, and the ancestors come from
            ' FondoviTable. A fund with an empty IDFondParent keeps only its own name.
            If MojSet.Tables("Fondovi").Rows(FondoviPrometiIndex)("IDFondParent").ToString.Length > 0 Then
                Naziv = DajImeParentFond(MojSet.Tables("Fondovi").Rows(FondoviPrometiIndex)("IDFondParent"), Naziv, FondoviTable)
            End If

            MojSet.Tables("Fondovi").Rows(FondoviPrometiIndex)("GeneriraniNaziv") = Naziv

        Next


    End Function

#Region "PLACANJE FAKTURA"

    ''' <summary>
    ''' Removes invoices from Fakture, FaktureMalo and UFakture whose OpisStatusGrid says only
    ''' Placeno and PlacenoDatum changed. The filter is an exact string match, so the heading, the
    ''' CRLF separators from vbNewLine and the order Placeno then PlacenoDatum must match exactly. A
    ''' row with any further change stays.
    ''' </summary>
    Private Function ProvijeraPlacanje() As Byte


        Dim TekucaTabela As DataTable
        Dim RowArray() As DataRow

        Dim TabeleFaikture() As String
        Dim UvijetTabela As String

        Dim RowIndex As Integer
        Dim TableIndex As Integer


        ReDim TabeleFaikture(2)
        TabeleFaikture(0) = "Fakture"
        TabeleFaikture(1) = "FaktureMalo"
        TabeleFaikture(2) = "UFakture"

        UvijetTabela = "Promijenjena polja :" + vbNewLine + "Placeno" + vbNewLine + "PlacenoDatum"

        For TableIndex = 0 To TabeleFaikture.Length - 1

            ' The text sits inside single quotes in the Select filter. Select returns an array
            ' separate from the table's Rows, so removing those rows one by one does not shift the
            ' indexes walked here.
            RowArray = MojSet.Tables(TabeleFaikture(TableIndex)).Select("OpisStatusGrid = '" + UvijetTabela + "'")

            If RowArray.Length > 0 Then
                For RowIndex = RowArray.Length - 1 To 0 Step -1
                    MojSet.Tables(TabeleFaikture(TableIndex)).Rows.Remove(RowArray(RowIndex))
                Next

            End If

        Next

    End Function

#End Region

#Region "PROVIJERA DOKUMENTI BRISANJA RATE"

    Private Function ProvijeraDokumentiBriisanjeRate() As Byte


    End Function

#End Region

End Class
