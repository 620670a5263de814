' Keeps two in-memory DataTables for the partner set on IDPartner, one of contacts and one of
' notes, and writes every edit made to them back into an SQLite database. Setting IDPartner
' reloads both tables through PopuniKontakte and PopuniZabiljeske. Row events on each table call
' the matching insert, update or delete method, and each of those opens its own short-lived
' connection from bOpcijeLokalno.ConnectionString. The shared flag _Mjenjam is raised while a
' table is loading or a write is running, so row events raised by that work are skipped. The
' constructor builds both tables first, because every loader and handler uses them.
Imports System.Data.SQLite

Public Class KlasaKontakti
    Implements IDisposable

#Region "Tablice"
    ''' <summary>
    ''' Built in InicijalizirajTablice. Its column order (ID, Ime, Email, Telefoni) must match the
    ''' SELECT in PopuniKontakte, because that method copies reader fields into the row by position.
    ''' </summary>
    Private _TablicaKontakti As DataTable
    ''' <summary>
    ''' U ovu listu ubacujemo sve kontakte koji odgovaraju kupcu
    ''' </summary>
    Public Property TablicaKontakti As DataTable
        Get
            Return _TablicaKontakti
        End Get
        Set(value As DataTable)
            _TablicaKontakti = value
        End Set
    End Property

    ''' <summary>
    ''' Its columns ID, Rtf, Datum and Vrsta are in the same order as the SELECT in
    ''' PopuniZabiljeske, which fills rows by position.
    ''' </summary>
    Private _TablicaZabiljeske As DataTable
    ''' <summary>
    ''' U ovu tablicu ubacujemo sve interne zabilješke pojedinog kontakta
    ''' </summary>
    Public Property TablicaZabiljeske As DataTable
        Get
            Return _TablicaZabiljeske
        End Get
        Set(value As DataTable)
            _TablicaZabiljeske = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Called once, from the constructor. After it runs, both table fields are non-null and have
    ''' their event handlers attached, and every other method in the class relies on that.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        'TABLICA KONTAKTI
        _TablicaKontakti = New DataTable("Kontakti")
        With _TablicaKontakti.Columns
            .Add("ID", GetType(Integer))
            .Add("Ime", GetType(String))
            ' The DataTable enforces these limits itself. A missing Ime fails when the row is
            ' added, and any of the three text values longer than 200 characters fails when it is
            ' assigned. Either way the failure happens before any handler writes to the database.
            .Item("Ime").AllowDBNull = False
            .Item("Ime").MaxLength = 200

            .Add("Email", GetType(String))
            .Item("Email").MaxLength = 200
            .Add("Telefoni", GetType(String))
            .Item("Telefoni").MaxLength = 200
        End With
        ' RowChanged performs the add, change and delete writes. RowDeleting runs earlier, before
        ' the row is marked deleted, while its ID can still be read.
        AddHandler _TablicaKontakti.RowChanged, AddressOf TablaPartneri_RowChanged
        ' The property returns the same object as _TablicaKontakti, so both handlers sit on one
        ' table.
        AddHandler TablicaKontakti.RowDeleting, AddressOf TablaPartneri_RowDeleting


        'TABLICA ZABILJEŠKE
        _TablicaZabiljeske = New DataTable("Zabiljeske")
        With _TablicaZabiljeske.Columns
            .Add("ID", GetType(Integer))
            .Add("Rtf", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Vrsta", GetType(Integer)).DefaultValue = 0 '0=Najvazniji, 1=Bilješka
        End With
        ' The note table gets the same pair of handlers as the contact table, but its handlers
        ' react differently to the result of each write.
        AddHandler _TablicaZabiljeske.RowChanged, AddressOf TablaZabiljeske_RowChanged
        AddHandler _TablicaZabiljeske.RowDeleting, AddressOf TablaZabiljeske_RowDeleting

    End Function
    ''' <summary>
    ''' Stays -1 until a partner is chosen. Every SELECT filters on this value, and every insert
    ''' stamps it into the new row.
    ''' </summary>
    Private _IDPartner As Integer = -1
    Public Property IDPartner As Integer
        Get
            Return _IDPartner
        End Get
        Set(value As Integer)
            _IDPartner = value
            ' Any assignment reloads both tables, even one that repeats the current value:
            ' contacts first, then notes. Each load discards the rows already in its table,
            ' including unsaved ones.
            Me.PopuniKontakte()
            Me.PopuniZabiljeske()
        End Set
    End Property

#Region "Funkcije PopuniTablicu i pripadajuće rutine za zabilješke"

    ''' <summary>
    ''' Re-entrancy guard shared by both tables. While it is True, every row handler returns without
    ''' touching the database. The loaders set it so that rows they add are not inserted again. The
    ''' handlers set it around each write so that row events raised during that write are skipped.
    ''' </summary>
    Private _Mjenjam As Boolean

    ''' <summary>
    ''' Popunjava tablicu zabilješki s podacima iz baze podataka (SQLite)
    ''' </summary>
    Public Function PopuniZabiljeske() As Byte
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Mjenjam = True
                ' BeginLoadData suspends notifications, index upkeep and constraints until
                ' EndLoadData in Finally. Rows.Clear then drops the previous partner's notes.
                _TablicaZabiljeske.BeginLoadData()
                _TablicaZabiljeske.Rows.Clear()
                c.Open()
                ' The loop below copies fields by index, so this select list must keep the order
                ' of the table's columns.
                Dim cmd As New SQLiteCommand("SELECT ID, Rtf, Datum, Vrsta FROM Zabiljeske WHERE IDPartner=@IDPartner", c)
                cmd.Parameters.AddWithValue("@IDPartner", _IDPartner)
                Dim rdr As SQLiteDataReader
                ' CloseConnection closes c when the reader is closed, and the Using block disposes
                ' it again on exit.
                rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim red As DataRow = Nothing

                While rdr.Read
                    red = _TablicaZabiljeske.NewRow
                    For i = 0 To rdr.FieldCount - 1
                        ' For example, field 2 (Datum) goes into column 2 (Datum). A DBNull read
                        ' from the database is stored as it is.
                        red(i) = rdr(i)
                    Next
                    ' Rows.Add raises RowChanged with the Add action, but
                    ' TablaZabiljeske_RowChanged exits at once because _Mjenjam is True.
                    _TablicaZabiljeske.Rows.Add(red)
                End While
                rdr.Close()
                rdr = Nothing
            Catch ex As Exception
                MsgBox("Greška kod popunjavanja zabilješki !!!" & vbNewLine & _
                "Opis greške :" & vbNewLine & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Greška")
            Finally
                _TablicaZabiljeske.EndLoadData()
                ' AcceptChanges marks the loaded rows Unchanged, so they count as already stored.
                ' _Mjenjam is cleared only after this, so the handlers resume for user edits
                ' alone.
                _TablicaZabiljeske.AcceptChanges()
                _Mjenjam = False
                c.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Vraca TRUE ako je dao uspješno obrisati zabilješku
    ''' </summary>
    ''' <returns></returns>
    Private Function BrisiZabiljesku(ByVal redak As DataRow, Optional ByRef greska As Boolean = False) As Boolean
        ' Deletes by the row's ID. It returns False both when no record matched and when an
        ' exception occurred, but only the exception sets greska. That lets the RowDeleting
        ' handler tell a database failure apart from a missing record.
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                Dim cmd As New SQLiteCommand("DELETE FROM Zabiljeske WHERE ID =@ID", c)
                cmd.Parameters.AddWithValue("@ID", redak.Item("ID"))
                Dim nRow As Int32
                nRow = cmd.ExecuteNonQuery()
                ' For example, if the record was already removed from the database, nRow is 0 and
                ' the result is False with greska still False.
                If nRow > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                greska = True
                MsgBox("Brisanje zabilješke nije uspjelo !!!" & vbNewLine & _
                "Opis greške : " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                c.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Vraća TRUE ako je dao uspješno urediti pojedinu zabilješku
    ''' </summary>
    ''' <param name="redak">Red koji se mijenja</param>
    ''' <returns>True ako je uspješno izvršio naredbu</returns>
    ''' <remarks>Očekivani podaci :
    ''' redak.Item("ID"), redak.Item("Rtf"), redak.Item("Datum"), redak.Item("Vrsta")</remarks>
    Private Function UrediZabiljesku(ByVal redak As DataRow) As Boolean
        ' Rewrites every column of the stored note by ID and also sets its IDPartner to the
        ' current _IDPartner. It returns False when no record matches or after showing an error
        ' message.
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                Dim cmd As New SQLiteCommand("UPDATE Zabiljeske SET Rtf = @Rtf, Datum = @Datum, IDPartner = @IDPartner, Vrsta = @Vrsta WHERE ID =@ID ", c)
                With cmd.Parameters
                    .AddWithValue("@ID", redak.Item("ID"))
                    .AddWithValue("@Rtf", redak.Item("Rtf"))
                    .AddWithValue("@Datum", redak.Item("Datum"))
                    .AddWithValue("@IDPartner", _IDPartner)
                    .AddWithValue("@Vrsta", redak.Item("Vrsta"))
                End With
                Dim nRow As Int32
                nRow = cmd.ExecuteNonQuery()
                If nRow > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                MsgBox("Promjena zabilješke nije uspjela !!!" & vbNewLine & _
                "Opis greške : " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                c.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Vraća TRUE ako je dao uspješno dodati
    ''' </summary>
    ''' <param name="redak"></param>
    ''' <returns></returns>
    Private Function DodajZabiljesku(ByVal redak As DataRow) As Boolean
        ' The insert leaves out ID so that SQLite assigns it. The new ID is then written back into
        ' the row, so later updates and deletes of that row target the right record.
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                Dim cmd As New SQLiteCommand("INSERT INTO Zabiljeske (Rtf, Datum, IDPartner, Vrsta) VALUES (@Rtf, @Datum, @IDPartner, @Vrsta)", c)
                With cmd.Parameters
                    .AddWithValue("@Rtf", redak.Item("Rtf"))
                    .AddWithValue("@Datum", redak.Item("Datum"))
                    .AddWithValue("@IDPartner", _IDPartner)
                    .AddWithValue("@Vrsta", redak.Item("Vrsta"))
                End With
                Dim nRow As Int32
                nRow = cmd.ExecuteNonQuery()
                If nRow > 0 Then
                    'Dohvaćam zadnji ID
                    cmd.CommandText = "SELECT last_insert_rowid()"
                    Dim xID As Object = cmd.ExecuteScalar
                    If xID IsNot Nothing AndAlso (Not xID.Equals(DBNull.Value)) Then
                        redak.Item("ID") = CInt(xID)
                    Else
                        ' This exception is caught by this method's own Catch, which shows it and
                        ' returns False, even though the INSERT has already succeeded.
                        Throw New Exception("Vraćanje ID-a")
                    End If
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                MsgBox("Unos zabilješke nije uspio !!!" & vbNewLine & _
                "Opis greške : " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                c.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Runs before a note row is marked deleted. A database error recorded in greska is rethrown as
    ''' a DataException after the guard is cleared. It propagates out of the Delete call, so the row
    ''' is not marked deleted.
    ''' </summary>
    Private Sub TablaZabiljeske_RowDeleting(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If _Mjenjam Then Exit Sub
        Dim greska As Boolean = False
        Try
            _Mjenjam = True
            ' Accepting or rejecting applies to every pending change in the table, not only to
            ' this row.
            If BrisiZabiljesku(e.Row, greska) Then
                _TablicaZabiljeske.AcceptChanges()
            Else
                _TablicaZabiljeske.RejectChanges()
            End If
        Catch ex As Exception
            MsgBox("Greška kod brisanja zabilješke !!!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Greška")
        Finally
            _Mjenjam = False
        End Try
        If greska Then Throw New DataException("Brisanje zabilješke nije uspjelo.")
    End Sub
    ''' <summary>
    ''' Služi za spremanje izmjena koje se događaju na formi
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TablaZabiljeske_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add Then
            If _Mjenjam = True Then Exit Sub
            _Mjenjam = True
            If DodajZabiljesku(e.Row) Then
                _TablicaZabiljeske.AcceptChanges()
            Else
                _TablicaZabiljeske.RejectChanges()
            End If
            _Mjenjam = False
        ElseIf e.Action = DataRowAction.Delete Then
            If _Mjenjam = True Then Exit Sub
            _Mjenjam = True
            If BrisiZabiljesku(e.Row) Then
                _TablicaZabiljeske.AcceptChanges()
            Else
                _TablicaZabiljeske.RejectChanges()
            End If
            _Mjenjam = False
        ElseIf e.Action = DataRowAction.Change Then
            ' For example, a user edits the Rtf of a loaded note. Action is Change,
            ' UrediZabiljesku runs, and on True the row becomes Unchanged again.
            If _Mjenjam = True Then Exit Sub
            _Mjenjam = True
            If UrediZabiljesku(e.Row) Then
                _TablicaZabiljeske.AcceptChanges()
            Else
                _TablicaZabiljeske.RejectChanges()
            End If
            _Mjenjam = False
        End If
    End Sub

#End Region

#Region "Funkcije PopuniTablicu i pripadajuće rutine za Kontakte"

    ''' <summary>
    ''' Popunjava tablicu kontakata s podacima iz baze podataka (SQLite)
    ''' </summary>
    Public Function PopuniKontakte() As Byte
        ' Follows the same fill pattern as PopuniZabiljeske, reading from PartneriKontakti. It
        ' does not call AcceptChanges, so loaded contact rows stay in the Added state. The contact
        ' handlers check only e.Action, never RowState.
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Mjenjam = True
                _TablicaKontakti.BeginLoadData()
                _TablicaKontakti.Rows.Clear()
                c.Open()
                ' Fields are copied by index below, so this column order must match the table's
                ' columns.
                Dim cmd As New SQLiteCommand("SELECT ID, Ime, Email, Telefoni FROM PartneriKontakti WHERE IDPartner=@IDPartner", c)
                cmd.Parameters.AddWithValue("@IDPartner", _IDPartner)
                Dim rdr As SQLiteDataReader
                rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim red As DataRow = Nothing

                While rdr.Read
                    red = _TablicaKontakti.NewRow
                    For i = 0 To rdr.FieldCount - 1
                        red(i) = rdr(i)
                    Next
                    _TablicaKontakti.Rows.Add(red)
                End While
                rdr.Close()
                rdr = Nothing
            Catch ex As Exception
                MsgBox("Greška kod popunjavanja kontakata !!!" & vbNewLine & _
                "Opis greške :" & vbNewLine & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Greška")
            Finally
                _TablicaKontakti.EndLoadData()
                _Mjenjam = False
                c.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Vraca TRUE ako je dao uspješno obrisati kontakt
    ''' </summary>
    ''' <returns></returns>
    Private Function BrisiKontakt(ByVal redak As DataRow, Optional ByRef greska As Boolean = False) As Boolean
        ' Works like BrisiZabiljesku against PartneriKontakti. greska becomes True only on an
        ' exception, not when zero records match.
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                Dim cmd As New SQLiteCommand("DELETE FROM PartneriKontakti WHERE ID =@ID", c)
                cmd.Parameters.AddWithValue("@ID", redak.Item("ID"))
                Dim nRow As Int32
                nRow = cmd.ExecuteNonQuery()
                If nRow > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                greska = True
                MsgBox("Brisanje kontakta nije uspjelo !!!" & vbNewLine & _
                "Opis greške : " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                c.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Vraća TRUE ako je dao uspješno urediti pojedini kontakt
    ''' </summary>
    ''' <param name="redak">Red koji se mijenja</param>
    ''' <returns>True ako je uspješno izvršio naredbu</returns>
    ''' <remarks>Očekivani podaci :
    ''' redak.Item("ID"), redak.Item("Ime"), redak.Item("Email"), redak.Item("Telefoni")</remarks>
    Private Function UrediKontakt(ByVal redak As DataRow) As Boolean
        ' Unlike the note update, this does not rewrite IDPartner, so a contact stays with the
        ' partner it was inserted for.
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                Dim cmd As New SQLiteCommand("UPDATE PartneriKontakti SET Ime = @Ime, Email = @Email, Telefoni = @Telefoni WHERE ID =@ID ", c)
                With cmd.Parameters
                    .AddWithValue("@ID", redak.Item("ID"))
                    .AddWithValue("@Ime", redak.Item("Ime"))
                    .AddWithValue("@Email", redak.Item("Email"))
                    .AddWithValue("@Telefoni", redak.Item("Telefoni"))
                End With
                Dim nRow As Int32
                nRow = cmd.ExecuteNonQuery()
                If nRow > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                MsgBox("Promjena kontakta nije uspjela !!!" & vbNewLine & _
                "Opis greške : " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                c.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Vraća TRUE ako je dao uspješno dodati
    ''' </summary>
    ''' <param name="redak"></param>
    ''' <returns></returns>
    Private Function DodajKontakt(ByVal redak As DataRow) As Boolean
        ' The INSERT omits ID. On success, the ID that SQLite generated is read back into the row,
        ' so the handlers' later updates and deletes address this record.
        Using c As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                c.Open()
                Dim cmd As New SQLiteCommand("INSERT INTO PartneriKontakti (Ime, Email, Telefoni, IDPartner) VALUES (@Ime, @Email, @Telefoni, @IDPartner)", c)
                With cmd.Parameters
                    .AddWithValue("@Ime", redak.Item("Ime"))
                    .AddWithValue("@Email", redak.Item("Email"))
                    .AddWithValue("@Telefoni", redak.Item("Telefoni"))
                    .AddWithValue("@IDPartner", _IDPartner)
                End With
                Dim nRow As Int32
                nRow = cmd.ExecuteNonQuery()
                If nRow > 0 Then
                    'Dohvaćam zadnji ID
                    cmd.CommandText = "SELECT last_insert_rowid()"
                    Dim xID As Object = cmd.ExecuteScalar
                    If xID IsNot Nothing AndAlso (Not xID.Equals(DBNull.Value)) Then
                        redak.Item("ID") = CInt(xID)
                    Else
                        Throw New Exception("Vraćanje ID-a")
                    End If
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                MsgBox("Unos kontakta nije uspio !!!" & vbNewLine & _
                "Opis greške : " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                c.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Only the exception flag decides the outcome here. A delete that matches no record neither
    ''' throws nor changes the table. The DataException, raised after the guard is reset, aborts the
    ''' Delete call.
    ''' </summary>
    Private Sub TablaPartneri_RowDeleting(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If _Mjenjam Then Exit Sub
        Dim greska As Boolean = False
        Try
            _Mjenjam = True
            BrisiKontakt(e.Row, greska)
        Catch ex As Exception
            MsgBox("Greška kod brisanja kontakta !!!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Greška")
        Finally
            _Mjenjam = False
        End Try
        If greska Then Throw New DataException("Brisanje kontakta nije uspjelo.")
    End Sub
    ''' <summary>
    ''' Služi za spremanje izmjena koje se događaju na formi
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TablaPartneri_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Unlike the note handler, this one ignores the write result of a change. The in-memory row
        ' keeps its new values and row state whether or not the database took them. A new row whose
        ' insert fails is removed from the table.
        If e.Action = DataRowAction.Add Then
            If _Mjenjam = True Then Exit Sub
            _Mjenjam = True
            ' RejectChanges on an Added row removes it from the table, so a contact that could not
            ' be inserted disappears from the grid.
            If Not DodajKontakt(e.Row) Then e.Row.RejectChanges()
            _Mjenjam = False
        ElseIf e.Action = DataRowAction.Delete Then
            If _Mjenjam = True Then Exit Sub
            _Mjenjam = True
            BrisiKontakt(e.Row)
            _Mjenjam = False
        ElseIf e.Action = DataRowAction.Change Then
            If _Mjenjam = True Then Exit Sub
            _Mjenjam = True
            UrediKontakt(e.Row)
            _Mjenjam = False
        End If
    End Sub
#End Region


#Region "IDispose"
    ''' <summary>
    ''' Guards against disposing the tables twice, so a second Dispose call does nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing argument is not checked, so both tables are disposed the same way
        ' whichever path calls this.
        If Me.disposedValue = False Then
            _TablicaKontakti.Dispose()
            _TablicaZabiljeske.Dispose()
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne mijenjajte ovaj kôd. Stavite kôd za čišćenje u gornju Dispose(disposing As Boolean) metodu.
        Dispose(True)
        ' Tells the garbage collector that no finalizer needs to run for this object once it has
        ' been disposed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Once the constructor finishes, both tables and their handlers exist, but no data is loaded
    ''' until IDPartner is set or one of the Popuni methods is called.
    ''' </summary>
    Sub New()
        InicijalizirajTablice()
    End Sub

End Class
