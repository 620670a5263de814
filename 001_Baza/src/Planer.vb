''' <summary>
''' Keeps an in-memory DataTable of planner entries in step with the SQLite Planer table, along with
''' an array of the calendar days that have entries. The constructor registers the instance in
''' bPlaner, builds the table's columns and event handlers, and then loads every row and date from
''' the database. After that, adding, changing or deleting a row in TablicaPlaner raises table
''' events, and the handlers run the matching INSERT, UPDATE or DELETE and then accept or roll back
''' the change in the table. The _Mjenjam flag is raised during loads and around each database
''' write, so changes the code makes to the table itself do not start another write. Inserts append
''' their days to the date array directly, while deletes reload the whole array from the database.
''' </summary>
Public Class Planer
    Implements IDisposable
    'tablice
    Private _TablicaPlaner As DataTable
    ''' <summary>
    ''' Callers edit rows of the exposed table directly, and the handlers turn those edits into
    ''' database writes. The handlers are attached only to the table created in
    ''' InicijalizirajTablice, so a table assigned through this setter has none.
    ''' </summary>
    Public Property TablicaPlaner As DataTable
        Set(value As DataTable)
            _TablicaPlaner = value
        End Set
        Get
            Return _TablicaPlaner
        End Get
    End Property
    Private _Mjenjam As Boolean 'u tijeku provjeravanje događaja, pretvara se da se ne mijenjaju sadržaji
    Private _BoldedDates() As Date 'datumi koji su u bazi
    ''' <summary>
    ''' The getter hands out the current array. Array.Resize replaces the array with a new one, so
    ''' an array a caller fetched earlier does not see dates added later.
    ''' </summary>
    Public Property BoldedDates() As Date()
        Set(value As Date())
            _BoldedDates = value
        End Set
        Get
            Return _BoldedDates
        End Get
    End Property
    ''' <summary>
    ''' With unos True, a day is appended only if it is not already present. For example, {1 Mar}
    ''' plus 1 Mar stays at length 1, and plus 2 Mar becomes length 2. With False, the whole array
    ''' is reread from the database.
    ''' </summary>
    Private Function provjeriDatumBoldan(datum As Date, unos As Boolean) As Byte
        If unos Then 'dodavanje samo
            If _BoldedDates IsNot Nothing Then
                ' IndexOf compares Date values exactly, including the time part, which is why
                ' callers pass .Date.
                If Array.IndexOf(_BoldedDates, datum) = -1 Then
                    Array.Resize(_BoldedDates, _BoldedDates.Length + 1)
                    _BoldedDates.SetValue(datum, _BoldedDates.Length - 1)
                End If
            Else
                Array.Resize(_BoldedDates, 1)
                _BoldedDates.SetValue(datum, 0)
            End If
        Else 'BRISANJE -> ponovno punjenje
            ' Deletion reloads rather than removing the day, because another entry may still start
            ' or end on that day.
            Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    ' If the query then returns no rows, the array is left empty.
                    If _BoldedDates IsNot Nothing Then _BoldedDates = New Date() {}

                    veza.Open()

                    ' DATE() reduces each start and end to its day, and UNION merges the two
                    ' selects without duplicates, so each day appears once.
                    Dim naredba As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT DATE(DatumOd) AS Datum FROM Planer UNION SELECT DATE(DatumDo) AS Datum FROM Planer GROUP BY Datum ", veza)
                    ' CloseConnection makes closing the reader also close veza.
                    Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                    ' brojac is the array length after the current row is stored. The third row
                    ' resizes the array to 3 and writes index 2.
                    Dim brojac As Integer = 1
                    While citac.Read()
                        Array.Resize(_BoldedDates, brojac)
                        ' .Date strips any time part, so these values match the midnight dates
                        ' that callers compare against.
                        _BoldedDates.SetValue(CDate(citac(0)).Date, brojac - 1)
                        brojac += 1
                    End While

                    citac.Close()
                    ' Leaving the Try early still runs the Finally block, which closes the
                    ' connection.
                    Exit Try

                Catch ex As Exception
                    ' A failure is only reported in a message box, and the array keeps whatever
                    ' rows were read before the error.
                    MsgBox($"Greška kod popunjavanja datuma !!!{vbNewLine}Opis greške :{vbNewLine}{ex.Message}", MsgBoxStyle.Critical, "Greška")
                Finally
                    veza.Close()
                    veza.Dispose()
                End Try
            End Using
        End If
    End Function

    ''' <summary>
    ''' Reloads the whole table and the day array from the database. _Mjenjam stays True throughout,
    ''' so the row events raised while clearing and refilling the table are not turned into database
    ''' writes.
    ''' </summary>
    Public Function PopuniSastanke() As Byte
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Mjenjam = True
                ' BeginLoadData is paired with EndLoadData in the Finally block, so load mode ends
                ' even when reading fails.
                _TablicaPlaner.BeginLoadData()
                _TablicaPlaner.Rows.Clear()

                veza.Open()

                'dohvaćanje najnovijih
                Dim naredba As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("SELECT ID, DatumOd, DatumDo, Tekst, A, R, G, B FROM Planer", veza)
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader()

                With citac
                    Dim red As DataRow = Nothing
                    While .Read()
                        red = _TablicaPlaner.NewRow()
                        ' Values are copied by position. The SELECT order ID, DatumOd, DatumDo,
                        ' Tekst, A, R, G, B matches the first eight table columns, and Vrsta is
                        ' not read, so it keeps its default of 0. Reordering either the columns or
                        ' the SELECT shifts values into the wrong columns.
                        For i As Integer = 0 To .FieldCount - 1 'ide po svim stupcima

                            red(i) = .Item(i)

                        Next
                        _TablicaPlaner.Rows.Add(red)

                    End While
                    .Close()
                End With

                'punjenje vektora u kojem su rasporedene isticane boje u kalendaru
                naredba.CommandText = "SELECT DATE(DatumOd) AS Datum FROM Planer UNION SELECT DATE(DatumDo) AS Datum FROM Planer GROUP BY Datum "
                Dim brojac As Integer = 1
                citac = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                While citac.Read()
                    ' The first Resize to length 1 drops any earlier contents, so the array ends
                    ' up holding only the days read here.
                    Array.Resize(_BoldedDates, brojac)
                    _BoldedDates.SetValue(CDate(citac(0)).Date, brojac - 1)
                    brojac += 1
                End While

            Catch ex As Exception
                MsgBox($"Greška kod popunjavanja događaja !!!{vbNewLine}Opis greške :{vbNewLine}{ex.Message}", MsgBoxStyle.Critical, "Greška")
            Finally
                veza.Close()
                _TablicaPlaner.EndLoadData()
                ' Resetting the flag in Finally keeps the handlers working after a failed load. If
                ' it stayed True, every later edit would be skipped.
                _Mjenjam = False
                veza.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes by the row's ID and returns True only when a database row was removed, so an unknown
    ''' ID gives False. The result is assigned to the function name so that the Finally block can
    ''' read it.
    ''' </summary>
    Private Function BrisiSastanak(redak As DataRow) As Boolean
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim naredba As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("DELETE FROM Planer WHERE ID =@ID", veza)
                naredba.Parameters.AddWithValue("@ID", redak("ID"))

                If naredba.ExecuteNonQuery() > 0 Then
                    BrisiSastanak = True
                Else
                    BrisiSastanak = False
                End If

            Catch ex As Exception
                MsgBox($"Brisanje događaja nije uspjelo !!!{vbNewLine}Opis greške : {ex.Message}", MsgBoxStyle.Critical, "Greška")
                BrisiSastanak = False
            Finally
                veza.Close()
                ' The day array is refreshed only after a successful delete. After an exception
                ' the result is False, and the array is left as it was.
                If BrisiSastanak Then
                    ' Each call reloads the full array, so one call is enough when the entry
                    ' starts and ends on the same day.
                    If CDate(redak("DatumOd")).Date = CDate(redak("DatumDo")).Date Then
                        provjeriDatumBoldan(CDate(redak("DatumOd")).Date, False) 'ponovo pokupiti vektor, ska se obriÅ¡e samo jedan dd, drugi ostvae...
                    Else
                        provjeriDatumBoldan(CDate(redak("DatumOd")).Date, False)
                        provjeriDatumBoldan(CDate(redak("DatumDo")).Date, False)
                    End If
                End If
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Overwrites every editable column of the entry with the given ID, including Vrsta. It returns
    ''' True only when a row matched that ID.
    ''' </summary>
    Private Function UrediSastanak(redak As DataRow) As Boolean
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim naredba As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("UPDATE Planer SET Tekst = @Tekst, DatumOd = @DatumOd, DatumDo = @DatumDo, A=@A, R=@R, G=@G, B=@B, Vrsta = @Vrsta WHERE ID =@ID ", veza)

                With naredba.Parameters
                    .AddWithValue("@ID", redak("ID"))
                    .AddWithValue("@DatumOd", redak("DatumOd"))
                    .AddWithValue("@DatumDo", redak("DatumDo"))
                    .AddWithValue("@Tekst", redak("Tekst"))
                    .AddWithValue("@A", redak("A"))
                    .AddWithValue("@R", redak("R"))
                    .AddWithValue("@G", redak("G"))
                    .AddWithValue("@B", redak("B"))
                    .AddWithValue("@Vrsta", redak("Vrsta"))
                End With

                If naredba.ExecuteNonQuery() > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                MsgBox($"Promjena odgađaja nije uspjela !!!{vbNewLine}Opis greške : {ex.Message}", MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                veza.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Inserts without an ID so that SQLite assigns one, then copies the new ID into the table row
    ''' and adds the entry's days to the date array.
    ''' </summary>
    Private Function DodajSastanak(redak As DataRow) As Boolean
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim naredba As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("INSERT INTO Planer (DatumOd, DatumDo, Tekst, A, R, G, B, Vrsta) VALUES (@DatumOd, @DatumDo, @Tekst, @A, @R, @G, @B, @Vrsta)", veza)

                With naredba.Parameters
                    .AddWithValue("@DatumOd", redak("DatumOd"))
                    .AddWithValue("@DatumDo", redak("DatumDo"))
                    .AddWithValue("@Tekst", redak("Tekst"))
                    .AddWithValue("@A", redak("A"))
                    .AddWithValue("@R", redak("R"))
                    .AddWithValue("@G", redak("G"))
                    .AddWithValue("@B", redak("B"))
                    .AddWithValue("@Vrsta", redak("Vrsta"))
                End With

                If naredba.ExecuteNonQuery() > 0 Then
                    ' last_insert_rowid() is kept per connection, so it has to run on veza before
                    ' that connection closes.
                    naredba.CommandText = "SELECT last_insert_rowid()"
                    Dim Noviid As Object = naredba.ExecuteScalar()
                    If Noviid IsNot Nothing AndAlso Not Noviid.Equals(DBNull.Value) Then
                        ' Setting ID raises RowChanged again with the Change action. The caller
                        ' has already set _Mjenjam, so no UPDATE is sent.
                        redak("ID") = CInt(Noviid)
                    Else
                        ' The thrown exception goes to the Catch below, which shows the message
                        ' and returns False, so the caller rejects the row.
                        Throw New Exception("Vraćanje ID-a")
                    End If
                    DodajSastanak = True
                    If CDate(redak("DatumOd")).Date = CDate(redak("DatumDo")).Date Then
                        provjeriDatumBoldan(CDate(redak("DatumOd")).Date, True)
                    Else
                        provjeriDatumBoldan(CDate(redak("DatumOd")).Date, True)
                        provjeriDatumBoldan(CDate(redak("DatumDo")).Date, True)
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                MsgBox($"Unos događaja nije uspio !!!{vbNewLine}Opis greške : {ex.Message}", MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                veza.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Runs before the row leaves the table. It deletes the entry in the database and then commits
    ''' or rolls back all pending table changes, with the flag blocking nested writes.
    ''' </summary>
    Private Sub TablicaPlaner_RowDeleting(sender As Object, e As DataRowChangeEventArgs)
        If Not _Mjenjam Then
            Try
                _Mjenjam = True
                If BrisiSastanak(e.Row) Then
                    ' AcceptChanges on the table commits every pending change in it, not only this
                    ' row.
                    _TablicaPlaner.AcceptChanges()
                Else
                    _TablicaPlaner.RejectChanges()
                End If
            Catch ex As Exception
                MsgBox($"Greška kod brisanja događaja !!!", MsgBoxStyle.Critical, "Greška")
            Finally
                _Mjenjam = False
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sends the event to the database write that matches its action. An Add event inserts the row,
    ''' a Delete event deletes it, and a Change event updates it. Each write is skipped while
    ''' _Mjenjam is set.
    ''' </summary>
    Private Sub TablicaPlaner_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add Then
            If Not _Mjenjam Then
                _Mjenjam = True
                ' Runs the INSERT and fills in the ID from the database. A failed insert
                ' removes the row from the table again.
                If DodajSastanak(e.Row) Then e.Row.AcceptChanges() Else e.Row.RejectChanges()
                _Mjenjam = False
            End If
        ElseIf e.Action = DataRowAction.Delete Then
            If Not _Mjenjam Then
                _Mjenjam = True
                If BrisiSastanak(e.Row) Then
                    'ako je sve proÅ¡lo u redu na obje tjablice, prihvati promjene
                    _TablicaPlaner.AcceptChanges()
                Else
                    _TablicaPlaner.RejectChanges()
                End If
                _Mjenjam = False
            End If
        ElseIf e.Action = DataRowAction.Change Then
            If Not _Mjenjam Then
                _Mjenjam = True
                If UrediSastanak(e.Row) Then
                    'ako je sve proÅ¡lo u redu na obje tjablice, prihvati promjene
                    _TablicaPlaner.AcceptChanges()
                Else
                    ' A failed update restores only this row's original values, while a successful
                    ' one accepts pending changes across the whole table.
                    e.Row.RejectChanges()
                End If
                _Mjenjam = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Column order here must match the SELECT order in PopuniSastanke, because rows are filled by
    ''' index.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaPlaner = New DataTable("Planer")

        With _TablicaPlaner.Columns
            .Add("ID", GetType(Integer))
            .Add("DatumOd", GetType(Date))
            .Add("DatumDo", GetType(Date))
            .Add("Tekst", GetType(String))
            .Add("A", GetType(Byte))
            .Add("R", GetType(Byte))
            .Add("G", GetType(Byte))
            .Add("B", GetType(Byte))
            .Add("Vrsta", GetType(Byte))
            ' A default of 0 gives Vrsta a value in loaded rows and in new rows that never set it,
            ' and the INSERT and UPDATE commands both send that value.
            .Item("Vrsta").DefaultValue = 0
        End With

        ' These two lines are the only place where handlers are attached, and they go on the table
        ' created just above.
        AddHandler _TablicaPlaner.RowChanged, AddressOf TablicaPlaner_RowChanged
        AddHandler _TablicaPlaner.RowDeleting, AddressOf TablicaPlaner_RowDeleting

    End Function
#Region " IDisposable Support "
    Private disposedValue As Boolean = False
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            _TablicaPlaner.Dispose()
            ' Clearing bPlaner removes the shared reference that the constructor set.
            bPlaner = Nothing
        End If
        disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Order matters here: the table and its handlers must exist before PopuniSastanke fills the
    ''' table.
    ''' </summary>
    Sub New()
        bPlaner = Me
        InicijalizirajTablice()
        PopuniSastanke()
    End Sub
End Class
