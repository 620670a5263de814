' Keeps an in-memory view of one partner's documents and file attachments from the local SQLite
' database, and raises PropertyChanged so bound views can update. Setting IDPartner triggers a
' reload. Changing a date bound reloads only when the range grows past the widest range loaded so
' far, which the old-bound fields record. Popuni fills the document table with a display title for
' each row, built from the document type and the company's numbering setting. It also refills the
' attachment table from a second result set. Attachments are stored in the database as Base64
' text: DodajPrivitak reads a file into it, KreirajPrivitakDisk writes it back to a folder, and
' ObrisiPrivitak deletes a row by ID.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Data.SQLite


Public Class PartnerDnevnik
    Implements INotifyPropertyChanged

#Region "Vlasstva"

    ''' <summary>
    ''' Documents table with ID, Datum, Broj, Iznos, VrstaDokumenta and the computed title Naziv. It
    ''' is created by inicijalizirajTablice and refilled in place by Popuni.
    ''' </summary>
    Private _Tablica As DataTable

    Property [Tablica] As DataTable
        Get
            Return _Tablica
        End Get
        Set(value As DataTable)
            _Tablica = value
            NotifyPropertyChanged("Tablica")
        End Set
    End Property

    ''' <summary>
    ''' Lower bound of the widest range actually loaded. Only moving DatumOd earlier than this
    ''' triggers a reload, so narrowing the range keeps the rows already loaded. Example: loaded
    ''' from day 10, setting day 20 reloads nothing, while setting day 5 reloads with day 5 as the
    ''' new bound.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _DatumOd As Date
    Property DatumOd As Date
        Get
            Return _DatumOd
        End Get
        Set(value As Date)
            _DatumOd = value
            If _StariDatumOd > _DatumOd Then
                _StariDatumOd = _DatumOd
                ' Popunjavam is true while a fill runs, so a setter called during it does not
                ' start a nested reload.
                If Not Me.Popunjavam Then
                    Me.Popuni()
                End If
            End If
            NotifyPropertyChanged("DatumOd")
        End Set
    End Property
    ''' <summary>
    ''' Upper bound of the widest range loaded, mirroring _StariDatumOd: a reload happens only when
    ''' DatumDo moves later. Unlike DatumOd, the change is announced before the reload.
    ''' </summary>
    Private _StariDatumDo As Date
    Private _DatumDo As Date
    Property DatumDo As Date
        Get
            Return _DatumDo
        End Get
        Set(value As Date)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
            If _StariDatumDo < _DatumDo Then
                _StariDatumDo = _DatumDo
                If Not Me.Popunjavam Then
                    Me.Popuni()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at -1, and nothing is loaded until a partner is assigned.
    ''' </summary>
    Private _IDPartner As Integer = -1
    Property IDPartner As Integer
        Get
            Return _IDPartner
        End Get
        Set(value As Integer)
            _IDPartner = value
            NotifyPropertyChanged("IDPartner")
            ' Every assignment reloads, even with the same value. Popuni already refills the
            ' attachments from its second query, and PopuniPrivitke then clears and reads them
            ' again.
            Me.Popuni()
            Me.PopuniPrivitke()
        End Set
    End Property

    ''' <summary>
    ''' True only between the start of a fill and its Finally block. The date setters check it; the
    ''' IDPartner setter does not.
    ''' </summary>
    Private _Popunjavam As Boolean

    Private Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
        End Set
    End Property


#End Region

#Region "Metode"

    ''' <summary>
    ''' Reloads the document table for the current partner and the widest range loaded so far,
    ''' and gives each row a readable title in Naziv. Errors are shown in a message box and leave
    ''' the table partly filled.
    ''' </summary>
    Function Popuni() As Byte
        Dim sTekst As String
        Dim m_Row As DataRow = Nothing
        ' Each call opens its own connection from the local connection string, and the Using block
        ' disposes it.
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                RemoveHandler Tablica.RowChanged, AddressOf Tabla_RowChanged
                Me._Popunjavam = True
                ' The bounds are widened to whole days because the stored dates may carry a time
                ' (DatumDo starts as Now). The start is taken at 00:00:00 and the end at 23:59:59
                ' of its day.
                Dim DatumOd1 As Date = New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim DatumDo1 As Date = New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)

                ' Both tables are cleared here: the second result set below refills the attachments.
                _Tablica.Rows.Clear()
                _TablaPartnerPrivitci.Rows.Clear()

                conn.Open()
                ' Two statements run in one command: first the partner's documents in the date
                ' range ordered by date, then all of the partner's attachments regardless of date.
                Dim comm As SQLiteCommand = New SQLiteCommand("SELECT * FROM PartnerDnevnik WHERE IDPartner = @IDPartner AND Datum BETWEEN @DatumOd AND @DatumDo ORDER BY Datum;" & "SELECT ID,[FileName] FROM PartneriPrivitci WHERE IDPartner=@IDPartner", conn)
                comm.Parameters.AddWithValue("@IDPartner", _IDPartner)
                comm.Parameters.AddWithValue("@DatumOd", DatumOd1)
                comm.Parameters.AddWithValue("@DatumDo", DatumDo1)


                ' CloseConnection ties closing the connection to closing the reader; the Finally
                ' block closes the connection again either way.
                Dim dr As SQLiteDataReader = comm.ExecuteReader(CommandBehavior.CloseConnection)
                While dr.Read()
                    m_Row = _Tablica.NewRow()
                    ' Fields are copied by position up to FieldCount - 2, so the last selected
                    ' column is skipped. The table's leading columns must therefore be in the same
                    ' order as the columns returned by SELECT *. Naziv is filled separately below.
                    For i As Integer = 0 To dr.FieldCount - 2
                        m_Row(i) = dr.Item(i)
                    Next


                    ' Picks the title prefix from the document type code, 0 to 9.
                    Select Case CInt(m_Row("VrstaDokumenta"))
                        Case 0
                            sTekst = "Ponuda kupcu br.  "

                        Case 1
                            sTekst = "Račun br.  "

                        Case 2
                            sTekst = "Račun (maloprodaja) br.  "

                        Case 3
                            sTekst = "Otpremnica br.  "

                        Case 4
                            sTekst = "Otpremnica (maloprodaja) br.  "

                        Case 5
                            sTekst = "Povratnica kupca br.  "

                        Case 6
                            sTekst = "Narudžbenica br.  "

                        Case 7
                            sTekst = "Dostavnica dobavljača br.  "

                        Case 8
                            sTekst = "Ulazni račun br.  "

                        Case 9
                            sTekst = "Povratnica dobavljaču br.  "


                    End Select
                    ' Only types below 3 follow the company's numbering setting; every other type
                    ' uses Broj/year. Example: Broj 7 gives "007/" followed by the four-digit
                    ' year, while Broj 1234 keeps all four digits because "00#" only pads.
                    If CInt(m_Row("VrstaDokumenta")) < 3 Then
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case NumColNum.Broj_Godina
                                sTekst = sTekst & Format(dr("Broj"), "00#") & "/" & Format(dr("Datum"), "yyyy")

                            Case NumColNum.Godina_Mjesec_Broj
                                ' Year, then month, then number, with no separator between month
                                ' and number: Broj 7 in month 3 gives "yyyy-03007".
                                sTekst = sTekst & Format(dr("Datum"), "yyyy") & "-" & Format(dr("Datum"), "MM") & Format(dr("Broj"), "00#")

                            Case NumColNum.CustomString
                                ' An empty custom template falls back to the Broj/year form.
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim sNumerija As String
                                    sNumerija = bOpcijeTvrtka.NumeriranjeCustomString
                                    ' Tokens are closed by angle brackets, so replacing <G> leaves
                                    ' <GG> intact. The % prefix makes a single letter a custom
                                    ' specifier, so <G>, <M> and <D> give the value without a
                                    ' leading zero.
                                    sNumerija = sNumerija.Replace("<G>", Format(dr("Datum"), "%y"))
                                    sNumerija = sNumerija.Replace("<GG>", Format(dr("Datum"), "yy"))
                                    sNumerija = sNumerija.Replace("<GGG>", Format(dr("Datum"), "yyy"))
                                    sNumerija = sNumerija.Replace("<GGGG>", Format(dr("Datum"), "yyyy"))
                                    sNumerija = sNumerija.Replace("<M>", Format(dr("Datum"), "%M"))
                                    sNumerija = sNumerija.Replace("<MM>", Format(dr("Datum"), "MM"))
                                    sNumerija = sNumerija.Replace("<MMM>", Format(dr("Datum"), "MMM"))
                                    sNumerija = sNumerija.Replace("<MMMM>", Format(dr("Datum"), "MMMM"))
                                    sNumerija = sNumerija.Replace("<D>", Format(dr("Datum"), "%d"))
                                    sNumerija = sNumerija.Replace("<DD>", Format(dr("Datum"), "dd"))
                                    sNumerija = sNumerija.Replace("<DDD>", Format(dr("Datum"), "ddd"))
                                    sNumerija = sNumerija.Replace("<DDDD>", Format(dr("Datum"), "dddd"))

                                    ' <B> is the bare number with no padding.
                                    sNumerija = sNumerija.Replace("<B>", dr("Broj").ToString)
                                    ' Builds "<BB>", "<BBB>" and so on, each with a matching
                                    ' zero-padded format. For i = 2, "<BBB>" becomes Format(Broj,
                                    ' "00#"), which turns 7 into "007". The loop bound is the
                                    ' template length, which no token of B's can exceed.
                                    For i As Integer = 1 To sNumerija.Length - 1
                                        Dim sFormatString As String = "<"
                                        For j As Integer = 0 To i
                                            sFormatString = sFormatString & "B"
                                        Next
                                        sFormatString = sFormatString & ">"

                                        Dim sFormat As String = String.Empty
                                        For k As Integer = 0 To i - 1
                                            sFormat = sFormat & "0"
                                        Next
                                        sFormat = sFormat & "#"
                                        sNumerija = sNumerija.Replace(sFormatString, Format(dr("Broj"), sFormat))
                                    Next

                                    sTekst = sTekst & sNumerija
                                Else
                                    sTekst = sTekst & Format(dr("Broj"), "00#") & "/" & Format(dr("Datum"), "yyyy")
                                End If

                        End Select

                    Else
                        sTekst = sTekst & Format(dr("Broj"), "00#") & "/" & Format(dr("Datum"), "yyyy")
                    End If

                    ' The title goes into Naziv, which the positional copy above did not fill.
                    m_Row("Naziv") = sTekst
                    _Tablica.Rows.Add(m_Row)

                End While

                ' Moves to the attachments result set. FilePath is not selected, so DisplayName
                ' shows FileName alone.
                dr.NextResult()
                While dr.Read()
                    m_Row = _TablaPartnerPrivitci.NewRow()
                    m_Row(0) = dr.Item(0)
                    m_Row(1) = dr.Item(1)
                    _TablaPartnerPrivitci.Rows.Add(m_Row)
                End While

                dr = Nothing


            Catch ex As Exception
                ' Errors only show a message. Rows added before the failure stay in the tables,
                ' and since the function never sets a return value it yields 0.
                MsgBox(ex.Message)
            Finally
                conn.Close()
                ' Reset in Finally so a failed fill does not block later date-triggered reloads.
                Me._Popunjavam = False
            End Try
            Tabla_RowChanged(Nothing, Nothing)

        End Using
    End Function

    ''' <summary>
    ''' Reloads only the attachment table for the current partner, listing every attachment
    ''' regardless of the date range. Errors are handled with a message box, as in Popuni.
    ''' </summary>
    Function PopuniPrivitke() As Byte
        Dim m_Row As DataRow = Nothing
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                RemoveHandler TablaPartnerPrivitci.RowChanged, AddressOf TablaPrivitci_RowChanged
                Me._Popunjavam = True
                Dim DatumOd1 As Date = New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
                Dim DatumDo1 As Date = New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)

                _TablaPartnerPrivitci.Rows.Clear()

                conn.Open()
                Dim comm As SQLiteCommand = New SQLiteCommand("SELECT ID,[FileName] FROM PartneriPrivitci WHERE IDPartner=@IDPartner", conn)
                comm.Parameters.AddWithValue("@IDPartner", _IDPartner)

                comm.Parameters.AddWithValue("@DatumOd", DatumOd1)
                comm.Parameters.AddWithValue("@DatumDo", DatumDo1)


                Dim dr As SQLiteDataReader = comm.ExecuteReader(CommandBehavior.CloseConnection)
                While dr.Read()
                    m_Row = _TablaPartnerPrivitci.NewRow()
                    m_Row(0) = dr.Item(0)
                    m_Row(1) = dr.Item(1)

                    _TablaPartnerPrivitci.Rows.Add(m_Row)

                End While

                dr = Nothing


            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                conn.Close()
                Me._Popunjavam = False
            End Try
            TablaPrivitci_RowChanged(Nothing, Nothing)

        End Using
    End Function

    ''' <summary>
    ''' Attachments table, refilled by both Popuni and PopuniPrivitke.
    ''' </summary>
    Private _TablaPartnerPrivitci As DataTable
    Property TablaPartnerPrivitci As DataTable
        Get
            Return _TablaPartnerPrivitci
        End Get
        Set(value As DataTable)
            _TablaPartnerPrivitci = value
            NotifyPropertyChanged("TablaPartnerPrivitci")
        End Set
    End Property

    ''' <summary>
    ''' Builds the schemas of both tables. The order of the document columns matters to the
    ''' positional copy in Popuni.
    ''' </summary>
    Private Function inicijalizirajTablice() As Byte
        _Tablica = New DataTable("Dokumenti")
        With _Tablica.Columns
            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("Broj", GetType(Integer))
            .Add("Iznos", GetType(Decimal))
            .Add("VrstaDokumenta", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        _TablaPartnerPrivitci = New DataTable("Privitci")
        With _TablaPartnerPrivitci.Columns

            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' Computed column: FileName, followed by FilePath in parentheses when FilePath is set.
            ' ISNULL supplies an empty string when the concatenation with a null path is null.
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With
    End Function

#End Region

#Region "Funkcije"

    Private Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)

    End Sub

    Private Sub TablaPrivitci_RowChanged(sender As Object, e As DataRowChangeEventArgs)

    End Sub


#End Region

#Region "INotifyPropertyChanged"

    ''' <summary>
    ''' Raises PropertyChanged with the given name. The setters pass their own names as string
    ''' literals, so renaming a property needs its string updated too.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Konstruktor"
    ''' <summary>
    ''' Sets the range from January 1 of the current year through now and marks that range as loaded
    ''' by copying it into the old-bound fields. Then it creates the tables. No data is read until
    ''' IDPartner is set.
    ''' </summary>
    Sub New()
        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 0)
        _StariDatumOd = _DatumOd
        _DatumDo = Now
        _StariDatumDo = _DatumDo
        inicijalizirajTablice()
    End Sub
#End Region

    ''' <summary>
    ''' Stores a file as Base64 text under the current partner and returns the new row ID, read by
    ''' last_insert_rowid in the same command. It returns -1 with no message when the file does not
    ''' exist, and -1 after a message box on any failure.
    ''' </summary>
    Function DodajPrivitak(fajl_name As String, fajl_path As String) As Integer
        Dim iID As Integer = -1
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()

                Dim comm As SQLiteCommand = New SQLiteCommand("INSERT INTO PartneriPrivitci (IDPartner,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File);SELECT last_insert_rowid()", conn)

                With comm.Parameters
                    .Clear()
                    ' The parameter is named @IDFaktura but carries the partner ID.
                    .AddWithValue("@IDFaktura", _IDPartner)
                    .Add("@FileName", DbType.String)
                    .Add("@File", DbType.String)
                End With
                If System.IO.File.Exists(fajl_path) Then

                    Dim sBase64 As String = String.Empty
                    Try


                        Dim s As System.IO.FileStream

                        ' Create a byte array of file stream length
                        s = New System.IO.FileStream(fajl_path, IO.FileMode.Open, IO.FileAccess.Read)
                        ' VB array bounds are inclusive, so this buffer holds Length + 1 bytes,
                        ' and the extra trailing zero is stored too. KreirajPrivitakDisk drops one
                        ' byte when writing back. Example: a 10-byte file becomes an 11-byte
                        ' buffer, and 10 bytes are written out again.
                        Dim bt(s.Length) As Byte
                        Dim rr As Long

                        ' Read block of bytes from stream into the byte array
                        rr = s.Read(bt, 0, s.Length)

                        'Close the File Stream
                        s.Close()

                        sBase64 = Convert.ToBase64String(bt, 0, bt.Length)

                        With comm.Parameters
                            .Item("@FileName").Value = fajl_name
                            .Item("@File").Value = sBase64
                        End With

                        ' Returns the result of the SELECT after the INSERT, which is the new row
                        ' ID.
                        Dim o As Object = comm.ExecuteScalar()

                        If (Not o Is Nothing AndAlso Not o.Equals(DBNull.Value)) Then
                            iID = o
                        Else
                            Throw New Exception("Unos nije uspio !!!")
                        End If
                    Catch ex As Exception
                        ' Rethrows to the outer Catch, which shows the message and returns -1.
                        Throw ex
                    End Try


                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                iID = -1
            Finally
                conn.Close()
            End Try
        End Using
        Return iID
    End Function
    ''' <summary>
    ''' Deletes the attachment by the row's ID and returns True only when exactly one row was
    ''' deleted. The in-memory attachment table is not changed, so the caller must remove the row or
    ''' reload.
    ''' </summary>
    Function ObrisiPrivitak(ByVal m_row As DataRow) As Boolean
        ObrisiPrivitak = False
        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                conn.Open()

                Dim comm As SQLiteCommand = New SQLiteCommand("DELETE FROM PartneriPrivitci WHERE ID = @ID", conn)

                comm.Parameters.AddWithValue("@ID", m_row.Item("ID"))


                If comm.ExecuteNonQuery() = 1 Then
                    ObrisiPrivitak = True
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                ObrisiPrivitak = False
            Finally
                conn.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Writes a stored attachment into directory_name under its FileName, replacing any existing
    ''' file of that name. Returns True only after the write completes.
    ''' </summary>
    Public Function KreirajPrivitakDisk(directory_name As String, m_row As DataRow) As Boolean
        KreirajPrivitakDisk = False
        Dim sBase64 As String = String.Empty

        Using conn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                conn.Open()

                Dim comm As SQLiteCommand = New SQLiteCommand("SELECT [File] FROM PartneriPrivitci WHERE ID = @ID", conn)

                comm.Parameters.AddWithValue("@ID", m_row.Item("ID"))

                Dim o As Object = comm.ExecuteScalar()
                If (Not o Is Nothing AndAlso Not o.Equals(DBNull.Value)) Then
                    sBase64 = o.ToString
                Else
                    ' A missing or null File value ends up here: the message is shown and sBase64
                    ' stays empty.
                    Throw New Exception("Greška kod čitanja privitka iz baze !!!")
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                KreirajPrivitakDisk = False
            Finally
                conn.Close()
            End Try

        End Using

        Dim bytes As Byte()
        Try
            ' Decode errors are written to the console, not shown to the user, and the method
            ' returns False.
            bytes = Convert.FromBase64String(sBase64)
        Catch e As ArgumentNullException

            Console.WriteLine("Base 64 string is null.")
            Return False
        Catch e As FormatException
            Console.WriteLine("Base 64 length is not 4 or is " &
                        "not an even multiple of 4.")
            Return False
        End Try

        Try

            Dim fs As IO.FileStream

            ' Create a FileStream
            fs = New IO.FileStream(directory_name & "/" & m_row.Item("FileName").ToString, IO.FileMode.Create, IO.FileAccess.Write)

            ' Writes one byte fewer than were decoded, dropping the trailing zero added by the
            ' buffer in DodajPrivitak, so the file gets back its original length.
            fs.Write(bytes, 0, bytes.Length - 1)

            'Close the File Stream
            fs.Close()

            KreirajPrivitakDisk = True
        Catch e As Exception

            Console.WriteLine("{0}", e.Message)

        End Try


        Return KreirajPrivitakDisk

    End Function

End Class
