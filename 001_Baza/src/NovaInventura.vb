' Models a single stocktake held in a DataTable of articles. Each row has a book quantity and a
' counted quantity, and prices from which the table computes differences and values. The
' parameterless constructor numbers a new stocktake within its year and loads every active
' article. The other constructor loads a saved stocktake by ID. Row_Changed keeps the totals
' current and raises PropertyChanged for bound views; bulk loads raise the _Popunjavam flag so
' totals are computed only once at the end. SpremiInventuru writes the header and lines in one
' SQLite transaction, optionally overwrites stock quantities, and mirrors the result into
' kInventure.Tablica.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SQLite
Imports Baza.Tipovi
Imports Serilog

Public Class NovaInventura
    Implements INotifyPropertyChanged

    Implements IDisposable
    ''' <summary>
    ''' ID of the saved stocktake being edited. The value -1 means a new one, so SpremiInventuru
    ''' inserts; any value above -1 makes it update that ID and replace its lines.
    ''' </summary>
    Private _UREDI_ID As Integer = -1

    Private _Tablica As DataTable
    Public Property Tablica As DataTable
        Get
            Return _Tablica
        End Get
        Set(value As DataTable)
            _Tablica = value
            NotifyPropertyChanged("Tablica")
        End Set
    End Property

    Private _Broj As Integer
    Public Property Broj As Integer
        Get
            Return _Broj
        End Get
        Set(value As Integer)
            _Broj = value
            NotifyPropertyChanged("Broj")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the current moment. NoviBroj takes the year from it, and StanjeRobeNaDatum does
    ''' nothing unless it lies in the past.
    ''' </summary>
    Private _Datum As Date = Now
    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(value As Date)
            _Datum = value
            NotifyPropertyChanged("Datum")
        End Set
    End Property

    Private _BrojArtikala As Integer
    Public Property BrojArtikala As Integer
        Get
            Return _BrojArtikala
        End Get
        Set(value As Integer)
            _BrojArtikala = value
            NotifyPropertyChanged("BrojArtikala")
        End Set
    End Property

    Private _UkupnoNabava As Decimal
    Public Property UkupnoNabava As Decimal
        Get
            Return _UkupnoNabava
        End Get
        Set(value As Decimal)
            _UkupnoNabava = value
            NotifyPropertyChanged("UkupnoNabava")
        End Set
    End Property


    Private _UkupnoProdaja As Decimal
    Public Property UkupnoProdaja As Decimal
        Get
            Return _UkupnoProdaja
        End Get
        Set(value As Decimal)
            _UkupnoProdaja = value
            NotifyPropertyChanged("UkupnoProdaja")
        End Set
    End Property

    Private _RazlikaNabava As Decimal
    Public Property RazlikaNabava As Decimal
        Get
            Return _RazlikaNabava
        End Get
        Set(value As Decimal)
            _RazlikaNabava = value
            NotifyPropertyChanged("RazlikaNabava")
        End Set
    End Property


    Private _RazlikaProdaja As Decimal
    Public Property RazlikaProdaja As Decimal
        Get
            Return _RazlikaProdaja
        End Get
        Set(value As Decimal)
            _RazlikaProdaja = value
            NotifyPropertyChanged("RazlikaProdaja")
        End Set
    End Property


    ''' <summary>
    ''' While True, Row_Changed returns at once, so loaders can add many rows without recomputing
    ''' totals for each row. Loaders set the backing field directly, so no notification is raised.
    ''' </summary>
    Private _Popunjavam As Boolean
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property

    Private _KolicinaAuto As Decimal
    Public Property KolicinaAuto As Decimal
        Get
            Return _KolicinaAuto
        End Get
        Set(value As Decimal)
            _KolicinaAuto = value
            NotifyPropertyChanged("KolicinaAuto")
        End Set
    End Property


    Public Property UREDI_ID As Integer
        Get
            Return _UREDI_ID
        End Get
        Set(value As Integer)
            _UREDI_ID = value
            NotifyPropertyChanged("UREDI_ID")
        End Set
    End Property

    Private _UrediJeZakljucena As Boolean
    Public Property UrediJeZakljucena As Boolean
        Get
            Return _UrediJeZakljucena
        End Get
        Set(value As Boolean)
            _UrediJeZakljucena = value
            NotifyPropertyChanged("UrediJeZakljucena")
            NotifyPropertyChanged("NotUrediJeZakljucena")
        End Set
    End Property
    ''' <summary>
    ''' Inverse of UrediJeZakljucena for bindings. The setter stores nothing and only re-raises the
    ''' notification; the value always comes from _UrediJeZakljucena.
    ''' </summary>
    Public Property NotUrediJeZakljucena As Boolean
        Get
            Return Not _UrediJeZakljucena
        End Get
        Set(value As Boolean)
            NotifyPropertyChanged("NotUrediJeZakljucena")
        End Set
    End Property

    ''' <summary>
    ''' Loads the header and lines of the stocktake whose ID is UREDI_ID. The table must already
    ''' exist, so the constructor calls InicijalizirajTablice first. Broj and Datum are written to
    ''' their fields, so no change notification fires for them.
    ''' </summary>
    Private Function PopuniUredi() As Byte

        Using sqlcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                sqlcon.Open()
                Dim sqlrd As SQLiteDataReader
                Dim cmd1 As New SQLiteCommand("SELECT Broj, Datum, Zakljucena FROM Inventure WHERE ID = @ID", sqlcon)
                cmd1.Parameters.AddWithValue("@ID", UREDI_ID)
                sqlrd = cmd1.ExecuteReader(CommandBehavior.SingleRow)
                If sqlrd.Read Then
                    _Broj = sqlrd("Broj")
                    _Datum = sqlrd("Datum")
                    ' Compares the value as text, which gives the same result whether the column
                    ' comes back as an integer or a string; any value other than "0" counts as
                    ' closed.
                    If sqlrd("Zakljucena").ToString = "0" Then
                        UrediJeZakljucena = False
                    Else
                        UrediJeZakljucena = True
                    End If
                End If
                sqlrd.Close()


                ' Reuses cmd1 and its @ID parameter. The selected columns match the first eight
                ' table columns in order, because rows are filled by position; the expression
                ' columns after rbr are never written.
                cmd1.CommandText = "SELECT IDArtikal, Sifra, Naziv, KolicinaStara, KolicinaNova, T1.NabCijena, ProdCijena, rbr FROM InventureArtikli T1 INNER JOIN Artikli T2 ON T1.IDArtikal  = T2.ID WHERE IDInventure = @ID ORDER BY rbr"
                sqlrd = cmd1.ExecuteReader(CommandBehavior.CloseConnection)
                Dim row As DataRow = Nothing
                With sqlrd
                    While .Read
                        row = _Tablica.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            ' The stored rbr is copied in explicitly, so the loaded rows keep
                            ' their saved order instead of taking auto-increment values.
                            row(i) = .Item(i)
                        Next
                        _Tablica.Rows.Add(row)
                    End While
                    .Close()
                End With
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja artikala !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                sqlcon.Close()
                _Popunjavam = False
            End Try
        End Using


        Try
            ' Restarts numbering after the loaded rows, so rows added later continue the sequence:
            ' with 12 rows loaded, the next added row gets rbr 13.
            _Tablica.Columns("rbr").AutoIncrementSeed = _Tablica.Rows.Count + 1
        Catch ex As Exception
        End Try


        ' Computes the totals once, now that _Popunjavam is False again.
        Row_Changed(Nothing, Nothing)


    End Function

    ''' <summary>
    ''' Returns True when at least one active article has no saved line in this stocktake, judged by
    ''' the database rather than the in-memory table. When an error is caught, a message is shown
    ''' and the function returns its default False.
    ''' </summary>
    Public Function ImaArtikalaNadopuna() As Boolean
        Using sqlcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                sqlcon.Open()
                Dim cmd As New SQLiteCommand(" SELECT COUNT(*) FROM Artikli WHERE ID NOT IN (SELECT IDArtikal FROM InventureArtikli WHERE IDInventure= @IDInventure) AND Aktivan =1", sqlcon)
                cmd.Parameters.AddWithValue("@IDInventure", UREDI_ID)
                Dim obj As Object = cmd.ExecuteScalar
                If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then
                    If obj.ToString = "0" Then
                        Return False
                    Else
                        Return True
                    End If

                Else
                    Return False
                End If
            Catch ex As Exception
                MsgBox("Došlo je do greške kod provijere artikala !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                sqlcon.Close()
                _Popunjavam = False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Appends the active articles not yet saved under this stocktake ID, ordered by Sifra.
    ''' Reseeding rbr first makes the appended rows follow the existing ones: with 20 rows present,
    ''' the first appended row gets 21.
    ''' </summary>
    Public Function NadopuniSkladiste() As Byte
        Try
            _Tablica.Columns("rbr").AutoIncrementSeed = _Tablica.Rows.Count + 1
        Catch ex As Exception
        End Try


        Using sqlcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                sqlcon.Open()
                ' Kolicina is selected twice, so both KolicinaStara and KolicinaNova start at
                ' current stock. Seven columns are selected, so rbr is left to auto-increment.
                Dim cmd As New SQLiteCommand("SELECT  ID, Sifra, Naziv, Kolicina, Kolicina, NabCijena, Cijena FROM Artikli WHERE ID NOT IN (SELECT IDArtikal FROM InventureArtikli WHERE IDInventure= @IDInventure) AND Aktivan = 1 ORDER BY Sifra", sqlcon)
                cmd.Parameters.AddWithValue("@IDInventure", _UREDI_ID)
                Dim sqlrd As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim row As DataRow = Nothing
                With sqlrd
                    While .Read
                        row = _Tablica.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            row(i) = .Item(i)
                        Next
                        _Tablica.Rows.Add(row)
                    End While
                    .Close()
                End With

            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja artikala !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                sqlcon.Close()
                _Popunjavam = False
            End Try
        End Using


        Row_Changed(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Sets Broj to one more than the highest number among stocktakes in the same calendar year as
    ''' _Datum. If that year has none, IFNULL yields 0+1 = 1; if it already has numbers up to 7, the
    ''' result is 8. Assigning through the property raises a notification.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Using sqlcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                sqlcon.Open()
                Dim cmd As New SQLiteCommand("SELECT IFNULL(MAX(Broj),0)+1 FROM Inventure WHERE strftime('%Y',Datum) = strftime('%Y',@Datum)", sqlcon)
                cmd.Parameters.AddWithValue("@Datum", _Datum)
                Dim obj As Object = cmd.ExecuteScalar
                If obj IsNot Nothing Then
                    Broj = obj
                Else
                    Broj = 1
                End If

            Catch ex As Exception
                MsgBox("Došlo je do greške kod inicijalizacije broja inventure !" & vbCrLf & "Opis greške:" & ex.Message)
            Finally
                sqlcon.Close()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Fills the table for a new stocktake with every active article, ordered by Sifra. Book and
    ''' counted quantity both start at current stock, so each difference starts at zero.
    ''' </summary>
    Private Function InicijalizirajSkladiste() As Byte
        Using sqlcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                sqlcon.Open()
                Dim cmd As New SQLiteCommand(" SELECT ID, Sifra, Naziv, Kolicina, Kolicina, NabCijena, Cijena FROM Artikli WHERE Aktivan = 1 ORDER BY Sifra", sqlcon)
                Dim sqlrd As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim row As DataRow = Nothing
                With sqlrd

                    While .Read
                        row = _Tablica.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            row(i) = .Item(i)
                        Next
                        _Tablica.Rows.Add(row)
                    End While
                    .Close()
                End With

            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja artikala !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                sqlcon.Close()
                _Popunjavam = False
            End Try
        End Using
        Try
            ' Sets the next rbr to follow the loaded rows, as in PopuniUredi.
            _Tablica.Columns("rbr").AutoIncrementSeed = _Tablica.Rows.Count + 1
        Catch ex As Exception
        End Try

        Row_Changed(Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Builds the table schema. The column order must match the positional copies in the loaders.
    ''' The last five columns are DataColumn expressions the table recomputes itself. For example,
    ''' KolicinaStara 10, KolicinaNova 8 and NabCijena 2.5 give Razlika -2, NabVrijednost 20 and
    ''' NabRazlika -5.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _Tablica = New DataTable("Artikli")
        With _Tablica.Columns
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("KolicinaStara", GetType(Decimal))
            .Add("KolicinaNova", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("ProdCijena", GetType(Decimal))
            .Add("rbr", GetType(Integer)) : .Item("rbr").AutoIncrement = True : .Item("rbr").AutoIncrementSeed = 1
            .Add("Razlika", GetType(Decimal), "KolicinaNova - KolicinaStara")
            .Add("NabVrijednost", GetType(Decimal), "KolicinaNova * NabCijena")
            .Add("ProdVrijednost", GetType(Decimal), "KolicinaNova * ProdCijena")
            .Add("NabRazlika", GetType(Decimal), "Razlika * NabCijena")
            .Add("ProdRazlika", GetType(Decimal), "Razlika * ProdCijena")

        End With

        ' From here on, every row change recomputes totals unless _Popunjavam is set.
        AddHandler Tablica.RowChanged, AddressOf Row_Changed
    End Function

    ''' <summary>
    ''' Copies the book quantity into the counted quantity for every row, which makes every Razlika
    ''' zero. The handler is detached during the loop and totals are recomputed once at the end.
    ''' </summary>
    Public Function NovoStanjeUStaro() As Boolean
        RemoveHandler Tablica.RowChanged, AddressOf Row_Changed
        Try
            For i As Integer = 0 To _Tablica.Rows.Count - 1
                _Tablica.Rows(i).Item("KolicinaNova") = _Tablica.Rows(i).Item("KolicinaStara")
            Next
        Catch ex As Exception
            NovoStanjeUStaro = False
        End Try
        AddHandler Tablica.RowChanged, AddressOf Row_Changed
        Row_Changed(Me, Nothing)
    End Function
    ''' <summary>
    ''' Copies the counted quantity into the book quantity for every row. Totals are recomputed
    ''' once, the same way as in NovoStanjeUStaro.
    ''' </summary>
    Public Function StaroStanjeUNovo() As Boolean
        RemoveHandler Tablica.RowChanged, AddressOf Row_Changed
        Try
            For i As Integer = 0 To _Tablica.Rows.Count - 1
                _Tablica.Rows(i).Item("KolicinaStara") = _Tablica.Rows(i).Item("KolicinaNova")
            Next
        Catch ex As Exception
            StaroStanjeUNovo = False
        End Try
        AddHandler Tablica.RowChanged, AddressOf Row_Changed
        Row_Changed(Me, Nothing)
    End Function

    ''' <summary>
    ''' Winds quantities back to what they were at _Datum using ArtikalDnevnikNovi entries dated
    ''' after it. Only entries with Broji greater than 0 are loaded into a scratch table, and each
    ''' article is then adjusted in memory. The method returns at once when _Datum is not in the
    ''' past.
    ''' </summary>
    Public Function StanjeRobeNaDatum() As Boolean
        If _Datum >= Now Then Exit Function
        Dim tabDummy As New DataTable
        With tabDummy.Columns
            .Add("IDArtikal", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Kolicina", GetType(Decimal))
            .Add("Broji", GetType(Integer))
        End With

        RemoveHandler Tablica.RowChanged, AddressOf Row_Changed

        Try
            Using sqlcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    sqlcon.Open()
                    Dim cmd As New System.Data.SQLite.SQLiteCommand("SELECT IDArtikal, Datum, Kolicina, Broji FROM ArtikalDnevnikNovi WHERE Broji > 0 AND Datum > @Datum", sqlcon)
                    cmd.Parameters.AddWithValue("@Datum", _Datum)
                    Dim sqlrd As System.Data.SQLite.SQLiteDataReader = cmd.ExecuteReader
                    While sqlrd.Read
                        tabDummy.Rows.Add(sqlrd(0), sqlrd(1), sqlrd(2), sqlrd(3))
                    End While
                    sqlrd.Close()
                    sqlrd = Nothing
                Catch ex As Exception
                    MsgBox("Došlo je do greške kod inicijalizacije povijesti artikala !" & vbCrLf & "Opis greške:" & ex.Message)
                Finally
                    sqlcon.Close()
                End Try
            End Using
            For i As Integer = 0 To _Tablica.Rows.Count - 1
                Dim ima_zadnju_inventuru As Boolean = False
                Dim datum_inventure As Date
                Dim kolicina_nova As Decimal
                Dim kolicina_pom As Decimal

                ' The second argument sorts by Datum ascending, so result(0) is the earliest Broji
                ' = 2 entry for this article after _Datum.
                Dim result As DataRow() = tabDummy.Select("Broji = 2 AND IDArtikal = " & _Tablica.Rows(i).Item("IDArtikal").ToString, "Datum")
                If result.Length > 0 Then
                    ima_zadnju_inventuru = True
                    datum_inventure = result(0).Item("Datum")
                    kolicina_nova = result(0).Item("Kolicina")
                End If
                If ima_zadnju_inventuru Then
                    Try
                        ' SUM over no matching rows gives DBNull, so the conversion to Decimal
                        ' throws and the catch uses 0. Vratidatum's result is placed in the filter
                        ' as the date to compare against.
                        kolicina_pom = tabDummy.Compute("SUM(Kolicina)", "Broji = 1 AND IDArtikal = " & _Tablica.Rows(i).Item("IDArtikal").ToString & " AND Datum < " & Vratidatum(datum_inventure, True, True))
                    Catch ex As Exception
                        kolicina_pom = 0
                    End Try
                    ' With a Broji = 2 entry of quantity 40 and Broji = 1 entries before it
                    ' totalling 8, the book quantity becomes 32. The counted quantity is left
                    ' unchanged.
                    _Tablica.Rows(i).Item("KolicinaStara") = kolicina_nova - kolicina_pom
                Else
                    Try
                        kolicina_pom = tabDummy.Compute("SUM(Kolicina)", "Broji = 1 AND IDArtikal = " & _Tablica.Rows(i).Item("IDArtikal").ToString)
                    Catch ex As Exception
                        kolicina_pom = 0
                    End Try
                    ' Without a Broji = 2 entry, all Broji = 1 quantities after _Datum are
                    ' subtracted from both quantities. For example, a book quantity of 50 with
                    ' entries of 5 and 3 becomes 42.
                    _Tablica.Rows(i).Item("KolicinaStara") = CDec(_Tablica.Rows(i).Item("KolicinaStara")) - kolicina_pom
                    _Tablica.Rows(i).Item("KolicinaNova") = CDec(_Tablica.Rows(i).Item("KolicinaNova")) - kolicina_pom
                End If
            Next
        Catch ex As Exception
            StanjeRobeNaDatum = False
        End Try
        AddHandler Tablica.RowChanged, AddressOf Row_Changed
        Row_Changed(Me, Nothing)
    End Function
    ''' <summary>
    ''' Saves the stocktake in one transaction: insert or update the header, replace all lines, and,
    ''' when m_zakljucena is 1 and mjenjaj_stanje_skladista is set, overwrite article stock. Returns
    ''' True only after the commit. Any exception rolls back, is logged and is shown to the user.
    ''' </summary>
    Public Function SpremiInventuru(ByVal m_zakljucena As Integer, ByVal mjenjaj_stanje_skladista As Boolean) As Boolean
        Dim row As DataRow = Nothing
        Using sqlcon As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim trans As SQLiteTransaction = Nothing
            Try
                sqlcon.Open()
                trans = sqlcon.BeginTransaction
                ' The trailing SELECT last_insert_rowid() makes ExecuteScalar return the new
                ' header ID within this connection.
                Dim cmd As New SQLiteCommand("INSERT INTO Inventure (Broj, Datum, Zakljucena, NabavnaVrijednost, ProdajnaVrijednost, NabavnaRazlika, ProdajnaRazlika, BrojArtikala, Komentar)VALUES (@Broj, @Datum, @Zakljucena, @NabavnaVrijednost, @ProdajnaVrijednost, @NabavnaRazlika, @ProdajnaRazlika, @BrojArtikala, @Komentar);SELECT last_insert_rowid()", sqlcon)
                If _UREDI_ID > -1 Then
                    cmd.CommandText = "UPDATE  Inventure SET Broj=@Broj, Datum=@Datum, Zakljucena=@Zakljucena, NabavnaVrijednost=@NabavnaVrijednost, ProdajnaVrijednost=@ProdajnaVrijednost, NabavnaRazlika=@NabavnaRazlika, ProdajnaRazlika=@ProdajnaRazlika, BrojArtikala=@BrojArtikala, Komentar=@Komentar where ID = @ID"
                    cmd.Parameters.AddWithValue("@ID", _UREDI_ID)
                End If
                With cmd.Parameters
                    .AddWithValue("@Broj", _Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@Zakljucena", m_zakljucena)
                    .AddWithValue("@NabavnaVrijednost", _UkupnoNabava)
                    .AddWithValue("@ProdajnaVrijednost", _UkupnoProdaja)
                    .AddWithValue("@NabavnaRazlika", _RazlikaNabava)
                    .AddWithValue("@ProdajnaRazlika", _RazlikaProdaja)
                    .AddWithValue("@BrojArtikala", _Tablica.Rows.Count)
                    .AddWithValue("@Komentar", DBNull.Value)

                End With

                cmd.Transaction = trans
                Dim IDInventure As Integer
                Dim ImaID As Boolean
                If _UREDI_ID = -1 Then
                    ' If no ID comes back, ImaID stays False, the code below throws, and the catch
                    ' rolls the transaction back.
                    Dim obj As Object = cmd.ExecuteScalar
                    If obj IsNot Nothing AndAlso Not obj.Equals(DBNull.Value) Then
                        IDInventure = obj
                        ImaID = True
                    End If
                Else
                    cmd.ExecuteNonQuery()
                    IDInventure = _UREDI_ID
                    ' The @ID parameter added for the UPDATE is still on the command, so the same
                    ' command deletes the old lines before they are re-inserted.
                    cmd.CommandText = "DELETE FROM InventureArtikli WHERE IDInventure = @ID"
                    cmd.ExecuteNonQuery()
                    ImaID = True
                End If

                If ImaID Then
                    cmd.CommandText = "INSERT INTO InventureArtikli(IDInventure, IDArtikal, KolicinaStara, KolicinaNova, NabCijena, ProdCijena,rbr)VALUES (@IDInventure, @IDArtikal, @KolicinaStara, @KolicinaNova, @NabCijena, @ProdCijena, @rbr)"
                    With cmd.Parameters
                        ' Parameters are cleared and re-created with types, then only their values
                        ' change on each loop pass, so a single command inserts every line.
                        .Clear()
                        .AddWithValue("@IDInventure", IDInventure)
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@KolicinaStara", DbType.Decimal)
                        .Add("@KolicinaNova", DbType.Decimal)
                        .Add("@NabCijena", DbType.Decimal)
                        .Add("@ProdCijena", DbType.Decimal)
                        .Add("@rbr", DbType.Int32)
                    End With
                    Dim result As DataRow() = _Tablica.Select(String.Empty, "rbr")
                    For i As Integer = 0 To _Tablica.Rows.Count - 1
                        With cmd.Parameters
                            .Item("@IDArtikal").Value = result(i).Item("IDArtikal")
                            .Item("@KolicinaStara").Value = result(i).Item("KolicinaStara")
                            .Item("@KolicinaNova").Value = result(i).Item("KolicinaNova")
                            .Item("@NabCijena").Value = result(i).Item("NabCijena")
                            .Item("@ProdCijena").Value = result(i).Item("ProdCijena")
                            ' Lines are renumbered consecutively in rbr order, which closes gaps:
                            ' rows with rbr 1, 2 and 5 are stored as 1, 2 and 3.
                            .Item("@rbr").Value = i + 1
                        End With
                        cmd.ExecuteNonQuery()
                    Next

                    If m_zakljucena = 1 Then
                        If mjenjaj_stanje_skladista Then
                            ' Sets each listed article's Kolicina to its counted quantity from
                            ' this stocktake. The correlated subquery finds the line for
                            ' Artikli.ID, and only articles with a line are touched.
                            cmd.CommandText = "UPDATE Artikli SET Kolicina = (SELECT KolicinaNova FROM InventureArtikli WHERE IDArtikal = Artikli.ID AND  IDInventure = @IDInventure) WHERE ID IN (SELECT IDArtikal FROM InventureArtikli WHERE IDInventure = @IDInventure)"
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                    ' The in-memory list below is updated only after the commit, so it never shows
                    ' rows that were rolled back.
                    trans.Commit()
                    SpremiInventuru = True
                    If _UREDI_ID = -1 Then
                        row = kInventure.Tablica.NewRow
                    Else
                        row = kInventure.Tablica.Select("ID =" & IDInventure.ToString)(0)
                    End If

                    If row IsNot Nothing Then
                        row("ID") = IDInventure
                        row("Broj") = _Broj
                        row("Datum") = _Datum
                        row("Zakljucena") = m_zakljucena
                        row("NabavnaVrijednost") = UkupnoNabava
                        row("ProdajnaVrijednost") = UkupnoProdaja
                        row("NabavnaRazlika") = RazlikaNabava
                        row("ProdajnaRazlika") = RazlikaProdaja
                        row("Artikala") = BrojArtikala
                        ' The "00#" format pads the number to three digits: Broj 7 gives "007/"
                        ' followed by the four-digit year of _Datum.
                        row("BrojString") = Format(_Broj, "00#") & "/" & Format(_Datum, "yyyy")

                        If _UREDI_ID = -1 Then
                            kInventure.Tablica.Rows.Add(row)
                        Else
                            ' The existing row was edited in place; AcceptChanges marks it
                            ' unchanged so it is not treated as pending.
                            row.AcceptChanges()
                        End If

                    End If
                Else
                    Throw New Exception("Unos inveture nije uspio. Baza je vratila nula!")
                End If
            Catch ex As Exception
                If Not trans Is Nothing Then trans.Rollback()
                bLogger.Error("NovaInventura-SpremiInventuru", ex)
                MsgBox(ex.Message)
            Finally
                ' Runs after both success and failure, so the article grid is reloaded either way.
                kGlavna.MrezaPopuniArtikle(-1, "")
            End Try
        End Using

        ' A serialized snapshot of the saved row is logged under one code for an insert and
        ' another for an update.
        If SpremiInventuru AndAlso row IsNot Nothing AndAlso bLog IsNot Nothing Then
            Dim xml As String = bLog.SerijalizirajXML(row)
            If _UREDI_ID = -1 Then
                bLog.Upis(54, row("Broj").ToString, xml, CInt(row("ID")), -1)
            Else
                bLog.Upis(55, row("Broj").ToString, xml, CInt(row("ID")), -1)
            End If
        End If

    End Function

    Public Function IzvozExcel(ByVal m_filename As String) As Boolean

    End Function

    ''' <summary>
    ''' Recomputes the four money totals and the row count from the expression columns. The setters
    ''' raise PropertyChanged for each value. Other methods call this directly with Nothing
    ''' arguments, which it ignores.
    ''' </summary>
    Public Sub Row_Changed(ByVal sender As System.Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If _Popunjavam Then Exit Sub

        Try
            ' On an empty table SUM returns DBNull, the assignment throws, and the total falls
            ' back to 0; the other sums below work the same way.
            UkupnoNabava = _Tablica.Compute("SUM(NabVrijednost)", "NabVrijednost IS NOT NULL")
        Catch ex As Exception
            UkupnoNabava = 0
        End Try
        Try
            UkupnoProdaja = _Tablica.Compute("SUM(ProdVrijednost)", "ProdVrijednost IS NOT NULL")
        Catch ex As Exception
            UkupnoProdaja = 0
        End Try

        Try
            RazlikaNabava = _Tablica.Compute("SUM(NabRazlika)", "NabRazlika IS NOT NULL")
        Catch ex As Exception
            RazlikaNabava = 0
        End Try

        Try
            RazlikaProdaja = _Tablica.Compute("SUM(ProdRazlika)", "ProdRazlika IS NOT NULL")
        Catch ex As Exception
            RazlikaProdaja = 0
        End Try
        Try
            BrojArtikala = _Tablica.Rows.Count
        Catch ex As Exception
            BrojArtikala = 0
        End Try

    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given property name; every property setter here calls it.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub New()
        ' NoviBroj runs first, using the default _Datum. The table has to exist before
        ' InicijalizirajSkladiste fills it.
        NoviBroj()
        InicijalizirajTablice()
        InicijalizirajSkladiste()
    End Sub

    Public Sub New(id_stara As Integer)
        InicijalizirajTablice()
        ' UREDI_ID must be set before PopuniUredi, because its queries take the ID from it. Broj
        ' comes from the database, so NoviBroj is not called.
        UREDI_ID = id_stara
        PopuniUredi()
    End Sub

End Class
