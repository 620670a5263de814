Option Compare Text
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Tipovi.OpcijeLokalno

''' <summary>
''' Holds the logged-in operator: identity, rank (_OperaterOvlast, where 0 means full rights) and
''' the options object KlasaOperater. These are loaded from the Operateri table of the SQLite
''' database named by bOpcijeLokalno. Setting IDOperater triggers the load. Option Compare Text
''' makes each string = in this class case-insensitive, including the old-password check.
''' </summary>
Public Class TrenutniOperater
    Implements INotifyPropertyChanged

    Private _KlasaOperater As OperaterOpcije
    Public Property KlasaOperater As OperaterOpcije
        Get
            Return _KlasaOperater
        End Get
        Set(value As OperaterOpcije)
            _KlasaOperater = value
            NotifyPropertyChanged("KlasaOperater")
        End Set
    End Property

    Private _IDSmjena As Integer
    Public Property IDSmjena As Integer
        Get
            Return _IDSmjena
        End Get
        Set(value As Integer)
            _IDSmjena = value
            NotifyPropertyChanged("IDSmjena")
        End Set
    End Property

    Private _AdministratorskaKontrola As Boolean

    ''' <summary>
    ''' True for rank 0, or while AdministratorskaKontrola is on, whatever the rank.
    ''' </summary>
    Public ReadOnly Property JeAdministrator As Boolean
        Get
            Return (_OperaterOvlast = 0) OrElse _AdministratorskaKontrola
        End Get
    End Property

    Public Property AdministratorskaKontrola As Boolean
        Get
            Return _AdministratorskaKontrola
        End Get
        Set(value As Boolean)
            _AdministratorskaKontrola = value
            NotifyPropertyChanged("AdministratorskaKontrola")
            ' Switching the flag calls SveTrue or SveFalse on KlasaOperater, replacing whatever
            ' PopuniOvlast applied. KlasaOperater must already exist, which the constructor
            ' ensures.
            If _AdministratorskaKontrola Then
                KlasaOperater.SveTrue()
            Else
                KlasaOperater.SveFalse()
            End If

        End Set
    End Property


    ''' <summary>
    ''' -1 is the ID before any operator is set. The IDOperater setter treats -2 and -3 specially.
    ''' </summary>
    Private _IDOperater As Integer = -1
    Private _OperaterOvlast As Byte
    Private _OperaterIme As String = String.Empty
    Private _OperaterOIB As String = String.Empty

    ''' <summary>
    ''' Updates the OIB for the current _IDOperater. The field is updated only when a row changed,
    ''' and it is set directly, so no OperaterOIB change is raised. With no matching row, or after
    ''' an error shown in a message box, the function ends without Return and yields False.
    ''' </summary>
    Public Function PromijeniOIB(novi_OIB As String) As Boolean
        Using Konekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Konekcija.Open()
                Dim Komanda As New SQLite.SQLiteCommand("UPDATE Operateri SET OIB = @OIB WHERE ID = @ID", Konekcija)
                Komanda.Parameters.AddWithValue("@OIB", novi_OIB)
                Komanda.Parameters.AddWithValue("@ID", _IDOperater)
                If Komanda.ExecuteNonQuery > 0 Then
                    _OperaterOIB = novi_OIB
                    Return True
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Konekcija.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reads rank, ovlasti, name and OIB for IDOperater, then sets up KlasaOperater. Rank 0 calls
    ''' SveTrue. A stored ovlasti string is decrypted and applied. Otherwise the rank goes to
    ''' PodesiOvlastiDefault. Rank starts at 1, so a missing row or failed query leaves a non-zero
    ''' rank.
    ''' </summary>
    Private Function PopuniOvlast() As Byte
        Dim loz As String = String.Empty
        Dim ImaOvlasti As Boolean
        _OperaterOvlast = 1
        Using Konekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Konekcija.Open()
                Dim Komanda As New SQLite.SQLiteCommand("SELECT ovlast, ovlasti, ime, OIB FROM Operateri WHERE ID = @ID", Konekcija)
                Komanda.Parameters.AddWithValue("@ID", IDOperater)
                Dim Citac As SQLite.SQLiteDataReader = Komanda.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                If Citac.Read Then
                    _OperaterOvlast = Citac.GetByte(0)
                    If Not Citac.IsDBNull(1) Then
                        loz = Citac.GetString(1)
                        ImaOvlasti = True
                    End If
                    If Not Citac.IsDBNull(2) Then
                        OperaterIme = Citac.GetString(2)
                    End If
                    If Not Citac.IsDBNull(3) Then
                        OperaterOIB = Citac.GetString(3)
                    End If
                End If
                Citac.Close()
                Konekcija.Close()
            Catch ex As Exception
                MessageBox.Show("Došlo je do greške kod učitavanja ovlasti !!!" & vbNewLine & "Opis greške : " & ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Konekcija.Dispose()
            End Try
        End Using
        ' SveFalse runs before every branch below, including after a failed query.
        KlasaOperater.SveFalse()
        If _OperaterOvlast <> 0 Then
            If ImaOvlasti Then
                Dim Dekoder As Encoder = New Encoder("ENCRYPTION_KEY_PLACEHOLDER")
                Dim ovl As String = Dekoder.EnigmaDecrypt(loz)

                Dim docOvlasti As New Xml.XmlDocument
                docOvlasti.LoadXml(ovl)
                ' The decrypted text must be XML whose first node's first child carries the flags
                ' as attributes. For example, an attribute X="True" on that element sets
                ' KlasaOperater.X to True.
                Dim NodeOvlasti As Xml.XmlNode = docOvlasti.ChildNodes(0).ChildNodes(0)

                ' Each attribute is matched by name to a writable KlasaOperater property and
                ' converted with CType to Boolean. Attributes without a match are ignored, and
                ' IDOperater is never set. A value that fails to convert is skipped by the empty
                ' Catch and the loop goes on.
                For Each attr As Xml.XmlAttribute In NodeOvlasti.Attributes
                    Dim prop As Reflection.PropertyInfo
                    Try
                        prop = KlasaOperater.GetType().GetProperty(attr.Name)
                        If prop IsNot Nothing AndAlso prop.CanWrite Then
                            If Not prop.Name = "IDOperater" Then
                                prop.SetValue(KlasaOperater, CType(attr.Value, Boolean), Nothing)
                            End If

                        End If
                    Catch ex As Exception
                    End Try
                Next
            Else
                KlasaOperater.PodesiOvlastiDefault(_OperaterOvlast)
            End If
        Else
            KlasaOperater.SveTrue()
        End If


    End Function

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
      Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region "BAZ skeleton"
    ''' <summary>
    ''' Returns 1 on success, -1 when the decrypted stored password differs from StaraLozinka, and
    ''' -2 on an exception. It returns 0 (the Integer default) when the UPDATE changes no row. If no
    ''' row has this ID, ExecuteScalar gives Nothing and ToString throws; the outer Catch turns this
    ''' into -2 without a message.
    ''' </summary>
    Public Function PromijenaLozinke(StaraLozinka As String, NovaLozinka As String) As Integer

        Using Konekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim Dekoder As Encoder = New Encoder("ENCRYPTION_KEY_PLACEHOLDER")
                Dim loz As String = Dekoder.EnigmaEncrypt(NovaLozinka)
                Konekcija.Open()
                Dim Komanda As New SQLite.SQLiteCommand("SELECT lozinka FROM Operateri WHERE ID = @ID", Konekcija)
                Komanda.Parameters.AddWithValue("@ID", _IDOperater)
                Dim LozinkaUSustavu As String = Komanda.ExecuteScalar.ToString
                LozinkaUSustavu = Dekoder.EnigmaDecrypt(LozinkaUSustavu)
                If LozinkaUSustavu = StaraLozinka Then
                    ' The command is reused: @ID stays attached and @lozinka is added, so the
                    ' UPDATE hits the row just checked.
                    Komanda.CommandText = "UPDATE Operateri SET lozinka = @lozinka WHERE ID = @ID"
                    Komanda.Parameters.Add(New SQLite.SQLiteParameter("@lozinka", loz))
                    Try
                        If Komanda.ExecuteNonQuery > 0 Then
                            Return 1 'uspjeh
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Promjena lozinke nije uspjela !!!" & vbNewLine & "Opis greške : " & ex.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return -2 'greška!
                    Finally
                        Konekcija.Close()
                    End Try
                Else
                    Return -1 'kriva stara šifra!
                End If
            Catch ex As Exception
                Return -2 'greška!
            End Try

        End Using
    End Function
#End Region

#Region "New"
    Dim mLicenca As Integer

    ''' <summary>
    ''' Stores the options that every database method here takes its connection string from. It
    ''' creates KlasaOperater before IDOperater or AdministratorskaKontrola can be set, since their
    ''' setters call into it. Then it assigns this instance to bTrenutniOperater.
    ''' </summary>
    Public Sub New(_VRSTA_LICENCE As Integer, inOpcijeLokalno As Tipovi.OpcijeLokalno)
        bOpcijeLokalno = inOpcijeLokalno
        mLicenca = _VRSTA_LICENCE
        KlasaOperater = New OperaterOpcije
        bTrenutniOperater = Me
    End Sub

#End Region

#Region "Property ID,OIB..."
    Public Property OperaterIme As String
        Get
            Return _OperaterIme
        End Get
        Set(value As String)
            _OperaterIme = value
            NotifyPropertyChanged("OperaterIme")
        End Set
    End Property

    Public Property OperaterOIB As String
        Get
            Return _OperaterOIB
        End Get
        Set(value As String)
            _OperaterOIB = value
            NotifyPropertyChanged("OperaterOIB")
        End Set
    End Property

    Public ReadOnly Property OperaterOvlast As Byte
        Get
            Return _OperaterOvlast
        End Get
    End Property




    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            ' The ID is stored first because PopuniOvlast reads it back through IDOperater. IDs -3
            ' and -2 skip the database and get a fixed name, SveTrue, rank 0 and an IDSmjena equal
            ' to the ID. These fields are written directly, and this setter raises no change
            ' events.
            _IDOperater = value
            If _IDOperater = -3 Then
                _OperaterIme = "Infarkt"
                KlasaOperater.SveTrue()
                _OperaterOvlast = 0
                _IDSmjena = -3
            ElseIf _IDOperater = -2 Then
                _OperaterIme = "master"
                KlasaOperater.SveTrue()
                _OperaterOvlast = 0
                _IDSmjena = -2
            Else
                PopuniOvlast()
            End If

        End Set
    End Property

#End Region


End Class
