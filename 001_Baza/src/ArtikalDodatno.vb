' Holds ten extra values for one article row and moves them between the object and one of nine
' SQLite tables. ArtikalDodatno keeps eight string values and two nullable decimal values, and
' raises PropertyChanged on every set so that listeners such as data bindings see each change.
' ArtikalDodatnoExtended adds the row ID and an ArtikalDodatnoParent value. Its constructor loads
' the row at once, and SpremiArtikalDodatno and ObrisiArtikalDodatno later write or remove that
' row. The three statement builders pick the same table for the same parent value, so load, save
' and delete all address one row as long as IDArtikal and ParentWindow stay unchanged between
' calls.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Tipovi.Class1

''' <summary>
''' Plain data holder with no storage logic of its own; each setter stores the value first and only
''' then notifies, so a handler that reads the property sees the new value.
''' </summary>
Public Class ArtikalDodatno
    Implements INotifyPropertyChanged
    Private mDodatno1 As String
    Private mDodatno2 As String
    Private mDodatno3 As String
    Private mDodatno4 As String
    Private mDodatno5 As String
    Private mDodatno6 As String
    Private mDodatno7 As String
    Private mDodatno8 As String
    ''' <summary>
    ''' The last two values are nullable so that they can be empty; the other eight are strings.
    ''' </summary>
    Private mDodatno9 As Nullable(Of Decimal)
    Private mDodatno10 As Nullable(Of Decimal)

#Region "INotifyPropertyChanged members "
    ' Changed event.
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Raise the PropertyChanged event.
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

    Public Property Dodatno1() As String
        Get
            Return mDodatno1
        End Get
        Set(ByVal Value As String)
            mDodatno1 = Value
            NotifyPropertyChanged("Dodatno1")
        End Set
    End Property
    Public Property Dodatno2() As String
        Get
            Return mDodatno2
        End Get
        Set(ByVal Value As String)
            mDodatno2 = Value
            NotifyPropertyChanged("Dodatno2")
        End Set
    End Property
    Public Property Dodatno3() As String
        Get
            Return mDodatno3
        End Get
        Set(ByVal Value As String)
            mDodatno3 = Value
            NotifyPropertyChanged("Dodatno3")
        End Set
    End Property
    Public Property Dodatno4() As String
        Get
            Return mDodatno4
        End Get
        Set(ByVal Value As String)
            mDodatno4 = Value
            NotifyPropertyChanged("Dodatno4")
        End Set
    End Property
    Public Property Dodatno5() As String
        Get
            Return mDodatno5
        End Get
        Set(ByVal Value As String)
            mDodatno5 = Value
            NotifyPropertyChanged("Dodatno5")
        End Set
    End Property
    Public Property Dodatno6() As String
        Get
            Return mDodatno6
        End Get
        Set(ByVal Value As String)
            mDodatno6 = Value
            NotifyPropertyChanged("Dodatno6")
        End Set
    End Property
    Public Property Dodatno7() As String
        Get
            Return mDodatno7
        End Get
        Set(ByVal Value As String)
            mDodatno7 = Value
            NotifyPropertyChanged("Dodatno7")
        End Set
    End Property
    Public Property Dodatno8() As String
        Get
            Return mDodatno8
        End Get
        Set(ByVal Value As String)
            mDodatno8 = Value
            NotifyPropertyChanged("Dodatno8")
        End Set
    End Property
    Public Property Dodatno9() As Nullable(Of Decimal)
        Get
            Return mDodatno9
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            mDodatno9 = Value
            NotifyPropertyChanged("Dodatno9")
        End Set
    End Property
    Public Property Dodatno10() As Nullable(Of Decimal)
        Get
            Return mDodatno10
        End Get
        Set(ByVal Value As Nullable(Of Decimal))
            mDodatno10 = Value
            NotifyPropertyChanged("Dodatno10")
        End Set
    End Property

End Class

''' <summary>
''' Binds the inherited values to one row, identified by IDArtikal, in the table chosen by
''' ParentWindow.
''' </summary>
Public Class ArtikalDodatnoExtended
    Inherits ArtikalDodatno
    ''' <summary>
    ''' The -1 only lasts until the constructor runs, because the constructor always overwrites it.
    ''' </summary>
    Private _IDArtikal As Integer = -1
    Private _ParentWindow As ArtikalDodatnoParent

    ''' <summary>
    ''' Construction queries the database. If no row exists, the values stay Nothing and no message
    ''' appears; if the query throws, a message box is shown before the constructor returns. The
    ''' load result is discarded here.
    ''' </summary>
    Public Sub New(ByVal inIDArtikal As Integer, inParentWindow As ArtikalDodatnoParent)
        _IDArtikal = inIDArtikal
        ParentWindow = inParentWindow
        UcitajArtikal()
    End Sub

    ''' <summary>
    ''' Changing the ID after construction does not reload anything; the next save or delete simply
    ''' uses the new ID.
    ''' </summary>
    Public Property IDArtikal() As Integer
        Get
            Return _IDArtikal
        End Get
        Set(ByVal Value As Integer)
            _IDArtikal = Value
        End Set
    End Property

    Public Property ParentWindow() As ArtikalDodatnoParent
        Get
            Return _ParentWindow
        End Get
        Set(ByVal Value As ArtikalDodatnoParent)
            _ParentWindow = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when a row was found and read; a missing row returns False without any
    ''' message.
    ''' </summary>
    Public Function UcitajArtikal() As Boolean
        Dim success As Boolean = False
        Dim errormsg As String = String.Empty
        Dim sqlcmd As System.Data.SQLite.SQLiteCommand

        Using conn As New System.Data.SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()
                sqlcmd = New System.Data.SQLite.SQLiteCommand(String.Empty, conn)
                sqlcmd.CommandText = DajSelectString()
                ' CloseConnection makes closing the reader also close the connection.
                Dim reader As SQLiteDataReader = sqlcmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

                ' Only the first row returned is read.
                success = reader.Read()

                If success Then
                    ' Ordinals 0 to 9 follow the column order in DajSelectString, so the two lists
                    ' must change together. ToString turns a NULL (DBNull) into an empty string,
                    ' so the string values are never Nothing after a successful read.
                    Dodatno1 = reader(0).ToString()
                    Dodatno2 = reader(1).ToString()
                    Dodatno3 = reader(2).ToString()
                    Dodatno4 = reader(3).ToString()
                    Dodatno5 = reader(4).ToString()
                    Dodatno6 = reader(5).ToString()
                    Dodatno7 = reader(6).ToString()
                    Dodatno8 = reader(7).ToString()

                    ' NULL numeric columns are skipped rather than cleared, so a value set before
                    ' this call survives when the column is NULL.
                    If Not reader.IsDBNull(8) Then
                        Dodatno9 = reader(8)

                    End If
                    If Not reader.IsDBNull(9) Then
                        Dodatno10 = reader(9)

                    End If
                End If
                reader.Close()
            Catch ex As Exception
                errormsg = ex.Message
                success = False
            Finally
                conn.Close()
            End Try
        End Using

        ' The message box appears only after the connection has been disposed, and only when an
        ' exception was caught.
        If errormsg.Length > 0 Then
            MsgBox(errormsg)
        End If
        Return success
    End Function

    ''' <summary>
    ''' Returns True whenever the statement runs without error, including when no row matched the
    ''' ID.
    ''' </summary>
    Public Function ObrisiArtikalDodatno() As Boolean
        Dim success As Boolean = False
        Dim errormsg As String = String.Empty
        Dim sqlcmd As System.Data.SQLite.SQLiteCommand

        Using conn As New System.Data.SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()
                sqlcmd = New System.Data.SQLite.SQLiteCommand(String.Empty, conn)
                sqlcmd.CommandText = DajDeleteString()
                sqlcmd.ExecuteNonQuery()
                success = True
            Catch ex As Exception
                errormsg = ex.Message
                success = False
            Finally
                conn.Close()
            End Try
        End Using

        If errormsg.Length > 0 Then
            MsgBox(errormsg)
        End If
        Return success
    End Function

    ''' <summary>
    ''' Writes all ten values in one statement inside a transaction; any exception rolls the
    ''' transaction back, shows the message and returns False.
    ''' </summary>
    Public Function SpremiArtikalDodatno() As Boolean
        Dim success As Boolean = False
        Dim errormsg As String = String.Empty
        Dim sqlcmd As System.Data.SQLite.SQLiteCommand

        Using conn As New System.Data.SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim tran As SQLiteTransaction = Nothing
            Try
                conn.Open()
                tran = conn.BeginTransaction
                sqlcmd = New System.Data.SQLite.SQLiteCommand(String.Empty, conn)
                sqlcmd.CommandText = DajUpdateString()

                ' Parameter names match the placeholders in DajUpdateString one for one; the ID
                ' comes from IDArtikal, not from the loaded row.
                With sqlcmd.Parameters
                    .AddWithValue("@ID", IDArtikal)
                    .AddWithValue("@Dodatno1", IsStringDbNullOrEmptyString(Dodatno1))
                    .AddWithValue("@Dodatno2", IsStringDbNullOrEmptyString(Dodatno2))
                    .AddWithValue("@Dodatno3", IsStringDbNullOrEmptyString(Dodatno3))
                    .AddWithValue("@Dodatno4", IsStringDbNullOrEmptyString(Dodatno4))
                    .AddWithValue("@Dodatno5", IsStringDbNullOrEmptyString(Dodatno5))
                    .AddWithValue("@Dodatno6", IsStringDbNullOrEmptyString(Dodatno6))
                    .AddWithValue("@Dodatno7", IsStringDbNullOrEmptyString(Dodatno7))
                    .AddWithValue("@Dodatno8", IsStringDbNullOrEmptyString(Dodatno8))
                    .AddWithValue("@Dodatno9", IsStringDbNullOrEmptyString(Dodatno9))
                    .AddWithValue("@Dodatno10", IsStringDbNullOrEmptyString(Dodatno10))

                End With

                ' Success means at least one row was affected; REPLACE inserts the row when none
                ' exists, so a first save also counts as success.
                success = (sqlcmd.ExecuteNonQuery() > 0)
                tran.Commit()
            Catch ex As Exception
                If tran IsNot Nothing Then
                    tran.Rollback()
                End If
                errormsg = ex.Message
                success = False
            Finally
                conn.Close()
            End Try
            tran = Nothing
        End Using

        If errormsg.Length > 0 Then
            MsgBox(errormsg)
        End If
        Return success
    End Function


    ''' <summary>
    ''' REPLACE INTO inserts the row, or first removes an existing row that clashes on a primary or
    ''' unique key, so one call serves as both insert and update. For example, with ParentWindow =
    ''' Ponuda the text starts "REPLACE INTO  PonudaArtikliDodatno (ID, Dodatno1, ...". The table
    ''' mapping is repeated in all three builders and must be kept identical.
    ''' </summary>
    Private Function DajUpdateString() As String
        Dim stringa As String = "REPLACE INTO "

        ' A parent value outside these nine cases appends no table name, so the statement is
        ' rejected when run, and the calling method shows the error and returns False.
        Select Case ParentWindow
            Case ArtikalDodatnoParent.Artikal
                stringa &= " ArtikliDodatno "
            Case ArtikalDodatnoParent.DostavnicaDobavljaca
                stringa &= " DostavniceDobavljacaArtikliDodatno "
            Case ArtikalDodatnoParent.Faktura
                stringa &= " FakturaArtikliDodatno "
            Case ArtikalDodatnoParent.FakturaMaloPos
                stringa &= " FakturaArtikliMaloDodatno "
            Case ArtikalDodatnoParent.Narudzbenica
                stringa &= " NarudzbenicaArtikliDodatno "
            Case ArtikalDodatnoParent.Otpremnica
                stringa &= " DostavnicaArtikliDodatno "
            Case ArtikalDodatnoParent.OtpremnicaMaloPOS
                stringa &= " DostavnicaMaloArtikliDodatno "
            Case ArtikalDodatnoParent.Ponuda
                stringa &= " PonudaArtikliDodatno "
            Case ArtikalDodatnoParent.UFaktura
                stringa &= " UFaktureArtikliDodatno  "
        End Select

        stringa &= "(ID, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10)" + vbCrLf
        stringa &= " VALUES (@ID, @Dodatno1, @Dodatno2, @Dodatno3, @Dodatno4, @Dodatno5, @Dodatno6, @Dodatno7, @Dodatno8, @Dodatno9, @Dodatno10)"
        Return stringa
    End Function

    ''' <summary>
    ''' The integer ID is joined into the text. For Faktura and ID 42 the result is "SELECT
    ''' Dodatno1, ..., Dodatno10 FROM  FakturaArtikliDodatno  WHERE ID = 42".
    ''' </summary>
    Private Function DajSelectString() As String
        Dim stringa As String = "SELECT Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM "
        Select Case ParentWindow
            Case ArtikalDodatnoParent.Artikal
                stringa &= " ArtikliDodatno "
            Case ArtikalDodatnoParent.DostavnicaDobavljaca
                stringa &= " DostavniceDobavljacaArtikliDodatno "
            Case ArtikalDodatnoParent.Faktura
                stringa &= " FakturaArtikliDodatno "
            Case ArtikalDodatnoParent.FakturaMaloPos
                stringa &= " FakturaArtikliMaloDodatno "
            Case ArtikalDodatnoParent.Narudzbenica
                stringa &= " NarudzbenicaArtikliDodatno "
            Case ArtikalDodatnoParent.Otpremnica
                stringa &= " DostavnicaArtikliDodatno "
            Case ArtikalDodatnoParent.OtpremnicaMaloPOS
                stringa &= " DostavnicaMaloArtikliDodatno "
            Case ArtikalDodatnoParent.Ponuda
                stringa &= " PonudaArtikliDodatno "
            Case ArtikalDodatnoParent.UFaktura
                stringa &= " UFaktureArtikliDodatno "
        End Select
        stringa &= " WHERE ID = " & IDArtikal.ToString
        Return stringa
    End Function

    ''' <summary>
    ''' Uses the same table choice and ID filter as DajSelectString, so it removes exactly the row
    ''' that UcitajArtikal reads.
    ''' </summary>
    Private Function DajDeleteString() As String
        Dim stringa As String = "DELETE FROM "
        Select Case ParentWindow
            Case ArtikalDodatnoParent.Artikal
                stringa &= " ArtikliDodatno "
            Case ArtikalDodatnoParent.DostavnicaDobavljaca
                stringa &= " DostavniceDobavljacaArtikliDodatno "
            Case ArtikalDodatnoParent.Faktura
                stringa &= " FakturaArtikliDodatno "
            Case ArtikalDodatnoParent.FakturaMaloPos
                stringa &= " FakturaArtikliMaloDodatno "
            Case ArtikalDodatnoParent.Narudzbenica
                stringa &= " NarudzbenicaArtikliDodatno "
            Case ArtikalDodatnoParent.Otpremnica
                stringa &= " DostavnicaArtikliDodatno "
            Case ArtikalDodatnoParent.OtpremnicaMaloPOS
                stringa &= " DostavnicaMaloArtikliDodatno "
            Case ArtikalDodatnoParent.Ponuda
                stringa &= " PonudaArtikliDodatno "
            Case ArtikalDodatnoParent.UFaktura
                stringa &= " UFaktureArtikliDodatno "
        End Select
        stringa &= " WHERE ID = " & IDArtikal.ToString
        Return stringa
    End Function
End Class
