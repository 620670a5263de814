Imports System.Data
Imports System.Data.SQLite
''' <summary>
''' Keeps the comment templates from PredlosciKomentari in Tablica, loading them on construction.
''' Each add or delete is applied to the in-memory table only after the database step succeeds.
''' </summary>
Public Class KlasaPredlosci
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _Tablica As DataTable

    Public Property Tablica As DataTable
        Get
            Return _Tablica
        End Get
        Set
            _Tablica = Value
            NotifyPropertyChanged("Tablica")
        End Set
    End Property

    ''' <summary>
    ''' The three columns receive ID, Naziv and Predlozak by position, so the database's Naziv lands
    ''' in Naslov.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        _Tablica = New DataTable("Predlosci")

        With _Tablica.Columns
            .Add("ID", GetType(Int32))
            .Add("Naslov", GetType(String))
            .Add("Predlozak", GetType(String))
        End With

    End Function
    ''' <summary>
    ''' Returns False without touching the database when the title already exists in Tablica.
    ''' Otherwise it inserts the template and adds the row with its new ID, returning True only
    ''' then.
    ''' </summary>
    Public Function DodajRedak(_UnosNaslov As String, _UnosPredlozak As String) As Boolean

        ' Doubling single quotes keeps a title that contains an apostrophe valid inside the filter
        ' expression.
        If _Tablica.Select("Naslov='" & _UnosNaslov.Replace("'", "''") & "'").Length > 0 Then Return False

        Dim NoviRedak As DataRow

        Using sqlKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                sqlKonekcija.Open()

                ' The INSERT and last_insert_rowid run in one command on the same connection, so
                ' ExecuteScalar returns the ID just generated.
                Dim sqlUpit As String = "INSERT INTO PredlosciKomentari(Naziv, Predlozak) VALUES (@Naziv, @Predlozak);SELECT last_insert_rowid()"

                Dim sqlCMD As New SQLiteCommand(sqlUpit, sqlKonekcija)

                With sqlCMD.Parameters
                    .AddWithValue("@Naziv", _UnosNaslov)
                    .AddWithValue("@Predlozak", _UnosPredlozak)
                End With

                Dim vrati = sqlCMD.ExecuteScalar()

                Dim iRez As Integer = -1


                ' A null or DBNull result counts as a failure: the message box reports it and the
                ' method returns False.
                If vrati IsNot Nothing AndAlso Not vrati.Equals(DBNull.Value) Then
                    iRez = CType(vrati, Integer)
                Else
                    Throw New Exception("Unos prometa nije uspio !!!" & vbNewLine & "Baza je vratila -1")
                End If

                If iRez > -1 Then
                    NoviRedak = _Tablica.NewRow
                    DodajRedak = True

                    NoviRedak("ID") = iRez
                    NoviRedak("Naslov") = _UnosNaslov
                    NoviRedak("Predlozak") = _UnosPredlozak

                    _Tablica.Rows.Add(NoviRedak)
                End If

            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly, "Unos predloška")

            End Try

        End Using

    End Function

    ''' <summary>
    ''' Deletes by the row's ID and returns False if that ID is not in Tablica. The row is removed
    ''' from Tablica only when the database reports at least one deleted row.
    ''' </summary>
    Public Function BrisiRedak(redak As DataRow) As Boolean

        If _Tablica.Select("ID=" & redak("ID").ToString).Length = 0 Then Return False

        Using sqlKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                sqlKonekcija.Open()

                Dim sqlUpit As String = "DELETE FROM PredlosciKomentari WHERE ID = " & redak("ID").ToString

                Dim sqlCMD As New SQLiteCommand(sqlUpit, sqlKonekcija)

                If sqlCMD.ExecuteNonQuery() > 0 Then
                    BrisiRedak = True
                    _Tablica.Rows.Remove(redak)
                End If

            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly, "Unos predloška")

            End Try

        End Using


    End Function

    ''' <summary>
    ''' Clears Tablica and refills it from the database. On an error the message is shown, and the
    ''' table keeps whatever rows were read before the failure.
    ''' </summary>
    Private Function Popuni() As Byte

        Using sqlKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                _Tablica.Rows.Clear()
                sqlKonekcija.Open()
                Dim sqlUpit As String = "SELECT ID, Naziv, Predlozak FROM PredlosciKomentari"

                Dim sqlCMD As New SQLiteCommand(sqlUpit, sqlKonekcija)

                Dim sqlReader As SQLiteDataReader = sqlCMD.ExecuteReader

                Dim TablicaReda As DataRow

                While sqlReader.Read

                    TablicaReda = _Tablica.NewRow

                    For i = 0 To sqlReader.FieldCount - 1
                        TablicaReda(i) = sqlReader(i)
                    Next

                    _Tablica.Rows.Add(TablicaReda)

                End While

                sqlReader.Close()
                sqlReader = Nothing


            Catch ex As Exception
                MsgBox(ex.Message, vbOKOnly, "Popunjavanje")
            End Try

        End Using
    End Function


    Public Sub NotifyPropertyChanged(ByVal info As String)

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))

    End Sub

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The table must exist before Popuni fills it.
    ''' </summary>
    Public Sub New()

        InicijalizirajTablice()
        Popuni()

    End Sub
End Class
