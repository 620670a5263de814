' Keeps an in-memory DataTable of exchange-rate rows for one selected currency in step with the
' SQLite table Tecaj. Setting OdabranaValuta reloads the table through Popuni, and user edits
' raise RowChanged or RowDeleted, which the handler routes to an insert, delete or update call
' that opens its own connection from bOpcijeLokalno.ConnectionString. A successful write commits
' the table with AcceptChanges, and a failed one rolls it back with RejectChanges. The _popunjavam
' flag is shared by the loader and the handler so that loading and committing never write back.
' The constructor assigns the instance to bTecaj, and Dispose clears it.
Imports System.Data.SQLite
Public Class Tecaj
    Implements IDisposable

    ''' <summary>
    ''' Popuni copies reader fields by position and DodajTecaj writes the new ID into redak(0), so
    ''' the column order set in the constructor has to stay ID, Datum, Jedinica, Iznos.
    ''' </summary>
    Private _TablicaTecaj As DataTable
    Property TablicaTecaj As DataTable
        Get
            Return _TablicaTecaj
        End Get
        Set(value As DataTable)

        End Set
    End Property
    ''' <summary>
    ''' A value of -1 means no currency is selected, and Popuni then leaves the table empty.
    ''' Assigning any value reloads the table at once, even when the value is unchanged.
    ''' </summary>
    Private _OdabranaValuta As Integer = -1
    Property OdabranaValuta As Integer
        Get
            Return _OdabranaValuta
        End Get
        Set(value As Integer)
            _OdabranaValuta = value
            Popuni()
        End Set
    End Property
    ''' <summary>
    ''' While this is True the row-change handler ignores every event.
    ''' </summary>
    Private _popunjavam As Boolean
    Property Popunjavam As Boolean
        Get
            Return _popunjavam
        End Get
        Set(value As Boolean)
            _popunjavam = value
        End Set
    End Property

    Public Sub New()
        ' ovo kod implementacije Disposable 
        bTecaj = Me
        ' tvoj code 
        _TablicaTecaj = New DataTable("Tecaj")
        With _TablicaTecaj.Columns
            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(Date))
            ' Datum is unique only within the loaded rows, which all belong to one currency. A
            ' second row with the same date fails inside the DataTable before any database call.
            .Item("Datum").Unique = True
            ' Now.Date is read once here, so new rows default to the date on which this object was
            ' created.
            .Item("Datum").DefaultValue = Now.Date
            .Add("Jedinica", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Item("Datum").AllowDBNull = False
            .Item("Jedinica").AllowDBNull = False
            .Item("Jedinica").DefaultValue = 1
            .Item("Iznos").AllowDBNull = False
        End With
        AddHandler _TablicaTecaj.RowChanged, AddressOf TablicaValute_RowChanged

        ' RowDeleted fires after the row is marked deleted, so ObrisiTecaj reads its original
        ' ID.
        AddHandler _TablicaTecaj.RowDeleted, AddressOf TablicaValute_RowChanged
    End Sub
    ''' <summary>
    ''' Also handles RowDeleted. The _popunjavam flag blocks re-entry, because AcceptChanges and
    ''' RejectChanges raise RowChanged again. It also keeps rows added by Popuni from being written
    ''' back to the database.
    ''' </summary>
    Private Sub TablicaValute_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not _popunjavam Then
            _popunjavam = True
            ' AcceptChanges and RejectChanges act on the whole table, not only on e.Row. After a
            ' rejection a new row disappears, a deleted row comes back and an edited row regains
            ' its original values.
            Select Case e.Action
                Case DataRowAction.Add
                    If DodajTecaj(e.Row) Then
                        _TablicaTecaj.AcceptChanges()
                    Else
                        _TablicaTecaj.RejectChanges()
                    End If
                Case DataRowAction.Delete
                    If ObrisiTecaj(e.Row) Then
                        _TablicaTecaj.AcceptChanges()
                    Else
                        _TablicaTecaj.RejectChanges()
                    End If
                Case DataRowAction.Change
                    If UrediTecaj(e.Row) Then
                        _TablicaTecaj.AcceptChanges()
                    Else
                        _TablicaTecaj.RejectChanges()
                    End If



            End Select
            _popunjavam = False
        End If
    End Sub

    ''' <summary>
    ''' The ID is MAX(ID)+1 over the whole Tecaj table, across all currencies. For example, a
    ''' maximum of 41 gives 42. Writing it into redak(0) raises another RowChanged event, which the
    ''' flag set by the handler suppresses.
    ''' </summary>
    Private Function DodajTecaj(redak As DataRow) As Boolean
        DodajTecaj = False
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim naredba As New SQLiteCommand("SELECT MAX(ID) FROM Tecaj", veza)
                Dim vrj As Object = naredba.ExecuteScalar
                ' MAX over an empty table returns DBNull, so the first row ever stored gets ID 0.
                If vrj IsNot Nothing AndAlso Not vrj.Equals(DBNull.Value) Then
                    redak(0) = CInt(vrj) + 1
                Else
                    redak(0) = 0
                End If
                naredba.CommandText = "INSERT INTO Tecaj (ID, IDValuta, Datum, Jedinica, Iznos) VALUES (@ID, @IDValuta, @Datum, @Jedinica, @Iznos)"
                With naredba.Parameters
                    .AddWithValue("@ID", redak("ID"))
                    ' IDValuta comes from the current selection, not from the row. Rows added
                    ' while the selection is -1 are stored with -1.
                    .AddWithValue("@IDValuta", _OdabranaValuta)
                    ' .Date strips the time, so stored dates compare equal to the loaded ones.
                    .AddWithValue("@Datum", CDate(redak("Datum")).Date)
                    .AddWithValue("@Jedinica", redak("Jedinica"))
                    .AddWithValue("@Iznos", redak("Iznos"))
                End With
                ' Success requires exactly one affected row.
                If naredba.ExecuteNonQuery = 1 Then DodajTecaj = True
            Catch ex As SQLiteException
                MsgBox(ex.Message)
                DodajTecaj = False
            Finally
                veza.Close()
            End Try
        End Using
    End Function

    Private Function ObrisiTecaj(redak As DataRow) As Boolean
        ObrisiTecaj = False
            Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                veza.Open()
                Dim naredba As New SQLiteCommand("DELETE FROM Tecaj WHERE ID =@ID", veza)
                ' A deleted row only exposes its Original version, so the current value cannot be
                ' read here.
                naredba.Parameters.AddWithValue("@ID", redak("ID", DataRowVersion.Original))
                If naredba.ExecuteNonQuery = 1 Then ObrisiTecaj = True
                Catch ex As SQLiteException
                    MsgBox(ex.Message)
                    ObrisiTecaj = False
                Finally
                    veza.Close()
                End Try
            End Using
    End Function

    Private Function UrediTecaj(redak As DataRow) As Boolean
        UrediTecaj = False
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                ' IDValuta is not updated, so an edited rate stays with its currency.
                Dim naredba As New SQLiteCommand("UPDATE Tecaj SET Datum = @Datum, Jedinica = @Jedinica, Iznos = @Iznos WHERE ID = @ID", veza)
                With naredba.Parameters
                    .AddWithValue("@Datum", CDate(redak("Datum")).Date)
                    .AddWithValue("@Jedinica", redak("Jedinica"))
                    .AddWithValue("@Iznos", redak("Iznos"))
                    .AddWithValue("@ID", redak("ID"))
                End With
                If naredba.ExecuteNonQuery = 1 Then UrediTecaj = True
            Catch ex As SQLiteException
                MsgBox(ex.Message)
                UrediTecaj = False
            Finally
                veza.Close()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' The flag is set before Clear and Add so that neither the removals nor the loaded rows reach
    ''' the handler's database calls.
    ''' </summary>
    Function Popuni() As Byte
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _popunjavam = True

                _TablicaTecaj.BeginLoadData()
                _TablicaTecaj.Rows.Clear()

                ' Committing the cleared state means the removed rows are not left as pending
                ' deletions.
                _TablicaTecaj.AcceptChanges()
                If _OdabranaValuta > -1 Then


                    veza.Open()
                    Dim red As DataRow = Nothing
                    Dim naredba As New SQLiteCommand("SELECT ID, Datum, Jedinica, Iznos  FROM Tecaj WHERE IDValuta= @IDValute ORDER BY Datum", veza)
                    naredba.Parameters.AddWithValue("@IDValute", _OdabranaValuta)
                    ' CloseConnection closes the connection together with the reader.
                    Dim sdr As SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)

                    Do While sdr.Read = True

                        red = _TablicaTecaj.NewRow()


                        For i = 0 To sdr.FieldCount - 1
                            ' Reader fields ID, Datum, Jedinica and Iznos map to table columns 0
                            ' to 3 in that order.
                            red(i) = sdr(i)
                        Next i
                        _TablicaTecaj.Rows.Add(red)


                    Loop

                    sdr.Close()
                    sdr = Nothing
                    ' Loaded rows become Unchanged, so later edits register as Change against the
                    ' database values.
                    _TablicaTecaj.AcceptChanges()

                End If
            Catch ex As Exception
                ' Any error is shown here, and rows read before the failure stay in the table.
                MsgBox("Došlo je do greške kod popunjavanja tečajeva!!!" & vbNewLine & "Opis greške : " & ex.Message, vbOKOnly + vbCritical, "Greška")
            Finally
                ' Running in Finally ensures that the table leaves load mode and the handler is
                ' re-enabled, even after an error.
                _TablicaTecaj.EndLoadData()
                _popunjavam = False
            End Try
        End Using
    End Function
#Region " IDisposable Support "
    ' Detect redundant calls
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing argument is not consulted, so both dispose paths do the same work.
        If Not Me.disposedValue Then
            _TablicaTecaj.Dispose()

            bTecaj = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' There is no finalizer body in this class, and this call keeps the runtime from
        ' finalizing the object.
        GC.SuppressFinalize(Me)
        ' vidi Dispose(ByVal disposing As Boolean) iznad
    End Sub
#End Region
#End Region

End Class
