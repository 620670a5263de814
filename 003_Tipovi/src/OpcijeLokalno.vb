Imports System.IO
Imports System.Xml

''' <summary>
''' The local settings of this machine: where the databases and the local data lie, which company
''' and which operator are current. The values come from a plain XML settings file
''' (OpcijeLokalno.xml), one element per value; a relative folder is taken from the file's own
''' folder, so a run can point the program at a data folder of its own.
''' </summary>
Public Class OpcijeLokalno

    Public Const DatotekaPostavki As String = "OpcijeLokalno.xml"

    ''' <summary>The settings file the values were read from.</summary>
    Public ReadOnly Property SettingsFile As String
    ''' <summary>The folder that holds Baza.db (company 0), the companies' subfolders, Log.db and Jezici.db.</summary>
    Public Property DatabaseDirectory As String
    ''' <summary>The folder of the program's local files (templates such as Cargo\OtpremnicaTemplate.xls).</summary>
    Public Property LocalDataFolder As String
    Public Property IDTvrtke As Integer
    Public Property IDOperater As Integer
    ''' <summary>1 prints the page number on PDF documents.</summary>
    Public Property DokumentiPDFIspisBrojStranice As Integer

    ''' <summary>Reads OpcijeLokalno.xml from the program's folder.</summary>
    Public Sub New()
        Me.New(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DatotekaPostavki))
    End Sub

    ''' <summary>
    ''' Reads the given settings file. A missing file gives the defaults: the databases and the
    ''' local data in the file's folder, company 0, operator 0. A file that is not valid XML throws.
    ''' </summary>
    Public Sub New(ByVal settingsFile As String)
        Me.SettingsFile = Path.GetFullPath(settingsFile)
        Dim folder As String = Path.GetDirectoryName(Me.SettingsFile)
        DatabaseDirectory = folder
        LocalDataFolder = folder
        If File.Exists(Me.SettingsFile) Then
            Dim xmlDok As New XmlDocument
            xmlDok.Load(Me.SettingsFile)
            Dim root As XmlElement = xmlDok.DocumentElement
            DatabaseDirectory = Path.GetFullPath(Path.Combine(folder, Vrijednost(root, "DatabaseDirectory", ".")))
            LocalDataFolder = Path.GetFullPath(Path.Combine(folder, Vrijednost(root, "LocalDataFolder", ".")))
            IDTvrtke = CInt(Vrijednost(root, "IDTvrtke", "0"))
            IDOperater = CInt(Vrijednost(root, "IDOperater", "0"))
            DokumentiPDFIspisBrojStranice = CInt(Vrijednost(root, "DokumentiPDFIspisBrojStranice", "0"))
        End If
        bOpcijeLokalno = Me
    End Sub

    Private Shared Function Vrijednost(ByVal root As XmlElement, ByVal naziv As String, ByVal zadano As String) As String
        Dim node As XmlNode = root.SelectSingleNode(naziv)
        If node Is Nothing OrElse node.InnerText.Trim.Length = 0 Then Return zadano
        Return node.InnerText.Trim
    End Function

    ''' <summary>
    ''' The current company's folder: DatabaseDirectory for company 0, else its subfolder named by
    ''' the company's ID (as EuroPrebacivanje builds the companies' databases).
    ''' </summary>
    Public ReadOnly Property DatabaseTvrtkaDirectory As String
        Get
            If IDTvrtke = 0 Then Return DatabaseDirectory
            Return Path.Combine(DatabaseDirectory, IDTvrtke.ToString)
        End Get
    End Property

    Private Shared Function SQLiteConnectionString(ByVal datoteka As String) As String
        Return ("Data Source=" & datoteka & ";Version=3;New=False;Compress=True;FailIfMissing=True;").Replace("\", "/")
    End Function

    ''' <summary>The current company's database, DatabaseTvrtkaDirectory/Baza.db.</summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Return SQLiteConnectionString(DatabaseTvrtkaDirectory & "/Baza.db")
        End Get
    End Property

    ''' <summary>
    ''' The change log database (table Povijest, rows per IDTvrtka), DatabaseDirectory/Log.db. LogK
    ''' makes its table on first open, so this one is created when missing.
    ''' </summary>
    Public ReadOnly Property ConnectionStringLog As String
        Get
            Return ("Data Source=" & DatabaseDirectory & "/Log.db;Version=3;").Replace("\", "/")
        End Get
    End Property

    ''' <summary>The languages database (table Opcije per IDTvrtka), DatabaseDirectory/Jezici.db.</summary>
    Public ReadOnly Property ConnectionStringJezici As String
        Get
            Return SQLiteConnectionString(DatabaseDirectory & "/Jezici.db")
        End Get
    End Property

    ''' <summary>
    ''' The full path of a logo or stamp picture named in a template: a rooted path stays, a
    ''' relative one is taken from the current company's folder. Empty stays empty.
    ''' </summary>
    Public Function DajLogoPath(ByVal putanja As String) As String
        If String.IsNullOrEmpty(putanja) Then Return String.Empty
        If Path.IsPathRooted(putanja) Then Return putanja
        Return Path.Combine(DatabaseTvrtkaDirectory, putanja)
    End Function

End Class
