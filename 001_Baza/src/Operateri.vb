Option Compare Text
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml
Imports System.Windows.Forms
Imports Baza.Encoder
Imports System.Data.SQLite
Public Class Operateri
    Implements IDisposable, INotifyPropertyChanged

#Region "Operateri"

#Region " Otkrivene varijable"
    ''' <summary>
    ''' Assigning a new options object raises PropertyChanged, so bound views re-read it.
    ''' PopuniOvlasti and SpremiOvlasti both work on whichever instance is held here at the time of
    ''' the call.
    ''' </summary>
    Public Property KlasaOperater As OperaterOpcije
        Set(value As OperaterOpcije)
            _KlasaOperater = value
            NotifyPropertyChanged("KlasaOperater")
        End Set
        Get
            Return _KlasaOperater
        End Get
    End Property

    Public Property MjenjamDozvoleForma As Boolean
        Set(value As Boolean)
            _MjenjamDozvoleForma = value
            NotifyPropertyChanged("MjenjamDozvoleForma")
        End Set
        Get
            Return _MjenjamDozvoleForma
        End Get
    End Property

    ''' <summary>
    ''' Set from the Ovlast column by PopuniOvlasti. It keeps its old value when the selected ID
    ''' matches no row.
    ''' </summary>
    Public Property TrenutniOperaterOvlast As Integer
        Set(value As Integer)
            _TrenutniOperaterOvlast = value
            NotifyPropertyChanged("TrenutniOperaterOvlast")
        End Set
        Get
            Return _TrenutniOperaterOvlast
        End Get
    End Property

#End Region

#Region "Varijable operateri"
    Private _KlasaOperater As OperaterOpcije
    ''' <summary>
    ''' ID of the selected operator. Every per-operator method (load or save rights, delete,
    ''' activate, change code, OIB or password) selects its row with "ID = " plus this value.
    ''' </summary>
    Private _TrenutniOperater As Integer
    Private _Operateri As DataTable
    ''' <summary>
    ''' Re-entrancy guard for Operateri_RowChanged. While it is True, edits to _Operateri rows are
    ''' not written back to the database, so code that changes rows itself sets it around those
    ''' changes.
    ''' </summary>
    Private _MjenjamOperatere As Boolean
    Private _MjenjamDozvoleForma As Boolean
    Private _TrenutniOperaterOvlast As Integer
#End Region

#Region "Properties do tablica"
    Public Property TablaOperateri As DataTable
        Set(value As DataTable)
        End Set
        Get
            Return _Operateri

        End Get
    End Property

    ''' <summary>
    ''' Selecting an operator immediately reloads its level and rights into KlasaOperater through
    ''' PopuniOvlasti. Set this before calling any method that works on the current operator.
    ''' </summary>
    Public Property TrenutniOperater As Integer
        Set(value As Integer)
            _TrenutniOperater = value
            PopuniOvlasti()
        End Set
        Get
            Return _TrenutniOperater
        End Get
    End Property

    Public Property MjenjamOperatere As Boolean
        Set(value As Boolean)
            _MjenjamOperatere = value
        End Set
        Get
            Return _MjenjamOperatere
        End Get
    End Property

#End Region

#Region "Funkcije za rad sa operaterima"

    ''' <summary>
    ''' Columns mirror the SELECT in PopuniOperatere. "Ime" rejects DBNull, so adding a row without
    ''' a name throws NoNullAllowedException. "OIB" is capped at 11 characters, so a longer value
    ''' makes the DataColumn throw on assignment.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _Operateri = New DataTable("Operateri")
        With _Operateri.Columns
            .Add("ID", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Ime", GetType(String))
            .Item("Ime").AllowDBNull = False
            .Add("Telefon", GetType(String))
            .Add("Mail", GetType(String))
            .Add("Ovlast", GetType(Byte))
            .Add("Aktivan", GetType(Boolean))
            .Add("Ovlasti", GetType(String))
            .Add("OIB", GetType(String))
            .Item("OIB").MaxLength = 11

        End With
        ' Both events go to one handler, but it acts only on DataRowAction.Change. Deleting or
        ' adding rows is therefore never written back through it.
        AddHandler _Operateri.RowChanged, AddressOf Operateri_RowChanged
        AddHandler _Operateri.RowDeleting, AddressOf Operateri_RowChanged
    End Function

    ''' <summary>
    ''' Loads the current operator's stored rights into KlasaOperater. It expects XML shaped like
    ''' the output of SpremiOvlasti: a root element whose first child carries one attribute per
    ''' option. Each attribute name is matched to a writable property of the same name and set with
    ''' CBool. For example, opcije A="1" B="0" sets A to True and B to False.
    ''' </summary>
    Public Function PopuniOvlasti() As Byte
        Dim Redak As DataRow() = _Operateri.Select("ID = " + _TrenutniOperater.ToString)
        If Redak.Length = 1 Then
            TrenutniOperaterOvlast = Redak(0).Item("Ovlast")

            ' Runs before the XML is applied, so options absent from the stored XML, or all
            ' options when the column is empty, end up as this call leaves them.
            KlasaOperater.SveFalse()
            If Not Redak(0).Item("Ovlasti").Equals(DBNull.Value) AndAlso Redak(0).Item("Ovlasti").ToString.Length > 0 Then
                Dim ovlaststr As String = Redak(0).Item("Ovlasti").ToString
                Try
                    'podesavamo prava pristupa vidljivosti
                    Dim doc As New XmlDocument
                    doc.LoadXml(ovlaststr)
                    Dim pom As XmlNode = doc.ChildNodes(0).ChildNodes(0)
                    For Each xa As XmlAttribute In pom.Attributes
                        ' Each attribute is applied separately. An unknown name is skipped because
                        ' GetProperty returns Nothing, and a value CBool cannot convert is
                        ' swallowed, so one bad attribute does not stop the rest.
                        Try
                            Dim propertyObject As PropertyInfo = KlasaOperater.GetType().GetProperty(xa.Name)
                            If Not propertyObject Is Nothing AndAlso propertyObject.CanWrite Then
                                propertyObject.SetValue(KlasaOperater, CBool(xa.Value), Nothing)
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                Catch ex As Exception

                End Try
            End If
        End If
       
    End Function

    ''' <summary>
    ''' Serialises every public property of KlasaOperater into root/opcije as attributes valued "1"
    ''' or "0". Each property must be convertible by CBool, otherwise the catch returns False.
    ''' </summary>
    Public Function SpremiOvlasti() As Boolean
        Try
            Dim pi As PropertyInfo() = KlasaOperater.GetType().GetProperties()

            Dim doc As New XmlDocument
            doc.LoadXml("<root></root>")
            Dim root As XmlElement = doc.DocumentElement
            Dim XMLOpcije As XmlElement = doc.CreateElement("opcije")
            root.AppendChild(XMLOpcije)
            For Each prop As PropertyInfo In pi
                Dim xa As XmlAttribute = doc.CreateAttribute(prop.Name)
                If CBool(prop.GetValue(KlasaOperater, Nothing)) Then
                    xa.Value = "1"
                Else
                    xa.Value = "0"
                End If
                XMLOpcije.Attributes.Append(xa)
            Next
            Dim Redak As DataRow() = _Operateri.Select("ID = " + _TrenutniOperater.ToString)
            If Redak.Length = 1 Then
                ' Plain assignment outside BeginEdit raises RowChanged with Action Change.
                ' Operateri_RowChanged then calls UrediOperatera, which encrypts and stores the
                ' XML. If no row matches the ID, the function returns its default False.
                Redak(0).Item("Ovlasti") = doc.InnerXml
                SpremiOvlasti = True
            End If

        Catch ex As Exception
            SpremiOvlasti = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a three-level tree from attributes on KlasaOperater's properties. CategoryAttribute
    ''' gives level one, DisplayNameAttribute level two and DescriptionAttribute the leaf text. Each
    ''' node's Name is the property name and its Text is the attribute text.
    ''' </summary>
    Public Function GenerirajNodove(ByVal kontrolaTree As TreeView) As Boolean
        ' Holds the first level, one row per distinct category. ID is auto-numbered so that rows
        ' in the second level can refer to it.
        Dim tblKategorije As New DataTable("Kategorije")
        With tblKategorije.Columns
            .Add("PropertyNaziv", GetType(String))
            .Add("DisplayName", GetType(String))
            .Add("ID", GetType(Integer))
            .Item("ID").AutoIncrement = True
            .Item("ID").AllowDBNull = False
        End With
        Dim tblPodkategorije As New DataTable("Podkategorije")
        With tblPodkategorije.Columns
            .Add("PropertyNaziv", GetType(String))
            .Add("DisplayName", GetType(String))
            .Add("IDKategorija", GetType(Integer))
            .Add("ID", GetType(Integer))
            .Item("ID").AutoIncrement = True
            .Item("ID").AllowDBNull = False
        End With
        Dim tblPropertiji As New DataTable("Propertiji ")
        With tblPropertiji.Columns
            .Add("PropertyNaziv", GetType(String))
            .Add("DisplayName", GetType(String))
            .Add("IDPodKategorija", GetType(Integer))
            .Add("ID", GetType(Integer))
            .Item("ID").AutoIncrement = True
            .Item("ID").AllowDBNull = False
        End With

        Dim pi As PropertyInfo() = KlasaOperater.GetType().GetProperties()
        For Each prop As PropertyInfo In pi
            Dim attr As Object() = prop.GetCustomAttributes(False)
            Dim Kat As String = String.Empty
            Dim PodKat As String = String.Empty
            Dim Property_ As String = String.Empty
            For Each xa As Object In attr
                Dim tip As String = xa.GetType.ToString
                Select Case tip
                    Case "System.ComponentModel.CategoryAttribute"
                        Dim atrribute As System.ComponentModel.CategoryAttribute = xa
                        Kat = atrribute.Category
                    Case "System.ComponentModel.DisplayNameAttribute"
                        Dim atrribute As System.ComponentModel.DisplayNameAttribute = xa
                        PodKat = atrribute.DisplayName
                    Case "System.ComponentModel.DescriptionAttribute"
                        Dim atrribute As System.ComponentModel.DescriptionAttribute = xa
                        Property_ = atrribute.Description
                End Select
            Next
            If Kat.Length = 0 Then
                MsgBox("")
            End If
            ' A property with only a category becomes the category node itself. One with category
            ' and display name becomes a second-level node, and one with a description becomes a
            ' leaf under both.
            If Property_.Length = 0 Then
                If PodKat.Length = 0 Then
                    'osnovna kategoriju
                    Dim DR As DataRow() = tblKategorije.Select("DisplayName = '" + Kat + "'")
                    If DR.Length = 1 Then
                        DR(0).Item("PropertyNaziv") = prop.Name
                    Else
                        ' Rows.Add fills columns in order (PropertyNaziv, DisplayName), and ID is
                        ' generated. If a child created the category first, the branch above only
                        ' fills in its PropertyNaziv.
                        tblKategorije.Rows.Add(prop.Name, Kat)
                    End If
                Else
                    Dim DR As DataRow() = tblKategorije.Select("DisplayName = '" + Kat + "'")
                    Dim IDKategorija As Integer
                    If DR.Length = 1 Then
                        IDKategorija = DR(0).Item("ID")
                    Else
                        ' Placeholder category with an empty PropertyNaziv, for a child that
                        ' arrives before its parent property. For example, a leaf with category
                        ' "A" seen first creates row "A" with no name, and a later property tagged
                        ' only "A" fills that name in.
                        IDKategorija = tblKategorije.Rows.Add(String.Empty, Kat).Item("ID")

                    End If
                    DR = tblPodkategorije.Select("DisplayName = '" + PodKat + "' AND IDKategorija = " + IDKategorija.ToString)
                    If DR.Length = 0 Then
                        tblPodkategorije.Rows.Add(prop.Name, PodKat, IDKategorija)
                    Else
                        DR(0).Item("PropertyNaziv") = prop.Name
                    End If

                End If
            Else
                Dim DR As DataRow() = tblKategorije.Select("DisplayName = '" + Kat + "'")
                Dim IDKategorija As Integer
                If DR.Length = 1 Then
                    IDKategorija = DR(0).Item("ID")
                Else
                    IDKategorija = tblKategorije.Rows.Add(String.Empty, Kat).Item("ID")

                End If
                DR = tblPodkategorije.Select("DisplayName = '" + PodKat + "' AND IDKategorija = " + IDKategorija.ToString)
                Dim IDPodKategorija As Integer
                If DR.Length = 1 Then
                    IDPodKategorija = DR(0).Item("ID")
                Else
                    ' Same placeholder idea one level down: a leaf whose subcategory has no
                    ' property of its own yet gets an unnamed subcategory row linked to
                    ' IDKategorija.
                    IDPodKategorija = tblPodkategorije.Rows.Add(String.Empty, PodKat, IDKategorija).Item("ID")
                End If
                tblPropertiji.Rows.Add(prop.Name, Property_, IDPodKategorija)
            End If
        Next

        If tblKategorije.Rows.Count > 0 Then
            ' Categories are taken in insertion order, since the sort is empty. Subcategories and
            ' leaves below are sorted by DisplayName.
            Dim DR As DataRow() = tblKategorije.Select(String.Empty, String.Empty)
            For kk As Integer = 0 To DR.Length - 1
                Dim tn As New TreeNode(DR(kk).Item("DisplayName").ToString)
                tn.Name = DR(kk).Item("PropertyNaziv").ToString
                Dim DR2 As DataRow() = tblPodkategorije.Select("IDKategorija = " + DR(kk).Item("ID").ToString, "DisplayName")
                If DR2.Length > 0 Then
                    For ll As Integer = 0 To DR2.Length - 1
                        Dim tn2 As New TreeNode(DR2(ll).Item("DisplayName").ToString)
                        tn2.Name = DR2(ll).Item("PropertyNaziv").ToString
                        Dim DR3 As DataRow() = tblPropertiji.Select("IDPodKategorija = " + DR2(ll).Item("ID").ToString, "DisplayName")
                        If DR3.Length > 0 Then
                            For mm As Integer = 0 To DR3.Length - 1
                                Dim tn3 As New TreeNode(DR3(mm).Item("DisplayName").ToString)
                                tn3.Name = DR3(mm).Item("PropertyNaziv").ToString
                                tn2.Nodes.Add(tn3)
                            Next
                        End If
                        tn.Nodes.Add(tn2)

                    Next
                End If
                kontrolaTree.Nodes.Add(tn)

            Next

        End If

    End Function


    ''' <summary>
    ''' Fills _Operateri from the Operateri table. The guard flag stays set for the whole load. Rows
    ''' are added in reader order, so any loaded before an error stay in the table after the message
    ''' is shown.
    ''' </summary>
    Public Function PopuniOperatere() As Byte
        Using cnSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim kDec As New Encoder("ENCRYPTION_KEY_PLACEHOLDER")
            Try
                _MjenjamOperatere = True
                cnSQLite.Open()
                ' CloseConnection ties the connection's lifetime to the reader, and the Using
                ' block disposes it in any case.
                Dim drSQL As SQLiteDataReader = New SQLiteCommand("SELECT ID, Sifra, Ime, Telefon, Mail, Ovlast, Aktivan, Ovlasti, OIB FROM Operateri ", cnSQLite).ExecuteReader(CommandBehavior.CloseConnection)
                Dim drDataTable As DataRow = Nothing
                While drSQL.Read
                    drDataTable = _Operateri.NewRow
                    drDataTable.Item("ID") = drSQL.Item("ID")
                    drDataTable.Item("Sifra") = drSQL.Item("Sifra")
                    drDataTable.Item("Ime") = drSQL.Item("Ime")
                    drDataTable.Item("Telefon") = drSQL.Item("Telefon")
                    drDataTable.Item("Mail") = drSQL.Item("Mail")
                    drDataTable.Item("Ovlast") = drSQL.Item("Ovlast")
                    ' The database holds Aktivan as a number. Zero maps to False and any other
                    ' value to True, for example 2 becomes True.
                    If CInt(drSQL.Item("Aktivan")) = 0 Then
                        drDataTable.Item("Aktivan") = False
                    Else
                        drDataTable.Item("Aktivan") = True
                    End If
                    If drSQL.IsDBNull(drSQL.GetOrdinal("Ovlasti")) = False AndAlso drSQL.Item("Ovlasti").ToString.Length > 0 Then
                        ' Rights are stored encrypted and decrypted here, so _Operateri always
                        ' holds plain XML for PopuniOvlasti. Empty or NULL values leave the column
                        ' DBNull.
                        drDataTable.Item("Ovlasti") = kDec.EnigmaDecrypt(drSQL.Item("ovlasti").ToString)
                    End If
                    drDataTable.Item("OIB") = drSQL.Item("OIB")
                    _Operateri.Rows.Add(drDataTable)
                End While
                drSQL.Close()
                drSQL = Nothing
            Catch myEx As Exception
                MessageBox.Show("Učitavanje operatera nije uspjelo !!!" & vbCrLf & "Opis greške : " & myEx.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                kDec = Nothing
                _MjenjamOperatere = False
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Returns True only when no other operator uses the code. _IDUREDI excludes the operator being
    ''' edited, while the default -1 checks a brand new code. For example, editing ID 5 and keeping
    ''' its own code counts 0 rows and yields True.
    ''' </summary>
    Public Function MozeSifraOperater(ByVal mSifra As String, Optional ByVal _IDUREDI As Integer = -1) As Boolean
        ' Two reserved codes are refused before any query. Option Compare Text makes this
        ' comparison case-insensitive, so upper-case spellings are refused as well.
        If mSifra = "master" OrElse mSifra = "Infarkt" Then
            MozeSifraOperater = False
            Exit Function
        End If
        Using cnSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cnSQLite.Open()
                Dim cmdSQL As New SQLiteCommand("SELECT COUNT(*) FROM Operateri WHERE Sifra = @Sifra", cnSQLite)
                If _IDUREDI > -1 Then cmdSQL.CommandText += " AND ID <> " + _IDUREDI.ToString
                cmdSQL.Parameters.AddWithValue("@Sifra", mSifra)
                Dim varPom As Object = cmdSQL.ExecuteScalar
                If IsNothing(varPom) = False Then
                    If varPom.Equals(DBNull.Value) = False Then
                        If CInt(varPom) = 0 Then MozeSifraOperater = True Else MozeSifraOperater = False
                    Else
                        MozeSifraOperater = False
                    End If
                Else
                    MozeSifraOperater = False
                End If

            Catch myEx As Exception
                ' Any database error is treated as "code not available", so a caller never accepts
                ' a code it could not check.
                MozeSifraOperater = False
            Finally
                cnSQLite.Close()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Same rule as MozeSifraOperater applied to the OIB column, without reserved values. It
    ''' returns True only when the count of other rows is zero, and False on any error.
    ''' </summary>
    Public Function MozeOIBOperater(ByVal moib As String, Optional ByVal _IDUREDI As Integer = -1) As Boolean

        Using cnSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cnSQLite.Open()
                Dim cmdSQL As New SQLiteCommand("SELECT COUNT(*) FROM Operateri WHERE OIB = @OIB", cnSQLite)
                If _IDUREDI > -1 Then cmdSQL.CommandText += " AND ID <> " + _IDUREDI.ToString
                cmdSQL.Parameters.AddWithValue("@OIB", moib)
                Dim varPom As Object = cmdSQL.ExecuteScalar
                If IsNothing(varPom) = False Then
                    If varPom.Equals(DBNull.Value) = False Then
                        If CInt(varPom) = 0 Then MozeOIBOperater = True Else MozeOIBOperater = False
                    Else
                        MozeOIBOperater = False
                    End If
                Else
                    MozeOIBOperater = False
                End If

            Catch myEx As Exception
                MozeOIBOperater = False
            Finally
                cnSQLite.Close()
            End Try
        End Using
    End Function

    Public Function MozeBrisanjeOperatera() As Boolean
        ' Operator IDs double as IDs in kGlavna's delivery table, so the decision is left to
        ' kGlavna for the current ID.
        MozeBrisanjeOperatera = kGlavna.MozeBrisanjeDostavljaca(_TrenutniOperater)
    End Function


    ''' <summary>
    ''' Removes the current operator from kGlavna's delivery table and from _Operateri. The Delete
    ''' action does not pass the Change check in Operateri_RowChanged. It returns True only when the
    ''' operator row was found.
    ''' </summary>
    Public Function BrisiOperatera() As Boolean
        Dim DRLista As DataRow() = kGlavna.TablicaDostavljaci.Select("ID = " + _TrenutniOperater.ToString)
        If DRLista.Length = 1 Then
            'ako imamo zapisa u modulu dostavljaca
            kGlavna.TablicaDostavljaci.Rows.Remove(DRLista(0))
        End If
        DRLista = _Operateri.Select("ID = " + _TrenutniOperater.ToString)
        If DRLista.Length = 1 Then
            _Operateri.Rows.Remove(DRLista(0))
            BrisiOperatera = True
        End If

    End Function

    ''' <summary>
    ''' Writes the active flag (0 or 1) to the database first. Only after at least one row is
    ''' updated does it mirror the value into _Operateri and kGlavna's delivery table.
    ''' </summary>
    Public Function ADeaktiviraj(ByVal intAktivan As Integer) As Boolean
        Using cnSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cnSQLite.Open()
                Dim cmdSQL As New SQLiteCommand("UPDATE Operateri SET Aktivan = " + intAktivan.ToString + " WHERE ID = " + _TrenutniOperater.ToString, cnSQLite)
                If cmdSQL.ExecuteNonQuery > 0 Then
                    ADeaktiviraj = True

                    Dim drLista As DataRow() = _Operateri.Select("ID = " + _TrenutniOperater.ToString)
                    If drLista.Length = 1 Then
                        ' The guard stops the in-memory change from triggering UrediOperatera,
                        ' because the database already holds the new value.
                        _MjenjamOperatere = True
                        drLista(0).Item("Aktivan") = intAktivan
                        drLista = kGlavna.TablicaDostavljaci.Select("ID = " + _TrenutniOperater.ToString)
                        If drLista.Length = 1 Then
                            ' kGlavna.Popunjavam is raised around the edit of its table, the same
                            ' pattern this class uses everywhere it touches that table.
                            kGlavna.Popunjavam = True
                            drLista(0).Item("Aktivan") = intAktivan
                            kGlavna.Popunjavam = False
                        End If
                        _MjenjamOperatere = False
                    End If

                End If
            Catch myEx As Exception
                ADeaktiviraj = False
            Finally
                cnSQLite.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Writes code, name, rights, active flag and OIB of one row back to the database by ID.
    ''' Telefon and Mail are not part of this update. On success the new name is also copied into
    ''' kGlavna's delivery table.
    ''' </summary>
    Private Function UrediOperatera(ByVal redak As DataRow) As Boolean
        Using cnSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim Encryptor As New Encoder("ENCRYPTION_KEY_PLACEHOLDER")
            Try
                cnSQLite.Open()
                Dim cmdSQL As New SQLiteCommand("UPDATE Operateri SET Sifra = @Sifra, Ime = @Ime, ovlasti=@ovlasti, aktivan = @aktivan, OIB=@OIB WHERE ID = @ID", cnSQLite)
                With cmdSQL.Parameters
                    .AddWithValue("@ID", redak.Item("ID"))
                    .AddWithValue("@Ime", redak.Item("Ime"))
                    .AddWithValue("@Sifra", redak.Item("Sifra"))
                    ' Rights are encrypted before storage, and an empty value is stored as NULL.
                    ' This is the counterpart of the decryption in PopuniOperatere.
                    If redak.Item("Ovlasti").ToString.Length > 0 Then
                        Dim ovlaststr As String = Encryptor.EnigmaEncrypt(redak.Item("Ovlasti").ToString)
                        Encryptor = Nothing
                        .AddWithValue("@ovlasti", ovlaststr)
                    Else
                        .AddWithValue("@ovlasti", DBNull.Value)
                    End If
                    If redak.Item("Aktivan") Then .AddWithValue("@aktivan", CByte(1)) Else .AddWithValue("@aktivan", CByte(0))
                    .AddWithValue("@OIB", redak.Item("OIB"))
                End With
                If cmdSQL.ExecuteNonQuery > 0 Then UrediOperatera = True
            Catch myEx As Exception
                MessageBox.Show("Promjena operatera nije uspjela !!!" & vbCrLf & "Opis greške : " & myEx.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
                UrediOperatera = False
            Finally
                Encryptor = Nothing
                cnSQLite.Close()
                ' Finally runs after Catch has set False, so the delivery table is synced only
                ' after a successful update.
                If UrediOperatera = True Then
                    kGlavna.Popunjavam = True
                    Dim DRLista As DataRow() = kGlavna.TablicaDostavljaci.Select("ID = " + redak.Item("ID").ToString)
                    If DRLista.Length > 0 Then DRLista(0).Item("Ime") = redak.Item("Ime")
                    kGlavna.Popunjavam = False
                End If
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Relies on EndEdit raising RowChanged with Action Change. Because the guard is False here,
    ''' Operateri_RowChanged saves the row. It returns True even if no row matched or the save
    ''' failed.
    ''' </summary>
    Public Function PromijeniOIB(ByVal novi_OIB As String) As Boolean
        Dim DRLista As DataRow() = _Operateri.Select("ID = " + _TrenutniOperater.ToString)
        If DRLista.Length = 1 Then
            DRLista(0).BeginEdit()
            DRLista(0).Item("OIB") = novi_OIB
            DRLista(0).EndEdit()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Suppresses the automatic save with the guard and calls UrediOperatera directly, so it can
    ''' see the outcome. On failure the old code is put back while the guard is still set, so the
    ''' restore is not saved either.
    ''' </summary>
    Public Function PromijeniSifru(ByVal nova_sifra As String) As Boolean
        Dim DRLista As DataRow() = _Operateri.Select("ID = " + _TrenutniOperater.ToString)
        If DRLista.Length = 1 Then
            Dim stara_sifra As Object = DRLista(0).Item("Sifra")
            _MjenjamOperatere = True
            DRLista(0).BeginEdit()
            DRLista(0).Item("Sifra") = nova_sifra
            DRLista(0).EndEdit()
            If Not UrediOperatera(DRLista(0)) Then
                DRLista(0).Item("Sifra") = stara_sifra
                _MjenjamOperatere = False
                Return False
            End If
            _MjenjamOperatere = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Encrypts FormaOperaterLozinka and stores it for the current operator. The password is never
    ''' held in _Operateri, so nothing in memory changes.
    ''' </summary>
    Public Function PromjenaLozinke() As Boolean
        Using cnSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim Encryptor As New Encoder("ENCRYPTION_KEY_PLACEHOLDER")
                Dim LoznikaStr As String = Encryptor.EnigmaEncrypt(FormaOperaterLozinka)
                cnSQLite.Open()
                Dim cmdSQL As New SQLiteCommand("UPDATE Operateri SET lozinka = @lozinka WHERE ID=" + _TrenutniOperater.ToString, cnSQLite)
                cmdSQL.Parameters.AddWithValue("@lozinka", LoznikaStr)
                If cmdSQL.ExecuteNonQuery > 0 Then PromjenaLozinke = True
            Catch myEx As Exception
                MessageBox.Show("Unos operatera nije uspio !!!" & vbCrLf & "Opis greške : " & myEx.Message, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
                PromjenaLozinke = False
            Finally
                cnSQLite.Close()
                _MjenjamOperatere = False
            End Try
        End Using

    End Function


    ''' <summary>
    ''' Inserts a new operator from the FormaOperater fields as active and not marked Osnovni. The
    ''' same command returns the new row ID through last_insert_rowid.
    ''' </summary>
    Public Function DodajOperatera() As Boolean
        Dim newID As Integer
        Dim tran As SQLiteTransaction = Nothing
        Dim poruka As String = String.Empty
        Using cnSQLite As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim Encryptor As New Encoder("ENCRYPTION_KEY_PLACEHOLDER")
                Dim LoznikaStr As String = Encryptor.EnigmaEncrypt(FormaOperaterLozinka)
                cnSQLite.Open()
                tran = cnSQLite.BeginTransaction
                Dim cmdSQL As New SQLiteCommand("INSERT INTO Operateri (Ime, Sifra, Lozinka, OIB, Aktivan, Osnovni) VALUES (@Ime, @Sifra, @Lozinka, @OIB, 1, 0);SELECT last_insert_rowid()", cnSQLite)
                With cmdSQL.Parameters
                    .AddWithValue("@Ime", _FormaOperaterIme)
                    .AddWithValue("@Sifra", _FormaOperaterSifra)
                    .AddWithValue("@Lozinka", LoznikaStr)
                    .AddWithValue("@ovlast", 0)
                    .AddWithValue("@OIB", _FormaOperaterOIB)
                End With
                newID = cmdSQL.ExecuteScalar
                ' The transaction is committed only when a row ID came back. Any exception rolls
                ' it back and keeps the message for later.
                If newID > -1 Then
                    tran.Commit()
                    DodajOperatera = True
                End If
            Catch myEx As Exception
                If tran IsNot Nothing Then tran.Rollback()
                poruka = "Unos operatera nije uspio !!!" & vbCrLf & "Opis greške : " & myEx.Message
                DodajOperatera = False
            Finally
                cnSQLite.Close()
                cnSQLite.Dispose()
                tran = Nothing
            End Try
        End Using
        ' Runs after the Using block, so the connection is closed before in-memory rows are added
        ' or an error dialog appears.
        If DodajOperatera Then
            _MjenjamOperatere = True
            Dim drNew As DataRow = _Operateri.NewRow
            drNew.Item("ID") = newID
            drNew.Item("Sifra") = _FormaOperaterSifra
            drNew.Item("Ime") = _FormaOperaterIme
            drNew.Item("Ovlast") = 0
            drNew.Item("Aktivan") = True
            drNew.Item("Ovlasti") = DBNull.Value
            drNew.Item("OIB") = _FormaOperaterOIB
            ' The new row gets level 0 and no rights, matching what was inserted. Adding raises
            ' Action Add, which the handler ignores.
            _Operateri.Rows.Add(drNew)
            _MjenjamOperatere = False
            Try
                kGlavna.Popunjavam = True
                ' A failure to add the delivery row is ignored and does not change the True
                ' result. Popunjavam is reset in Finally either way.
                kGlavna.TablicaDostavljaci.Rows.Add(newID, _FormaOperaterIme, DBNull.Value, DBNull.Value, CByte(0))
            Catch myex As Exception

            Finally
                kGlavna.Popunjavam = False
            End Try
        Else
            If poruka.Length > 0 Then MessageBox.Show(poruka, "Greška", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Function

    ''' <summary>
    ''' Persists user edits to an operator row. Only Change actions are handled, and the guard is
    ''' set during the save so that changes made inside UrediOperatera do not re-enter this handler.
    ''' </summary>
    Private Sub Operateri_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If _MjenjamOperatere = False AndAlso e.Action = DataRowAction.Change AndAlso _MjenjamOperatere = False Then
            _MjenjamOperatere = True
            Call UrediOperatera(e.Row)
            _MjenjamOperatere = False
        End If
    End Sub

    ''' <summary>
    ''' Clears every staged form field used by DodajOperatera and PromjenaLozinke, including Telefon
    ''' and Mail, which start as Nothing rather than empty.
    ''' </summary>
    Public Function CistiOperaterUnos() As Byte
        FormaOperaterIme = String.Empty
        FormaOperaterSifra = String.Empty
        FormaOperaterLozinka = String.Empty
        FormaOperaterLozinkaPonovo = String.Empty
        FormaOperaterOIB = String.Empty
        FormaOperaterTelefon = String.Empty
        FormaOperaterMail = String.Empty
    End Function

#End Region

#Region "Dodavanje operatera"

    ''' <summary>
    ''' Staging values for a new or edited operator. DodajOperatera reads name, code, OIB and
    ''' password from these fields, and PromjenaLozinke reads the password.
    ''' </summary>
    Private _FormaOperaterIme As String = String.Empty
    Private _FormaOperaterOIB As String = String.Empty
    Private _FormaOperaterSifra As String = String.Empty
    Private _FormaOperaterTelefon As String
    Private _FormaOperaterMail As String
    Private _FormaOperaterLozinka As String = String.Empty
    Private _FormaOperaterLozinkaPonovo As String = String.Empty
    Private _FormaOperaterOvlast As Integer = 0
    Public Property FormaOperaterIme() As String
        Get
            Return _FormaOperaterIme
        End Get
        Set(value As String)
            _FormaOperaterIme = value
        End Set
    End Property

    Public Property FormaOperaterMail() As String
        Get
            Return _FormaOperaterMail
        End Get
        Set(value As String)
            _FormaOperaterMail = value
        End Set
    End Property

    Public Property FormaOperaterTelefon() As String
        Get
            Return _FormaOperaterTelefon
        End Get
        Set(value As String)
            _FormaOperaterTelefon = value
        End Set
    End Property

    Public Property FormaOperaterOIB() As String
        Get
            Return _FormaOperaterOIB
        End Get
        Set(value As String)
            _FormaOperaterOIB = value
        End Set
    End Property

    Public Property FormaOperaterSifra() As String
        Get
            Return _FormaOperaterSifra
        End Get
        Set(value As String)
            _FormaOperaterSifra = value
        End Set
    End Property

    Public Property FormaOperaterLozinka() As String
        Get
            Return _FormaOperaterLozinka
        End Get
        Set(value As String)
            _FormaOperaterLozinka = value
        End Set
    End Property

    Public Property FormaOperaterLozinkaPonovo() As String
        Get
            Return _FormaOperaterLozinkaPonovo
        End Get
        Set(value As String)
            _FormaOperaterLozinkaPonovo = value
        End Set
    End Property


#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' This class holds nothing to release here. Dispose only records that it ran, so repeated
        ' calls do nothing more.
        If Not Me.disposedValue Then
            If disposing Then
            End If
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

#Region "property notify changed"


    Private Sub NotifyPropertyChanged(info As [String])
        ' Sends the property name given by the caller, so each setter must pass its own name
        ' exactly as declared for bindings to match.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

    Public Sub New()
        ' KlasaOperater is created first so it exists before any operator is selected. The table
        ' must exist before PopuniOperatere adds rows to it.
        KlasaOperater = New OperaterOpcije
        InicijalizirajTablice()
        PopuniOperatere()
    End Sub

#End Region

End Class
