' Keeps an in-memory copy of the ServisGrupe tree from a SQLite database, where each row points to
' its parent through IDGrupa and -1 marks a root. The constructor assigns the instance to bServis,
' builds the table schema and then loads rows, in that order. Add and edit methods write to the
' database and then mirror the change in TablaGrupe. Rows flagged in the Kvacica column feed
' DajOznaceneSqlString, whose "(id,id)" list is spliced into the delete and usage-check SQL, so
' the flags must be set before those calls. Option Compare Text makes the string equality tests
' below case-insensitive.
Option Compare Text

Imports System.Data.SQLite

Public Class Servis
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' True only while Popuni is reloading TablaGrupe.
    ''' </summary>
    Private _Popunjavam As Boolean

    Private _MojSet As DataSet
    Private _TablaGrupe As DataTable
    Private _ServisVrsta As DataTable

    Public Sub New()

        ' Assigned before Popuni so that DodajGrupu and DodajOtpremnicu, which reach the table
        ' through bServis, work on this same instance.
        bServis = Me

        InicijalizirajTablice()
        ' Runs after InicijalizirajTablice because Popuni clears and fills _TablaGrupe, which must
        ' already exist.
        Popuni()

    End Sub

#Region "public properties"

    Public Property MojSet As DataSet
        Get
            Return _MojSet
        End Get
        Set(value As DataSet)
            ' Raising PropertyChanged lets bound views pick up a replaced set;
            ' InicijalizirajTablice writes the fields directly and raises nothing.
            _MojSet = value
            NotifyPropertyChanged("MojSet")
        End Set
    End Property

    Public Property TablaGrupe As DataTable
        Get
            Return _TablaGrupe
        End Get
        Set(value As DataTable)
            _TablaGrupe = value
            NotifyPropertyChanged("TablaGrupe")
        End Set
    End Property

    Public Property ServisVrsta As DataTable
        Get
            Return _ServisVrsta
        End Get
        Set(value As DataTable)
            _ServisVrsta = value
            NotifyPropertyChanged("ServisVrsta")
        End Set
    End Property

    ''' <summary>
    ''' -1 means nothing is checked; DajRootsID filters on this value, and with -1 it finds no row
    ''' and returns Nothing.
    ''' </summary>
    Private _CheckedItemID As Integer = -1
    Public Property CheckedItemID() As Integer
        Get
            Return _CheckedItemID
        End Get
        Set(ByVal value As Integer)
            _CheckedItemID = value
        End Set
    End Property

#End Region

#Region "public methodes"

    ''' <summary>
    ''' Column order matters: Popuni copies reader fields by position, so ID, IDGrupa and Naziv must
    ''' stay first and in this order. Only TablaGrupe is added to MojSet.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        _MojSet = New DataSet("MojSet")

        _TablaGrupe = New DataTable("TablaGrupe")
        With _TablaGrupe.Columns
            .Add("ID", GetType(Integer))
            .Add("IDGrupa", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("Kvacica", GetType(Boolean))

            .Item("IDGrupa").AllowDBNull = False
            ' A new row with no parent given becomes a root, matching the -1 convention used by
            ' the tree walks below.
            .Item("IDGrupa").DefaultValue = -1
            .Item("Kvacica").DefaultValue = False
            .Item("Naziv").AllowDBNull = False

        End With
        _ServisVrsta = New DataTable("ServisVrsta")
        With _ServisVrsta.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With

        _MojSet.Tables.Add(_TablaGrupe)


    End Function

    ''' <summary>
    ''' Returns the longest label, by character count, among the columns enabled in
    ''' bPredlozakOtpremnica plus the optional date and partner labels. Because each test uses a
    ''' strict greater-than, an earlier label wins a tie. With nothing enabled the result is an
    ''' empty string.
    ''' </summary>
    Public Function DajNajduzuKolonuZaISpis(Optional ByVal IspisDatum As Boolean = False, Optional ByVal IspisPartner As Boolean = False) As String

        Dim strKolona As String = String.Empty

        If bPredlozakOtpremnica.ServisNaziv Then
            ' The name label is taken without comparison because it is the first candidate.
            strKolona = bOpcijeTvrtka.ServisNazivDT
        End If

        If bPredlozakOtpremnica.ServisRbr Then
            If bTrenutniJezik.Rbr.Length > strKolona.Length Then
                strKolona = bTrenutniJezik.Rbr
            End If
        End If

        If bPredlozakOtpremnica.ServisOpisKvar Then
            If bOpcijeTvrtka.ServisOpisKvaraDT.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisOpisKvaraDT
            End If
        End If

        If bPredlozakOtpremnica.ServisKomentar Then
            If bOpcijeTvrtka.ServisKomentarDT.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisKomentarDT
            End If
        End If

        If bPredlozakOtpremnica.ServisDodatno1 Then
            If bOpcijeTvrtka.ServisDodatnoDT1.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisDodatnoDT1
            End If
        End If

        If bPredlozakOtpremnica.ServisDodatno2 Then
            If bOpcijeTvrtka.ServisDodatnoDT2.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisDodatnoDT2
            End If
        End If

        If bPredlozakOtpremnica.ServisDodatno3 Then
            If bOpcijeTvrtka.ServisDodatnoDT3.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisDodatnoDT3
            End If
        End If

        If bPredlozakOtpremnica.ServisDodatno4 Then
            If bOpcijeTvrtka.ServisDodatnoDT4.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisDodatnoDT4
            End If
        End If

        If bPredlozakOtpremnica.ServisDodatno5 Then
            If bOpcijeTvrtka.ServisDodatnoDT5.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisDodatnoDT5
            End If
        End If

        If bPredlozakOtpremnica.ServisDodatno6 Then
            If bOpcijeTvrtka.ServisDodatnoDT6.Length > strKolona.Length Then
                strKolona = bOpcijeTvrtka.ServisDodatnoDT6
            End If
        End If

        If bPredlozakOtpremnica.ServisKolicina Then
            ' The fixed labels are 11, 8 and 10 characters long. For example, if only Kolicina and
            ' Partner are enabled, "Količina : " wins.
            If "Količina : ".Length > strKolona.Length Then
                strKolona = "Količina : "
            End If
        End If

        If IspisDatum Then
            If "Datum : ".Length > strKolona.Length Then
                strKolona = "Datum : "
            End If
        End If

        If IspisPartner Then
            If "Partner : ".Length > strKolona.Length Then
                strKolona = "Partner : "
            End If
        End If

        Return strKolona

    End Function

    ''' <summary>
    ''' Reloads every group from the database. Kvacica is not read, so it takes its default False
    ''' and all checks are cleared. On failure a message box is shown, and any rows read before the
    ''' error stay in the table.
    ''' </summary>
    Public Function Popuni() As Byte

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                _Popunjavam = True

                _TablaGrupe.Rows.Clear()

                cnn.Open()

                Dim cmd As New SQLiteCommand("SELECT ID, IDGrupa, Naziv FROM ServisGrupe", cnn)

                ' CloseConnection makes rdr.Close also close cnn; the Close in Finally then has no
                ' further effect.
                Dim rdr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                Dim dr As DataRow = Nothing

                While rdr.Read
                    dr = _TablaGrupe.NewRow
                    ' The SELECT returns three fields, so only the first three table columns are
                    ' filled, in order.
                    For i As Integer = 0 To rdr.FieldCount - 1
                        dr(i) = rdr(i)
                    Next
                    _TablaGrupe.Rows.Add(dr)
                End While

                rdr.Close()
                rdr = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cnn.Close()
                _Popunjavam = False
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Checks the single row whose ID equals IDKvacica and unchecks every other row. If no ID
    ''' matches, nothing is left checked.
    ''' </summary>
    Public Function InicijalnaGrupaKvacica(ByVal IDKvacica As Integer) As Byte
        For i As Integer = 0 To _TablaGrupe.Rows.Count - 1

            If _TablaGrupe.Rows.Item(i)("ID").ToString = IDKvacica.ToString Then
                _TablaGrupe.Rows.Item(i)("Kvacica") = True
            Else
                _TablaGrupe.Rows.Item(i)("Kvacica") = False
            End If

        Next
    End Function

    ''' <summary>
    ''' Walks upward from CheckedItemID and returns the ancestor IDs as strings, nearest parent
    ''' first, without the item itself. For example, if 7 has parent 3, 3 has parent 1, and 1 has
    ''' parent -1, the result is {"3","1"}. It returns Nothing for a root or for an ID not in the
    ''' table.
    ''' </summary>
    Public Function DajRootsID() As String()
        Dim array_root As String() = Nothing
        ' Holds the array length that the next parent ID will need.
        Dim brojit_arr As Integer = 1
        Dim all_data() As DataRow = _TablaGrupe.Select("ID = " & _CheckedItemID.ToString)
        If all_data.Length = 1 Then
            If Not all_data(0)("IDGrupa").ToString = "-1" Then
                Array.Resize(array_root, brojit_arr)
                array_root.SetValue(all_data(0)("IDGrupa").ToString, brojit_arr - 1)
                brojit_arr += 1
                DAjRootID(array_root, brojit_arr, all_data(0)("IDGrupa").ToString)
            End If
        End If
        Return array_root
    End Function

    ''' <summary>
    ''' indexi is ByRef because Array.Resize allocates a new array, and the caller must receive it.
    ''' The recursion stops at a root (-1) or at an ID missing from the table.
    ''' </summary>
    Private Function DAjRootID(ByRef indexi() As String, ByVal brojac As Integer, ByVal id_child As String) As Boolean
        Dim all_data() As DataRow = _TablaGrupe.Select("ID = " & id_child)
        If all_data.Length = 1 Then
            If Not all_data(0)("IDGrupa").ToString = "-1" Then
                Array.Resize(indexi, brojac)
                indexi.SetValue(all_data(0)("IDGrupa").ToString, brojac - 1)
                brojac += 1
                Return DAjRootID(indexi, brojac, all_data(0)("IDGrupa").ToString)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the full path by recursing to the parent and prepending its path. For example, 7
    ''' "Leaf" under 3 "Mid" under root 1 "Top" gives "Top -&gt; Mid -&gt; Leaf". An unknown ID
    ''' yields an empty string, so a missing parent leaves a leading " -&gt; ". Exceptions are
    ''' swallowed and the text built so far is returned.
    ''' </summary>
    Public Function DajGrupaString(ByVal id As Integer) As String

        Dim YourString As String = String.Empty

        Try

            Dim row() As DataRow = _TablaGrupe.Select("ID = " & id.ToString)

            If row.Length = 1 Then

                YourString = row(0)("Naziv").ToString

                If CInt(row(0)("IDGrupa")) > -1 Then

                    YourString = DajGrupaString(CInt(row(0)("IDGrupa"))) & " -> " & YourString

                End If

            End If


        Catch ex As Exception

        End Try

        Return YourString

    End Function

    ''' <summary>
    ''' Returns True only when no ServisPrimkeArtikli row references any checked group. With nothing
    ''' checked, the IN list is empty, the SQL cannot run, and the catch returns False.
    ''' </summary>
    Public Function provjeriBrisanjeGrupe() As Boolean
        Dim bolProvjera As Boolean = False

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                cnn.Open()

                Dim obj As Object = New SQLiteCommand("SELECT COUNT(*) FROM ServisPrimkeArtikli WHERE IDGrupa IN " & DajOznaceneSqlString(), cnn).ExecuteScalar()

                If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then
                    bolProvjera = CInt(obj) = 0
                Else

                    bolProvjera = False

                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                bolProvjera = False
            Finally
                cnn.Close()
            End Try
        End Using

        Return bolProvjera

    End Function

    ''' <summary>
    ''' Inserts a group under _ParentID and reads back its new ID in the same command and
    ''' connection, so last_insert_rowid refers to this insert. It then adds a matching unchecked
    ''' row to TablaGrupe. The name is not checked here; provjeriNaziv does that separately.
    ''' </summary>
    Public Function DodajOtpremnicu(ByVal strNaziv As String, ByVal _ParentID As Integer) As Boolean

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                cnn.Open()

                Dim SqlStr As String = "INSERT INTO ServisGrupe (IDGrupa, Naziv) VALUES ( @IDGrupa, @Naziv);SELECT last_insert_rowid()"

                Dim cmd As New SQLiteCommand(SqlStr, cnn)

                With cmd.Parameters
                    .AddWithValue("@IDGrupa", _ParentID)
                    .AddWithValue("@Naziv", strNaziv)

                End With

                Dim obj As Object = cmd.ExecuteScalar()

                If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then

                    Dim dr As DataRow = bServis.TablaGrupe.NewRow

                    dr("ID") = CInt(obj)
                    dr("IDGrupa") = _ParentID
                    dr("Naziv") = strNaziv
                    dr("Kvacica") = False

                    bServis.TablaGrupe.Rows.Add(dr)

                    Return True
                Else

                    Return False

                End If


            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                cnn.Close()

            End Try
        End Using


    End Function

    ''' <summary>
    ''' Identical in behaviour to DodajOtpremnicu: insert, read back the new ID, then append the
    ''' matching row to TablaGrupe so it shows without a reload.
    ''' </summary>
    Public Function DodajGrupu(ByVal strNaziv As String, ByVal _ParentID As Integer) As Boolean

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                cnn.Open()

                Dim SqlStr As String = "INSERT INTO ServisGrupe (IDGrupa, Naziv) VALUES ( @IDGrupa, @Naziv);SELECT last_insert_rowid()"

                Dim cmd As New SQLiteCommand(SqlStr, cnn)

                With cmd.Parameters
                    .AddWithValue("@IDGrupa", _ParentID)
                    .AddWithValue("@Naziv", strNaziv)

                End With

                Dim obj As Object = cmd.ExecuteScalar()

                If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then

                    Dim dr As DataRow = bServis.TablaGrupe.NewRow

                    dr("ID") = CInt(obj)
                    dr("IDGrupa") = _ParentID
                    dr("Naziv") = strNaziv
                    dr("Kvacica") = False

                    bServis.TablaGrupe.Rows.Add(dr)

                    Return True
                Else

                    Return False

                End If


            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                cnn.Close()

            End Try
        End Using


    End Function

    ''' <summary>
    ''' Deletes all checked groups in one batch and returns True when the batch reports affected
    ''' rows. TablaGrupe is not changed here; Popuni reloads it.
    ''' </summary>
    Public Function BrisiGrupu() As Boolean

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                cnn.Open()

                ' The UPDATE runs first so that children of deleted groups become roots (-1)
                ' instead of pointing at IDs that no longer exist.
                Dim SqlStr As String = "UPDATE ServisGrupe SET IDGrupa = -1 WHERE IDGrupa IN " & DajOznaceneSqlString() & ";DELETE FROM ServisGrupe WHERE ID IN " & DajOznaceneSqlString()

                Dim cmd As New SQLiteCommand(SqlStr, cnn)

                Dim i As Integer = cmd.ExecuteNonQuery()

                If i > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                cnn.Close()

            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns True when no group with the same parent already has this name, and False on a
    ''' duplicate, a null count or any error.
    ''' </summary>
    Public Function provjeriNaziv(ByVal strNaziv As String, ByVal _ParentID As Integer) As Boolean
        'da li vec postoji naziv u bazi

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                cnn.Open()

                Dim cmd As New SQLiteCommand("SELECT COUNT(*) FROM ServisGrupe where IDGrupa=@IDGrupa AND Naziv = @Naziv", cnn)

                With cmd.Parameters
                    .AddWithValue("@IDGrupa", _ParentID)
                    .AddWithValue("@Naziv", strNaziv)
                End With

                Dim obj As Object = cmd.ExecuteScalar()

                If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then

                    If CInt(obj) = 0 Then
                        Return True
                    Else
                        Return False
                    End If

                Else

                    Return False

                End If

            Catch ex As Exception
                MsgBox(ex.Message)

                Return False

            Finally
                cnn.Close()


            End Try
        End Using

    End Function

    ''' <summary>
    ''' Updates a group's name and parent after a duplicate-name check under the target parent.
    ''' Saving a row with its name and parent unchanged counts the row itself, so it is rejected.
    ''' The in-memory row is changed only when UrediREdak is set.
    ''' </summary>
    Public Function UrediGrupu(ByVal _ID As Integer, ByVal strNaziv As String, ByVal _ParentID As Integer, Optional ByVal UrediREdak As Boolean = False) As Boolean

        If provjeriNaziv(strNaziv, _ParentID) = False Then Return False

        Using cnn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                cnn.Open()

                Dim SqlStr As String = "UPDATE ServisGrupe SET IDGrupa=@IDGrupa, Naziv = @Naziv  WHERE ID = @ID"

                Dim cmd As New SQLiteCommand(SqlStr, cnn)

                With cmd.Parameters
                    .AddWithValue("@ID", _ID)
                    .AddWithValue("@IDGrupa", _ParentID)
                    .AddWithValue("@Naziv", strNaziv)

                End With

                ' Success requires exactly one updated row; an unknown _ID updates none and
                ' returns False.
                If cmd.ExecuteNonQuery = 1 Then

                    ' Assigning to the function name sets the return value, while execution
                    ' continues to the optional row edit.
                    UrediGrupu = True

                    If UrediREdak Then
                        'uredi row unutar table
                        Dim rows() As DataRow = _TablaGrupe.Select("ID = " & _ID.ToString)

                        If rows.Length = 1 Then

                            ' BeginEdit and EndEdit group both column changes into one edit, so
                            ' bound views see a single change.
                            rows(0).BeginEdit()
                            rows(0)("IDGrupa") = _ParentID
                            rows(0)("Naziv") = strNaziv
                            rows(0).EndEdit()

                        End If

                    End If

                Else

                    UrediGrupu = False

                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                UrediGrupu = False
            Finally
                cnn.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Joins the full paths of all checked groups with line breaks; it returns an empty string when
    ''' none are checked.
    ''' </summary>
    Public Function DajOznaceneGrupeString() As String
        Dim strIDS As String = String.Empty

        Dim rows() As DataRow = _TablaGrupe.Select("Kvacica = True")
        Dim bolFirst As Boolean = False

        If rows.Length > 0 Then

            For i As Integer = 0 To rows.Length - 1

                If bolFirst Then
                    strIDS += vbNewLine & DajGrupaString(rows(i)("ID"))
                Else

                    strIDS = DajGrupaString(rows(i)("ID"))
                    bolFirst = True

                End If

            Next

        End If

        Return strIDS

    End Function

    ''' <summary>
    ''' Produces an SQL IN list such as "(3,7,12)" from the checked IDs, or an empty string when
    ''' none are checked. Callers append it straight after "IN".
    ''' </summary>
    Public Function DajOznaceneSqlString() As String
        Dim strIDS As String = String.Empty

        Dim rows() As DataRow = _TablaGrupe.Select("Kvacica = True")
        Dim bolFirst As Boolean = False

        If rows.Length > 0 Then
            strIDS = "("
            For i As Integer = 0 To rows.Length - 1

                If bolFirst Then
                    strIDS += "," & rows(i)("ID").ToString
                Else

                    strIDS += rows(i)("ID").ToString
                    bolFirst = True

                End If

            Next
            strIDS += ")"
        End If

        Return strIDS

    End Function

#End Region

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Called by each public setter with the property's name, so bound controls refresh that
    ''' property only.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub

End Class
