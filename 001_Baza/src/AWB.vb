' Keeps an in-memory DataTable copy of the SQLite AWB table and keeps it in step with the
' database. The constructor builds the columns and loads every row. Inserts and deletes change the
' table only after the database call succeeds, and Excel import feeds new names into the insert
' path. DajStringFilter turns IDPartner and filterOriginal into a DataTable filter expression, and
' setting IDPartner raises PartnerPromijenjen so listeners can apply it again. Database methods
' open their own connection from bOpcijeLokalno.ConnectionString, show errors in a message box and
' return False instead of throwing.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Public Class AWB
    Implements INotifyPropertyChanged
    Public Event PartnerPromijenjen()
    Private _filterOriginal As Integer ' 0 -sve, 1 -original recived, 2 - nije
    Public Property filterOriginal() As Integer
        Get
            Return _filterOriginal
        End Get
        Set(value As Integer)
            _filterOriginal = value
        End Set
    End Property
    Private _FilterString As String = String.Empty
    ''' <summary>
    ''' Builds a filter expression but does not store it in FilterString. With IDPartner -1 and
    ''' filterOriginal 0 it returns an empty string, meaning no filter. With IDPartner 5 and
    ''' filterOriginal 2 it returns "IDPartner = 5 AND  OriginalRecived = 0", with a double space
    ''' because the literal starts with a space.
    ''' </summary>
    Public Function DajStringFilter() As String
        Dim _string As String = String.Empty
        If IDPartner > -1 Then
            _string = "IDPartner = " + IDPartner.ToString
        End If
        ' Any positive value other than 1 selects rows where the original is not received, not
        ' only 2.
        If _filterOriginal > 0 Then
            If _string.Length > 0 Then
                _string = _string + " AND "
            End If
            _string = _string + CStr(IIf(_filterOriginal = 1, " OriginalRecived = 1", " OriginalRecived = 0"))
        End If
        Return _string
    End Function
    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(value As String)
            _FilterString = value
        End Set
    End Property

    Private _TablaAWB As DataTable
    Public Property TablaAWB() As DataTable
        Get
            Return _TablaAWB
        End Get
        Set(value As DataTable)
            _TablaAWB = value
            NotifyPropertyChanged("TablaAWB")
        End Set
    End Property
    ''' <summary>
    ''' -1 means no partner filter, since DajStringFilter adds the IDPartner condition only for
    ''' values above -1.
    ''' </summary>
    Private _IDPartner As Integer = -1
    ' ovo mi sluzi za filtriranje
    ' a ovo za dodjeljivanje
    Public Property IDPartner() As Integer
        Get
            Return _IDPartner
        End Get
        Set(value As Integer)
            ' PartnerPromijenjen is raised on every assignment, even when the value does not
            ' change.
            _IDPartner = value
            RaiseEvent PartnerPromijenjen()
        End Set
    End Property
    Private _IDPartnerDodjeljivanje As Integer = -1
    ''' <summary>
    ''' Unlike IDPartner, setting this raises no event and does not affect DajStringFilter.
    ''' </summary>
    Public Property IDPartnerDodjeljivanje() As Integer
        Get
            Return _IDPartnerDodjeljivanje
        End Get
        Set(value As Integer)
            _IDPartnerDodjeljivanje = value
        End Set
    End Property
    Public Sub New()
        ' The table must exist before PopuniAWB, because PopuniAWB clears and fills _TablaAWB.
        InitializeTable()
        PopuniAWB()
    End Sub
    Private Sub InitializeTable()
        _TablaAWB = New DataTable("AWB")
        ' Column order matters: PopuniAWB copies reader fields by position into every column
        ' except the last, so the first ten must match the SELECT list order. OtpremnicaString
        ' stays last because it is computed rather than read.
        With _TablaAWB.Columns
            .Add("Id", GetType(Integer))
            .Add("Name", GetType(String))
            .Add("ImportDate", GetType(Date))
            .Add("IDPartner", GetType(Integer))
            .Add("IDOtpremnica", GetType(Integer))
            .Add("OtpremnicaDatum", GetType(Date))
            .Add("OtpremnicaSustav", GetType(Integer)) ' 0 stara, 1 mala
            .Add("OriginalRecived", GetType(Integer)) ' 0 nije, 1 da
            .Add("DateRecived", GetType(Date))
            .Add("Booking", GetType(String))
            .Add("OtpremnicaString", GetType(String))
        End With

    End Sub
    Private Function ImaAwbUnos(_awb As String) As Boolean

        ' Doubling single quotes keeps an apostrophe in a name from ending the Select literal. The
        ' check looks only at rows already loaded, not at the database.
        Return _TablaAWB.Select("Name = '" + _awb.Replace("'", "''") + "'").Length > 0
    End Function
    Public Sub PopuniAWB()
        ' If the query fails part way, the table keeps the rows added before the error.
        _TablaAWB.Rows.Clear()
        Dim noviRed As DataRow
        ' The CASE takes the delivery note date and number from Dostavnice when OtpremnicaSustav
        ' is 0 and from DostavniceMalo when it is 1. For any other value, including NULL, both
        ' come back NULL.
        Dim sqlSelect As String = "SELECT Id, Name, ImportDate,IDPartner, IDOtpremnica, CASE OtpremnicaSustav WHEN 0 THEN (SELECT Datum FROM Dostavnice WHERE ID = IDOtpremnica) WHEN 1 THEN (SELECT Datum FROM DostavniceMalo WHERE ID = IDOtpremnica) ELSE NULL END AS DatumOtpremnica, " +
                                  "OtpremnicaSustav, OriginalRecived, DateRecived, Booking, CASE OtpremnicaSustav WHEN 0 THEN (SELECT Broj FROM Dostavnice WHERE ID = IDOtpremnica) WHEN 1 THEN (SELECT Broj FROM DostavniceMalo WHERE ID = IDOtpremnica) ELSE NULL END AS Broj   FROM AWB"
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim myCommand As New SQLiteCommand(sqlSelect, veza)
                Dim sqlred As SQLite.SQLiteDataReader
                sqlred = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Dim x As Integer
                While sqlred.Read
                    noviRed = _TablaAWB.NewRow
                    ' Count - 2 stops before OtpremnicaString, so the eleventh reader field, Broj,
                    ' is not copied by position.
                    For x = 0 To _TablaAWB.Columns.Count - 2
                        noviRed(x) = sqlred(x)
                    Next
                    ' A NULL Broj turns into an empty string, so OtpremnicaString stays DBNull.
                    ' Broj 7 with a note dated in year Y gives "007/Y", because "00#" pads to at
                    ' least three digits. A number with a NULL date makes CDate throw, which ends
                    ' the load with the error message.
                    If sqlred("Broj").ToString.Length > 0 Then
                        noviRed("OtpremnicaString") = (Format(sqlred("Broj"), "00#") + "/" + Format(CDate(noviRed("OtpremnicaDatum")), "yyyy"))
                    End If
                    _TablaAWB.Rows.Add(noviRed)
                End While
                sqlred.Close()
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja AWB-ova !" + vbCrLf + "Opis greške :" + ex.Message)
            End Try
        End Using

    End Sub
    ''' <summary>
    ''' Deletes by Id inside a transaction. The DataRow leaves _TablaAWB only when the commit
    ''' succeeded, so table and database stay aligned. The error message is shown only after the
    ''' connection is closed.
    ''' </summary>
    Public Function ObrisiAWB(redak As DataRow) As Boolean
        Dim _result As Boolean ' result = true - brisanje je uspjesno, result = false- brisanje je neuspjesno
        Dim _DBerror As String = String.Empty
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim trans As SQLiteTransaction = Nothing
            Try
                veza.Open()
                trans = veza.BeginTransaction
                Dim command As SQLiteCommand = New SQLiteCommand("DELETE FROM AWB WHERE Id=@Id ", veza)
                command.Transaction = trans
                command.Parameters.AddWithValue("@Id", redak("Id"))
                command.ExecuteNonQuery()
                trans.Commit()
                _result = True
            Catch ex As Exception
                If trans IsNot Nothing Then trans.Rollback()
                _DBerror = ex.Message
                _result = False
            Finally
                If trans IsNot Nothing Then
                    trans.Dispose()
                End If
                veza.Close()
            End Try
        End Using
        If _DBerror.Length > 0 Then
            MsgBox(_DBerror)
        End If
        If _result Then
            _TablaAWB.Rows.Remove(redak)
        End If
        Return _result
    End Function
    ''' <summary>
    ''' Reads the first cell of each row on the first sheet of an .xlsx workbook. Names already in
    ''' the file or in the loaded table are reported and skipped. A missing file throws from the
    ''' FileStream, outside any Catch. The method returns False when no new name remains.
    ''' </summary>
    Public Function UcitajAWB(filename As String) As Boolean
        Dim _result As Boolean
        Dim listaAWB As List(Of String) = New List(Of String)
        Using fs As New FileStream(filename, FileMode.Open)
            ' Empty rows and rows without a first cell are skipped without any message.
            fs.Position = 0
            Dim workbook As XSSFWorkbook = New XSSFWorkbook(fs)
            Dim sheet As ISheet = workbook.GetSheetAt(0)
            For row As Integer = sheet.FirstRowNum To sheet.LastRowNum
                Dim excelRow As NPOI.SS.UserModel.IRow
                excelRow = sheet.GetRow(row)
                If excelRow Is Nothing OrElse excelRow.GetCell(0) Is Nothing Then
                    Continue For
                End If
                If listaAWB.Contains(excelRow.GetCell(0).ToString) OrElse ImaAwbUnos(excelRow.GetCell(0).ToString) Then
                    MsgBox("AWB " + excelRow.GetCell(0).ToString + " već postoji na popisu !")
                Else
                    listaAWB.Add(excelRow.GetCell(0).ToString)
                End If
            Next row
        End Using
        If listaAWB.Count > 0 Then
            _result = DodajAWB(listaAWB)
        End If
        Return _result
    End Function
    Public Function DodajAWB(listaAwb As List(Of String)) As Boolean
        Dim _result As Boolean ' result = true - unos je uspjesno, result = false- unos  je neuspjesno
        Dim _DBerror As String = String.Empty
        Dim _newID As Object
        Dim _output As DataRow = Nothing

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim sqlcmd As New SQLiteCommand(String.Empty, veza)
                sqlcmd.CommandText = "INSERT INTO AWB( Name, ImportDate) VALUES (  @Name, @ImportDate);SELECT last_insert_rowid()"
                With sqlcmd.Parameters
                    .Add("@Name", DbType.String)
                    ' @ImportDate is bound once, so every inserted name shares one database
                    ' timestamp. The table rows take Date.Now again and can differ slightly from
                    ' it.
                    .AddWithValue("@ImportDate", Date.Now)
                End With
                ' There is no transaction, so names inserted before a failure stay in both the
                ' database and the table while the method returns False.
                For I As Integer = 0 To listaAwb.Count - 1
                    sqlcmd.Parameters("@Name").Value = listaAwb(I)
                    _newID = sqlcmd.ExecuteScalar()
                    If _newID IsNot Nothing AndAlso Not _newID.Equals(DBNull.Value) Then
                        _output = _TablaAWB.NewRow
                        _output("Id") = CInt(_newID)
                        _output("Name") = listaAwb(I)
                        _output("ImportDate") = Date.Now
                        _output("OriginalRecived") = 0
                        _TablaAWB.Rows.Add(_output)
                    Else
                        Throw New Exception("Unos AWB-a nije uspio !!!")
                    End If
                Next
                _result = True
            Catch ex As Exception
                _DBerror = ex.Message
                _result = False
            Finally
                veza.Close()
            End Try
        End Using
        If _DBerror.Length > 0 Then
            MsgBox(_DBerror)
        End If
        Return _result
    End Function
    ''' <summary>
    ''' Writes every editable column of the row back by Id, including DBNull values. The table is
    ''' not touched, since the row already holds the edited values. OtpremnicaDatum and
    ''' OtpremnicaString are not saved; they are recomputed from the joins when PopuniAWB runs
    ''' again.
    ''' </summary>
    Public Function UpdateAWB(redak As DataRow) As Boolean
        Dim _result As Boolean
        Dim _DBerror As String = String.Empty
        Dim _trans As SQLiteTransaction = Nothing
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                _trans = veza.BeginTransaction
                Dim sqlcmd As New SQLiteCommand(String.Empty, veza)
                sqlcmd.CommandText = "UPDATE AWB SET Name = @Name, IDPartner = @IDPartner, IDOtpremnica = @IDOtpremnica, OtpremnicaSustav = @OtpremnicaSustav, OriginalRecived = @OriginalRecived, DateRecived = @DateRecived, Booking = @Booking WHERE Id = @Id"
                With sqlcmd.Parameters
                    .AddWithValue("@Id", redak("Id"))
                    .AddWithValue("@Name", redak("Name"))
                    .AddWithValue("@IDPartner", redak("IDPartner"))
                    .AddWithValue("@IDOtpremnica", redak("IDOtpremnica"))
                    .AddWithValue("@OtpremnicaSustav", redak("OtpremnicaSustav"))
                    .AddWithValue("@OriginalRecived", redak("OriginalRecived"))
                    .AddWithValue("@DateRecived", redak("DateRecived"))
                    .AddWithValue("@Booking", redak("Booking"))
                End With
                sqlcmd.ExecuteNonQuery()
                ' _result is set before Commit, but a failing Commit jumps to Catch, which resets
                ' it to False.
                _result = True
                _trans.Commit()
            Catch ex As Exception
                If _trans IsNot Nothing Then _trans.Rollback()
                _DBerror = ex.Message
                _result = False
            Finally
                If _trans IsNot Nothing Then _trans.Dispose()
                _trans = Nothing
                veza.Close()
            End Try
        End Using
        If _DBerror.Length > 0 Then
            MsgBox(_DBerror)
        End If
        Return _result
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Only the TablaAWB setter raises this, so bound views hear about a whole new table but not
    ''' about row edits.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
