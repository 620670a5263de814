' Two classes keep in-memory DataTables in step with a local SQLite database and report their
' contents. Zabiljeske loads every row of the Zabiljeske table, then writes each later addition,
' edit or deletion back through its table event handlers, accepting or rejecting the table's
' changes according to the database result. ZiracUplate loads the movements of one selected giro
' account, splits each amount into a Zaduzenje or Razduzenje column, and recomputes sum, average,
' minimum and maximum of both after row changes, raising PropertyChanged for each. In each class a
' Boolean flag, set during loading and during the handlers' own table calls, stops those handlers
' from reacting to changes the class makes itself. Each constructor builds its tables before
' anything fills them and stores the instance in an outside field that Dispose clears.
Option Compare Text

Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Owns the notes table and mirrors it into SQLite, so user edits to TablicaZabiljeske reach the
''' database through the row events hooked in InicijalizirajTablice.
''' </summary>
Public Class Zabiljeske
    Implements IDisposable
    ''' <summary>
    ''' Auto-property, so its backing field _TablicaZabiljeske is what the rest of the class reads
    ''' and replaces directly.
    ''' </summary>
    Public Property TablicaZabiljeske As DataTable
    ''' <summary>
    ''' While True, the RowChanged and RowDeleting handlers skip the database write; it is raised
    ''' around the bulk load and around each handler's own AcceptChanges/RejectChanges and ID
    ''' write-back.
    ''' </summary>
    Private _Mjenjam As Boolean 'ne okidaj promjenu reda kada ručno mjenjam selekciju

    ''' <summary>
    ''' Rebuilds the table from scratch: clears it, reads every stored note and copies reader
    ''' columns into the new row by position, so the SELECT column order must stay identical to the
    ''' column order in InicijalizirajTablice.
    ''' </summary>
    Public Function PopuniZabiljeske() As Byte

        Using CN As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)


            Try
                ' Set before rows are added so each Rows.Add below, which raises RowChanged with
                ' Action Add, is not sent back to the database as a new insert.
                _Mjenjam = True
                _TablicaZabiljeske.BeginLoadData()
                _TablicaZabiljeske.Rows.Clear()

                CN.Open()
                Dim SQL As String = "SELECT ID, Rtf, Datum, Vrsta, IDPartner " _
                                & "FROM Zabiljeske"
                Dim CMD As New SQLite.SQLiteCommand(SQL, CN)
                Dim reader As SQLite.SQLiteDataReader
                ' CloseConnection ties the connection's lifetime to the reader, so closing the
                ' reader also closes the connection.
                reader = CMD.ExecuteReader(CommandBehavior.CloseConnection)
                Dim novired As DataRow = Nothing

                Do While reader.Read

                    novired = _TablicaZabiljeske.NewRow

                    For i As Integer = 0 To reader.FieldCount - 1
                        novired(i) = reader(i)
                    Next

                    _TablicaZabiljeske.Rows.Add(novired)
                Loop
                reader.Close()
                reader = Nothing


            Catch ex As Exception
                MsgBox("Greška kod popunjavanja zabilješki !!!" & vbNewLine _
                       & "Opis greške :" & vbNewLine _
                       & ex.Message, MsgBoxStyle.Critical, "Greška")

            Finally
                ' In Finally so load mode ends even when opening or reading fails, leaving
                ' whatever rows were read before the error.
                _TablicaZabiljeske.EndLoadData()
                ' Marks every loaded row Unchanged so none of them counts as a pending addition
                ' for a later AcceptChanges or RejectChanges.
                _TablicaZabiljeske.AcceptChanges()
                _Mjenjam = False
                CN.Dispose()
            End Try


        End Using
    End Function

    ''' <summary>
    ''' Deletes the stored note with the row's ID. Returns True only when a row matched; greska is
    ''' set only on an exception, so a caller can tell "no such ID" (False, greska False) from a
    ''' database failure (False, greska True).
    ''' </summary>
    Private Function BrisiZabiljesku(ByVal redak As DataRow, Optional ByRef greska As Boolean = False) As Boolean
        Using CN As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                CN.Open()
                Dim SQL As String
                Dim CMD As SQLite.SQLiteCommand
                '--[1]Brisi zabiljesku----------------------------------------------------------------------------------------------------------------------
                SQL = "DELETE FROM Zabiljeske WHERE ID =@ID"
                CMD = New SQLite.SQLiteCommand(SQL, CN)
                CMD.Parameters.AddWithValue("@ID", redak("ID"))
                If CMD.ExecuteNonQuery > 0 Then
                    Return True
                Else
                    Return False
                End If


            Catch ex As Exception
                greska = True
                MsgBox("Brisanje zabilješke nije uspjelo !!!" & vbNewLine _
                       & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                CN.Close()

            End Try
        End Using

    End Function

    ''' <summary>
    ''' Writes all four data columns of the row back over the stored note with the same ID; True
    ''' only when at least one row was updated, False after a shown error or no match.
    ''' </summary>
    Private Function UrediZabiljesku(ByVal redak As DataRow) As Boolean
        Using CN As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                CN.Open()
                Dim SQL As String
                Dim CMD As SQLite.SQLiteCommand
                '--[1]Uredi zabiljesku----------------------------------------------------------------------------------------------------------------------
                SQL = "UPDATE Zabiljeske SET " _
                & "Rtf = @Rtf, " _
                & "Datum = @Datum, " _
                & "IDPartner = @IDPartner, " _
                & "Vrsta = @Vrsta " _
                & "WHERE ID =@ID "
                CMD = New SQLite.SQLiteCommand(SQL, CN)
                With CMD.Parameters
                    .AddWithValue("@ID", redak("ID"))
                    .AddWithValue("@Rtf", redak("Rtf"))
                    .AddWithValue("@Datum", redak("Datum"))
                    .AddWithValue("@IDPartner", redak("IDPartner"))
                    .AddWithValue("@Vrsta", redak("Vrsta"))
                End With

                If CMD.ExecuteNonQuery > 0 Then
                    Return True
                Else
                    Return False
                End If


            Catch ex As Exception
                MsgBox("Promjena zabilješke nije uspjela !!!" & vbNewLine _
                       & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                CN.Close()

            End Try
        End Using

    End Function

    ''' <summary>
    ''' Inserts the row without its ID so SQLite assigns one, then copies that ID into the DataRow
    ''' so later updates and deletes can address the stored note.
    ''' </summary>
    Private Function DodajZabiljesku(redak As DataRow) As Boolean


        Using CN As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                CN.Open()
                '--[1]Unesi zabiljesku----------------------------------------------------------------------------------------------------------------------
                Dim SQL As String = "INSERT INTO Zabiljeske " _
                    & "(Rtf, Datum, IDPartner, Vrsta) " _
                    & "VALUES (@Rtf, @Datum, @IDPartner, @Vrsta)"
                Dim CMD As New SQLite.SQLiteCommand(SQL, CN)
                With CMD.Parameters
                    .AddWithValue("@Rtf", redak("Rtf"))
                    .AddWithValue("@Datum", redak("Datum"))
                    .AddWithValue("@IDPartner", redak("IDPartner"))
                    .AddWithValue("@Vrsta", redak("Vrsta"))
                End With
                If CMD.ExecuteNonQuery > 0 Then
                    ' last_insert_rowid belongs to the connection, so it is read through the same
                    ' command on the still-open connection before Finally closes it.
                    CMD.CommandText = "SELECT last_insert_rowid()"
                    Dim ROWID = CMD.ExecuteScalar()
                    If ROWID IsNot Nothing AndAlso Not ROWID.Equals(DBNull.Value) Then
                        ' Writing the ID raises RowChanged again with Action Change; the caller
                        ' already holds _Mjenjam True, so that nested event does not trigger an
                        ' UPDATE.
                        redak("ID") = CInt(ROWID)
                    Else
                        ' Goes to the Catch below, which shows the message and returns False, so
                        ' the caller rejects the newly added row.
                        Throw New Exception("Vraćanje ID-a")
                    End If

                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                MsgBox("Unos zabilješke nije uspio !!!" & vbNewLine _
& "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                Return False
            Finally
                CN.Close()

            End Try

        End Using
    End Function

    ''' <summary>
    ''' Runs before the table removes the row, so the stored note is deleted first. The flag is set
    ''' around AcceptChanges/RejectChanges so events they raise are ignored.
    ''' </summary>
    Private Sub TablaZabiljeske_RowDeleting(sender As Object, e As DataRowChangeEventArgs)
        Dim greska As Boolean = False
        If Not _Mjenjam Then
            Try
                _Mjenjam = True
                If BrisiZabiljesku(e.Row, greska) Then
                    _TablicaZabiljeske.AcceptChanges()
                Else
                    _TablicaZabiljeske.RejectChanges()
                End If
            Catch ex As Exception
                MsgBox("Greška kod brisanja zabilješke !!!", MsgBoxStyle.Critical, "Greška")
            Finally
                _Mjenjam = False
            End Try
        End If
        ' Thrown only when the database delete raised an exception, not when no row matched, and
        ' only after the flag is reset; the exception travels to the code that called Delete.
        If greska Then Throw New DataException("Brisanje zabilješke nije uspjelo.")
    End Sub

    ''' <summary>
    ''' Dispatches on the row action. For Add, success leaves the row Unchanged with its new ID, and
    ''' failure lets RejectChanges drop the added row; for Change, failure rolls the row back to its
    ''' last accepted values. RejectChanges and AcceptChanges act on the whole table, not only
    ''' e.Row.
    ''' </summary>
    Private Sub TablaZabiljeske_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add Then
            If Not _Mjenjam Then
                _Mjenjam = True
                If DodajZabiljesku(e.Row) Then
                    _TablicaZabiljeske.AcceptChanges()
                Else
                    _TablicaZabiljeske.RejectChanges()
                End If
                _Mjenjam = False
            End If
        ElseIf e.Action = DataRowAction.Delete Then
            If Not _Mjenjam Then
                _Mjenjam = True
                If BrisiZabiljesku(e.Row) Then
                    _TablicaZabiljeske.AcceptChanges()
                Else
                    _TablicaZabiljeske.RejectChanges()
                End If
                _Mjenjam = False
            End If

        ElseIf e.Action = DataRowAction.Change Then
            If Not _Mjenjam Then
                _Mjenjam = True
                If UrediZabiljesku(e.Row) Then
                    _TablicaZabiljeske.AcceptChanges()
                Else
                    _TablicaZabiljeske.RejectChanges()
                End If
                _Mjenjam = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Declares the columns in the same order as the SELECT in PopuniZabiljeske, then hooks the
    ''' write-back handlers; the constructor calls it before loading so the table exists when rows
    ''' arrive.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        _TablicaZabiljeske = New DataTable("Zabiljeske")
        With _TablicaZabiljeske.Columns

            .Add("ID", GetType(Integer))
            .Add("Rtf", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Vrsta", GetType(Integer))
            ' A row added without a Vrsta value carries 0 into the INSERT instead of a null.
            .Item("Vrsta").DefaultValue = 0
            .Add("IDPartner", GetType(Integer))
        End With


        AddHandler _TablicaZabiljeske.RowChanged, AddressOf TablaZabiljeske_RowChanged
        AddHandler _TablicaZabiljeske.RowDeleting, AddressOf TablaZabiljeske_RowDeleting

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Runs whether or not disposing is True, releasing the table and clearing the outside
            ' reference set in the constructor.
            _TablicaZabiljeske.Dispose()
            bZabiljeske = Nothing

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Order matters: the instance is published first, then the table is built and its handlers
    ''' attached, then the stored notes are loaded under the _Mjenjam guard.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        bZabiljeske = Me
        InicijalizirajTablice()
        PopuniZabiljeske()
    End Sub

End Class

''' <summary>
''' Holds one giro account's movements and eight bindable statistics over them; assigning
''' IDOdabraniZiro reloads the rows, and any row change or filter change recomputes the statistics.
''' </summary>
Public Class ZiracUplate
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' True only while Popuni is loading; suppresses statistic recomputation per added row and a
    ''' reload from the IDOdabraniZiro setter.
    ''' </summary>
    Private _Popunavam As Boolean

    ''' <summary>
    ''' Exposes the load flag so outside code can also hold back recomputation and reloads while it
    ''' sets several values.
    ''' </summary>
    Public Property Popunjavam() As Boolean
        Get
            Return _Popunavam
        End Get
        Set(ByVal obj As Boolean)
            _Popunavam = obj
        End Set
    End Property

#Region "Računaj uplate zadužio za ovaj mjesec"

    Public Event PropertyChanged As PropertyChangedEventHandler _
   Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _UplateSUM As Decimal
    ''' <summary>
    ''' Each statistic setter raises PropertyChanged with a string that must match the property name
    ''' exactly for bindings to refresh.
    ''' </summary>
    Public Property UplateSUM() As Decimal
        Get
            Return _UplateSUM
        End Get
        Set(ByVal value As Decimal)
            _UplateSUM = value
            NotifyPropertyChanged("UplateSUM")
        End Set
    End Property

    Private _UplateAVG As Decimal
    Public Property UplateAVG() As Decimal
        Get
            Return _UplateAVG
        End Get
        Set(ByVal value As Decimal)
            _UplateAVG = value
            NotifyPropertyChanged("UplateAVG")
        End Set
    End Property

    Private _UplateMIN As Decimal
    Public Property UplateMIN() As Decimal
        Get
            Return _UplateMIN
        End Get
        Set(ByVal value As Decimal)
            _UplateMIN = value
            NotifyPropertyChanged("UplateMIN")
        End Set
    End Property

    Private _UplateMAX As Decimal
    Public Property UplateMAX() As Decimal
        Get
            Return _UplateMAX
        End Get
        Set(ByVal value As Decimal)
            _UplateMAX = value
            NotifyPropertyChanged("UplateMAX")
        End Set
    End Property

    Private _IsplateSUM As Decimal
    Public Property IsplateSUM() As Decimal
        Get
            Return _IsplateSUM
        End Get
        Set(ByVal value As Decimal)
            _IsplateSUM = value
            NotifyPropertyChanged("IsplateSUM")
        End Set
    End Property

    Private _IsplateAVG As Decimal
    Public Property IsplateAVG() As Decimal
        Get
            Return _IsplateAVG
        End Get
        Set(ByVal value As Decimal)
            _IsplateAVG = value
            NotifyPropertyChanged("IsplateAVG")
        End Set
    End Property

    Private _IsplateMIN As Decimal
    Public Property IsplateMIN() As Decimal
        Get
            Return _IsplateMIN
        End Get
        Set(ByVal value As Decimal)
            _IsplateMIN = value
            NotifyPropertyChanged("IsplateMIN")
        End Set
    End Property

    Private _IsplateMAX As Decimal
    Public Property IsplateMAX() As Decimal
        Get
            Return _IsplateMAX
        End Get
        Set(ByVal value As Decimal)
            _IsplateMAX = value
            NotifyPropertyChanged("IsplateMAX")
        End Set
    End Property

    Private _FilterTablica As String = String.Empty
    ''' <summary>
    ''' Write-only filter expression passed to DataTable.Compute; assigning it immediately
    ''' recomputes all eight statistics over the rows it selects.
    ''' </summary>
    Public WriteOnly Property FilterTablica As String

        Set(ByVal obj As String)
            _FilterTablica = obj
            Tabla_RowChanged(Nothing, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Ignores sender and e, so Popuni and the FilterTablica setter call it with Nothing. Each
    ''' aggregate sits in its own Try because Compute returns DBNull when no row matches and CDec
    ''' then throws, which becomes 0 for that figure only. Example: Zaduzenje values 100, 50 and a
    ''' null give SUM 150, AVG 75, MIN 50, MAX 100, since the null is skipped.
    ''' </summary>
    Private Sub Tabla_RowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If Not Popunjavam Then
            Try
                UplateSUM = CDec(_TablicaUplate.Compute("SUM(Zaduzenje)", _FilterTablica))
            Catch ex As Exception
                UplateSUM = 0D
            End Try
            Try
                UplateAVG = CDec(_TablicaUplate.Compute("AVG(Zaduzenje)", _FilterTablica))
            Catch ex As Exception
                UplateAVG = 0D
            End Try
            Try
                UplateMAX = CDec(_TablicaUplate.Compute("MAX(Zaduzenje)", _FilterTablica))
            Catch ex As Exception
                UplateMAX = 0D
            End Try
            Try
                UplateMIN = CDec(_TablicaUplate.Compute("MIN(Zaduzenje)", _FilterTablica))
            Catch ex As Exception
                UplateMIN = 0D
            End Try
            Try
                IsplateSUM = CDec(_TablicaUplate.Compute("SUM(Razduzenje)", _FilterTablica))
            Catch ex As Exception
                IsplateSUM = 0D
            End Try
            Try
                IsplateAVG = CDec(_TablicaUplate.Compute("AVG(Razduzenje)", _FilterTablica))
            Catch ex As Exception
                IsplateAVG = 0D
            End Try
            Try
                IsplateMAX = CDec(_TablicaUplate.Compute("MAX(Razduzenje)", _FilterTablica))
            Catch ex As Exception
                IsplateMAX = 0D
            End Try
            Try
                IsplateMIN = CDec(_TablicaUplate.Compute("MIN(Razduzenje)", _FilterTablica))
            Catch ex As Exception
                IsplateMIN = 0D
            End Try

        End If
    End Sub

#End Region


#Region "Tabla za kombo - Uplata i isplata"
    ''' <summary>
    ''' Two fixed rows, ID 0 "Uplata" and ID 1 "Isplata", used as a lookup list.
    ''' </summary>
    Public Property TablicaZaKombo() As DataTable

    ''' <summary>
    ''' The first seven columns of the movements table receive the SELECT columns by position in
    ''' Popuni, so Komentar lands in Opis and IDDokument in IDDokumenta; Zaduzenje and Razduzenje
    ''' are filled by Popuni's classification, not from the reader.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        _TablicaZaKombo = New DataTable("TablicaZaKombo")
        With _TablicaZaKombo.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))

            _TablicaZaKombo.Rows.Add(0, "Uplata")
            _TablicaZaKombo.Rows.Add(1, "Isplata")

        End With

        _TablicaUplate = New DataTable("UplateIsplate")
        With _TablicaUplate.Columns

            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Iznos", GetType(Decimal))
            .Add("Opis", GetType(String))
            .Add("Vrsta", GetType(Integer))
            .Add("IDDokumenta", GetType(Integer))
            .Add("VrstaDokumenta", GetType(Integer))
            .Add("Zaduzenje", GetType(Decimal))
            .Add("Razduzenje", GetType(Decimal))

        End With
        AddHandler _TablicaUplate.RowChanged, AddressOf Tabla_RowChanged
        ' RowDeleted is hooked to the same handler so removing a row also refreshes the
        ' statistics.
        AddHandler _TablicaUplate.RowDeleted, AddressOf Tabla_RowChanged
    End Function

#End Region

#Region "Žiro račun"
    Private _IDOdabrani As Integer
    ''' <summary>
    ''' Setting a new account ID reloads the movements at once unless a load is in progress; a
    ''' negative ID leaves the table empty and all statistics at 0.
    ''' </summary>
    Public Property IDOdabraniZiro As Integer
        Get
            Return _IDOdabrani
        End Get
        Set(value As Integer)
            _IDOdabrani = value
            If Not _Popunavam Then
                Popuni()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Defaults to midnight on 1 January of the year the instance is created; DatumDo defaults to
    ''' the creation moment.
    ''' </summary>
    Public Property DatumOd As Date = New Date(Now.Year, 1, 1, 0, 0, 0)
    Public Property DatumDo As Date = Now

    Public Property TablicaUplate As DataTable
    ''' <summary>
    ''' Clears and reloads the selected account's movements ordered by date, filling Zaduzenje or
    ''' Razduzenje for each row, then recomputes the statistics once. Errors are shown in a message
    ''' box and keep the rows read so far.
    ''' </summary>
    Public Function Popuni() As Byte

        Using CN As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)


            Try

                _Popunavam = True

                _TablicaUplate.BeginLoadData()
                _TablicaUplate.Rows.Clear()
                ' Clearing and accepting first means that, for a negative ID, the table is left
                ' empty with no pending changes.
                _TablicaUplate.AcceptChanges()

                If _IDOdabrani > -1 Then
                    CN.Open()
                    Dim novired As DataRow = Nothing
                    Dim SQL As String
                    SQL = "SELECT ID, Datum, Iznos, Komentar, Vrsta, IDDokument,VrstaDokumenta FROM ZiracPromet WHERE IDZirac = @IDZirac ORDER BY Datum"
                    Dim CMD As New SQLite.SQLiteCommand(SQL, CN)
                    CMD.Parameters.AddWithValue("@IDZirac", _IDOdabrani)

                    Dim reader As SQLite.SQLiteDataReader
                    reader = CMD.ExecuteReader(CommandBehavior.CloseConnection)


                    Do While reader.Read

                        novired = _TablicaUplate.NewRow

                        For i As Integer = 0 To reader.FieldCount - 1
                            novired(i) = reader(i)
                        Next
                        'Zaduženje
                        If novired("Vrsta").ToString = "0" Then
                            'ručna uplata
                            If CDec(novired("Iznos")) > 0D Then
                                novired("Zaduzenje") = novired("Iznos")
                                'ručna isplata
                            Else
                                novired("Razduzenje") = -CDec(novired("Iznos"))
                            End If
                            'Računi i troškovi isplata
                        Else
                            'Veleprodaja,Maloprodaja,Trošak
                            Select Case novired("VrstaDokumenta").ToString
                                ' For these document types Iznos is copied to Zaduzenje as it
                                ' stands, even when negative; type "2" always goes to Razduzenje
                                ' with the sign flipped, so Iznos -300 gives 300.
                                Case "0", "1"
                                    novired("Zaduzenje") = novired("Iznos")
                                    'UROT računi
                                Case "2"
                                    novired("Razduzenje") = -CDec(novired("Iznos"))
                                    'Ostali računi
                                Case Else
                                    If CDec(novired("Iznos")) > 0D Then
                                        novired("Zaduzenje") = novired("Iznos")
                                    Else
                                        novired("Razduzenje") = -CDec(novired("Iznos"))
                                    End If

                            End Select

                        End If
                        ' Raises RowChanged, but Tabla_RowChanged does nothing here because
                        ' _Popunavam is still True.
                        _TablicaUplate.Rows.Add(novired)
                    Loop
                    reader.Close()
                    reader = Nothing
                End If

            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja uplata i isplata na žiro račun!!!" & vbNewLine _
                       & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")

            Finally
                ' The flag is cleared before the explicit recompute below, so the statistics are
                ' calculated once for the whole load, also after an error.
                _Popunavam = False
                _TablicaUplate.EndLoadData()
                Tabla_RowChanged(Nothing, Nothing)

            End Try

        End Using
    End Function

#End Region

    ''' <summary>
    ''' Builds both tables and their handlers before publishing the instance; no rows are loaded
    ''' until IDOdabraniZiro is assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InicijalizirajTablice()
        kGlavna.kZiroUplateIsplate = Me

    End Sub

#Region "Dispose"
    Private disposedValue As Boolean ' Da identificira suvišne pozive

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Tables are released and the outside reference cleared only for an explicit Dispose
            ' call, not when disposing is False.
            If disposing Then
                _TablicaUplate.Dispose()
                _TablicaZaKombo.Dispose()
                kGlavna.kZiroUplateIsplate = Nothing
            End If

            ' Ovdje dodajte vlastiti kôd za oslobađanje nenaslijeđenih resursa, postavite velika polja na "Nothing" itd.
        End If
        Me.disposedValue = True
    End Sub

    ' Ova je naredba Visual Basica dodana kako bi se ispravno implementirao obrazac "Disposable"
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne mijenjajte ovaj kôd. Stavite kôd za čišćenje u dolje definiranu naredbu Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
