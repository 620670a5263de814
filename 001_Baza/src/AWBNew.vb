' Keeps an in-memory DataTable of AWB records in step with the AWBNew table of a local SQLite
' database, and holds the fields of a new record being entered, raising PropertyChanged for bound
' views. The constructor builds the table schema, loads every row with PopuniAWB, then resets the
' entry fields with CistiUnos. DodajAWB inserts the entry fields as a new record, UpdateAWB writes
' an edited row back and ObrisiAWB deletes one. Each of these opens its own connection, shows any
' error in a message box and returns False on failure. Popunjavam is True while loading or
' inserting, and assigning IDPartner raises PartnerPromijenjen so callers can refilter.
Imports System.Data.SQLite
Imports System.ComponentModel

Public Class AWBNew
	Implements INotifyPropertyChanged

	''' <summary>
	''' Raised by the IDPartner setter on every assignment, even when the value does not change; it
	''' is separate from PropertyChanged.
	''' </summary>
	Public Event PartnerPromijenjen()

	''' <summary>
	''' True while PopuniAWB or DodajAWB is running; those methods set this field directly, so these
	''' changes raise no PropertyChanged.
	''' </summary>
	Private _popunjavam As Boolean
	Private _FilterString As String = String.Empty
	Private _TablaAWB As DataTable
    ''' <summary>
    ''' Partner used for filtering; -1, or any negative value, means no filter (see
    ''' DajStringFilter).
    ''' </summary>
    Private _IDPartner As Integer = -1

	Private _UnosDatum As Date
    ''' <summary>
    ''' -2 is the value CistiUnos resets the entry partner to, distinct from the -1 used by
    ''' IDPartner.
    ''' </summary>
    Private _UnosIDPartner As Integer = -2
	Private _UnosName As String
	Private _UnosKomentar As String
	Private _UnosRateToHigh As Boolean
	Private _UnosTTService As Boolean
	Private _UnosNoService As Boolean
	Private _UnosBooking As String
	Private _UnosWeight As Decimal

	Public Sub New()
		InitializeTable()
		PopuniAWB()
		CistiUnos()
	End Sub

	''' <summary>
	''' Builds a row filter expression from IDPartner: with IDPartner = 5 it returns "IDPartner =
	''' 5", and with -1 or any other negative value it returns an empty string, which matches every
	''' row.
	''' </summary>
	Public Function DajStringFilter() As String
		Dim filter As String = String.Empty
		If IDPartner > -1 Then
			filter = "IDPartner = " + IDPartner.ToString
		End If
		Return filter
	End Function

	Property Popunjavam() As Boolean
		Get
			Return _popunjavam
		End Get
		Set(ByVal value As Boolean)
			_popunjavam = value
			NotifyPropertyChanged("Popunjavam")
		End Set
	End Property

	''' <summary>
	''' Stored as given; unlike the other settable properties, its setter raises no PropertyChanged.
	''' </summary>
	Property FilterString As String
		Get
			Return _FilterString
		End Get
		Set(value As String)
			_FilterString = value
		End Set
	End Property

	Public Property TablaAWB As DataTable
		Get
			Return _TablaAWB
		End Get
		Set(ByVal value As DataTable)
			_TablaAWB = value
			NotifyPropertyChanged("TablaAWB")
		End Set
	End Property

	''' <summary>
	''' Raises PartnerPromijenjen instead of PropertyChanged.
	''' </summary>
	Public Property IDPartner As Integer
		Get
			Return _IDPartner
		End Get
		Set(ByVal value As Integer)
			_IDPartner = value
			RaiseEvent PartnerPromijenjen()
		End Set
	End Property

	''' <summary>
	''' Resets every entry field to its starting value: the current time, empty strings, partner -2,
	''' all flags off and weight 0. Each assignment goes through the property, so bound views see
	''' the change.
	''' </summary>
	Function CistiUnos() As Byte
		UnosDatum = Date.Now
		UnosBooking = String.Empty
        UnosIDPartner = -2
		UnosKomentar = String.Empty
		UnosName = String.Empty
		UnosNoService = False
		UnosRateToHigh = False
		UnosTTService = False
		UnosWeight = 0
	End Function
	Public Property UnosDatum As Date
		Get
			Return _UnosDatum
		End Get
		Set(ByVal value As Date)
			_UnosDatum = value
			NotifyPropertyChanged("UnosDatum")
		End Set
	End Property

	Public Property UnosIDPartner As Integer
		Get
			Return _UnosIDPartner
		End Get
		Set(ByVal value As Integer)
			_UnosIDPartner = value
			NotifyPropertyChanged("UnosIDPartner")
		End Set
	End Property
	Public Property UnosName As String
		Get
			Return _UnosName
		End Get
		Set(ByVal value As String)
			_UnosName = value
			NotifyPropertyChanged("UnosName")
		End Set
	End Property
	Public Property UnosKomentar As String
		Get
			Return _UnosKomentar
		End Get
		Set(ByVal value As String)
			_UnosKomentar = value
			NotifyPropertyChanged("UnosKomentar")
		End Set
	End Property
	Public Property UnosRateToHigh As Boolean
		Get
			Return _UnosRateToHigh
		End Get
		Set(ByVal value As Boolean)
			_UnosRateToHigh = value
			NotifyPropertyChanged("UnosRateToHigh")
		End Set
	End Property
	Public Property UnosTTService As Boolean
		Get
			Return _UnosTTService
		End Get
		Set(ByVal value As Boolean)
			_UnosTTService = value
			NotifyPropertyChanged("UnosTTService")
		End Set
	End Property
	Public Property UnosNoService As Boolean
		Get
			Return _UnosNoService
		End Get
		Set(ByVal value As Boolean)
			_UnosNoService = value
			NotifyPropertyChanged("UnosNoService")
		End Set
	End Property
	Public Property UnosBooking As String
		Get
			Return _UnosBooking
		End Get
		Set(ByVal value As String)
			_UnosBooking = value
			NotifyPropertyChanged("UnosBooking")
		End Set
	End Property
	Public Property UnosWeight As Decimal
		Get
			Return _UnosWeight
		End Get
		Set(ByVal value As Decimal)
			_UnosWeight = value
			NotifyPropertyChanged("UnosWeight")
		End Set
	End Property

    ''' <summary>
    ''' Builds the column schema. PopuniAWB copies reader values by position, so the column order
    ''' here must match the order of its SELECT list. ImportDate, IDPartner and the three flag
    ''' columns reject DBNull, and the flags default to 0 and hold 0 or 1 as Integer.
    ''' </summary>
    Private Sub InitializeTable()
        _TablaAWB = New DataTable("AWB")
        Dim cols = _TablaAWB.Columns
        cols.Add("Id", GetType(Integer))
        cols.Add("ImportDate", GetType(Date))
        cols("ImportDate").AllowDBNull = False
        cols.Add("IDPartner", GetType(Integer))
        cols("IDPartner").AllowDBNull = False
        cols.Add("Name", GetType(String))
        cols.Add("Komentar", GetType(String))
        cols.Add("RateToHigh", GetType(Integer))
        cols("RateToHigh").AllowDBNull = False
        cols("RateToHigh").DefaultValue = 0
        cols.Add("TTService", GetType(Integer))
        cols("TTService").AllowDBNull = False
        cols("TTService").DefaultValue = 0
        cols.Add("NoService", GetType(Integer))
        cols("NoService").AllowDBNull = False
        cols("NoService").DefaultValue = 0
        cols.Add("Booking", GetType(String))
        cols.Add("Weight", GetType(Decimal))
	End Sub

	''' <summary>
	''' Reloads the whole table from the database, clearing the current rows first. On a read error
	''' the message is shown, and the table keeps only the rows read before the failure.
	''' </summary>
	Public Sub PopuniAWB()
		_popunjavam = True
		_TablaAWB.Rows.Clear()
		Dim redak As DataRow
		Dim mqStr As String = "SELECT 
                                    Id, 
                                    ImportDate,
                                    IDPartner, 
                                    Name, 
                                    Komentar, 
                                    RateToHigh, 
                                    TTService, 
                                    NoService, 
                                    Booking, 
                                    Weight
                                FROM AWBNew"

        ' A new connection is opened for each call, using the connection string held by
        ' bOpcijeLokalno.
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()

                Dim cmd As New SQLiteCommand(mqStr, conn)
                ' CloseConnection closes the connection when the reader is closed; the Using block
                ' disposes it in any case.
                Dim rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Do While rdr.Read()
                    redak = _TablaAWB.NewRow
					' Copies by index, so it relies on the SELECT order matching the column order
					' set in InitializeTable.
					For i = 0 To _TablaAWB.Columns.Count - 1
						redak(i) = rdr(i)
					Next
					_TablaAWB.Rows.Add(redak)
                Loop
                rdr.Close()
            Catch ex As Exception
				MsgBox("Došlo je do greške kod popunjavanja AWB-ova !" + vbNewLine +
					   "Opis greške :" + ex.Message)
            End Try
        End Using
		_popunjavam = False
	End Sub

	''' <summary>
	''' Deletes the record with the row's Id. The row is removed from the in-memory table only when
	''' the command ran without an exception. The affected-row count is not checked, so an Id with
	''' no matching record still returns True.
	''' </summary>
	Public Function ObrisiAWB(ByVal redak As DataRow) As Boolean
		Dim mqError As String = String.Empty

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()
                Dim cmd As New SQLiteCommand("DELETE FROM AWBNew WHERE Id=@Id ", conn)
                cmd.Parameters.AddWithValue("@Id", redak("Id"))
                cmd.ExecuteNonQuery()

                ObrisiAWB = True
            Catch ex As Exception
                mqError = (ex.Message)
                ObrisiAWB = False
            Finally
                conn.Close()
            End Try

        End Using
        ' The message is shown after the connection has been disposed.
        If (mqError.Length > 0) Then MsgBox(mqError)
        If (ObrisiAWB) Then
            _TablaAWB.Rows.Remove(redak)
        End If
    End Function

	''' <summary>
	''' Inserts the current entry fields as a new record, appends a matching row to the table and
	''' returns True on success. The entry fields are left as they are.
	''' </summary>
	Public Function DodajAWB() As Boolean
		_popunjavam = True
		Dim mqError As String = String.Empty
		Dim redak As DataRow = Nothing

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()
                Dim cmd As New SQLiteCommand(String.Empty, conn)
                ' The INSERT and SELECT last_insert_rowid() run in one command, so ExecuteScalar
                ' returns the rowid just generated on this connection. That value becomes the Id
                ' of the new in-memory row.
                cmd.CommandText = "INSERT INTO AWBNew
                                        (   ImportDate,
                                            IDPartner, 
                                            Name, 
                                            Komentar, 
                                            RateToHigh, 
                                            TTService, 
                                            NoService, 
                                            Booking, 
                                            Weight ) 
                                        VALUES 
                                        (   @ImportDate,
                                            @IDPartner, 
                                            @Name, 
                                            @Komentar, 
                                            @RateToHigh, 
                                            @TTService, 
                                            @NoService, 
                                            @Booking, 
                                            @Weight);
                                        SELECT last_insert_rowid()"

				With cmd.Parameters
					.AddWithValue("@ImportDate", _UnosDatum)
					.AddWithValue("@IDPartner", _UnosIDPartner)
					.AddWithValue("@Name", _UnosName)
					.AddWithValue("@Komentar", _UnosKomentar)
					' Each Boolean is stored as 1 or 0 to match the Integer flag columns.
					.AddWithValue("@RateToHigh", CInt(IIf(_UnosRateToHigh, 1, 0)))
					.AddWithValue("@TTService", CInt(IIf(_UnosTTService, 1, 0)))
					.AddWithValue("@NoService", CInt(IIf(_UnosNoService, 1, 0)))
					.AddWithValue("@Booking", _UnosBooking)
					.AddWithValue("@Weight", _UnosWeight)
				End With

				Dim result = cmd.ExecuteScalar()
				' A null or DBNull result counts as a failed insert. The exception thrown is
				' caught below, so the method shows the message and returns False.
				If result IsNot Nothing AndAlso Not (result.Equals(DBNull.Value)) Then
					redak = _TablaAWB.NewRow
					redak("Id") = CInt(result)
					redak("ImportDate") = _UnosDatum
					redak("IDPartner") = _UnosIDPartner
					redak("Name") = _UnosName
					redak("Komentar") = _UnosKomentar
					redak("RateToHigh") = _UnosRateToHigh
					redak("TTService") = _UnosTTService
					redak("NoService") = _UnosNoService
					redak("Booking") = _UnosBooking
					redak("Weight") = _UnosWeight

					_TablaAWB.Rows.Add(redak)
				Else
					Throw New Exception("Unos nije uspio !!!")
				End If
				DodajAWB = True
            Catch ex As Exception
                mqError = (ex.Message)
                DodajAWB = False
            Finally
                conn.Close()
            End Try

        End Using
		' Cleared after the Try block, so it is reset whether the insert succeeded or failed.
		_popunjavam = False
		If (mqError.Length > 0) Then MsgBox(mqError)
	End Function

	''' <summary>
	''' Writes every column of the given row back to the record with the same Id. The in-memory row
	''' already holds the edited values, so the table itself is not touched. True means the command
	''' ran, not that a record matched.
	''' </summary>
	Public Function UpdateAWB(ByVal redak As DataRow) As Boolean
		Dim mqError As String = String.Empty

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()
                Dim updateCmd As New SQLiteCommand(String.Empty, conn)
                updateCmd.CommandText = "UPDATE AWBNew SET 
                                            ImportDate = @ImportDate,
                                            IDPartner=@IDPartner, 
                                            Name=@Name, 
                                            Komentar=@Komentar, 
                                            RateToHigh=@RateToHigh, 
                                            TTService=@TTService, 
                                            NoService=@NoService, 
                                            Booking=@Booking, 
                                            Weight=@Weight
                                        WHERE Id = @Id"

                With updateCmd.Parameters
					.AddWithValue("@Id", redak("Id"))
					.AddWithValue("@ImportDate", redak("ImportDate"))
					.AddWithValue("@IDPartner", redak("IDPartner"))
					.AddWithValue("@Name", redak("Name"))
					.AddWithValue("@Komentar", redak("Komentar"))
					.AddWithValue("@RateToHigh", redak("RateToHigh"))
					.AddWithValue("@TTService", redak("TTService"))
					.AddWithValue("@NoService", redak("NoService"))
					.AddWithValue("@Booking", redak("Booking"))
					.AddWithValue("@Weight", redak("Weight"))
                End With
                updateCmd.ExecuteNonQuery()

                UpdateAWB = True
            Catch ex As Exception
                mqError = (ex.Message)
                UpdateAWB = False
            Finally
                conn.Close()
            End Try
        End Using
		If (mqError.Length > 0) Then MsgBox(mqError)
    End Function

    ''' <summary>
    ''' Raises PropertyChanged with the given name. Callers pass property names as literal strings,
    ''' so renaming a property means updating its string as well.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
