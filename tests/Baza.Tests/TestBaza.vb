Imports System.IO
Imports Serilog

' The program's globals are shared by the whole process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh data folder with the program's database and the languages database made by UpdateBaze's
''' installer, and the globals the program's start sets: bLogger, bOpcijeLokalno, bOpcijeTvrtka,
''' bOpcijeOperater, bTrenutniJezik, bPredlosci. UcitajGlavnu adds bLog and kGlavna with its tables.
''' Dispose clears the globals and deletes the folder.
''' </summary>
Public Class TestBaza
    Implements IDisposable

    Public ReadOnly Property Folder As String
    Public ReadOnly Property Opcije As Tipovi.OpcijeLokalno

    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "BazaTest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        bLogger = New LoggerConfiguration().WriteTo.File(Path.Combine(Folder, "log.txt")).CreateLogger()
        Opcije = New Tipovi.OpcijeLokalno(Path.Combine(Folder, Tipovi.OpcijeLokalno.DatotekaPostavki))
        bOpcijeLokalno = Opcije
        Dim installer As New UpdateBaze.DatabaseSchemaInstaller
        Dim greska As String = installer.InstalirajBazu(Opcije.ConnectionString)
        If greska.Length > 0 Then Throw New Exception(greska)
        greska = installer.InstalirajBazuJezici(Opcije.ConnectionStringJezici)
        If greska.Length > 0 Then Throw New Exception(greska)
        bOpcijeTvrtka = New Tipovi.OpcijeTvrtka
        bOpcijeOperater = New Tipovi.OpcijeOperater
        bTrenutniJezik = New Jezici.TrenutniJezik
        bPredlosci = New Jezici.Predlosci
    End Sub

    ''' <summary>Makes the log (bLog) and kGlavna with its tables loaded, as the start does.</summary>
    Public Function UcitajGlavnu() As Glavna
        If bLog Is Nothing Then bLog = New LogK(Opcije)
        Return New Glavna
    End Function

    ''' <summary>Runs SQL on the program's database; parameters are named @p0, @p1, ...</summary>
    Public Function Izvrsi(sql As String, ParamArray parametri() As Object) As Object
        Using cn As New SQLite.SQLiteConnection(Opcije.ConnectionString)
            cn.Open()
            Using cmd As New SQLite.SQLiteCommand(sql, cn)
                For i = 0 To parametri.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i.ToString, parametri(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The errors the program logged (bLogger's file) so far, one a line.</summary>
    Public Function ZapisaneGreske() As String
        Using citac As New FileStream(Path.Combine(Folder, "log.txt"), FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
            Using tekst As New StreamReader(citac)
                Return String.Join(vbLf, tekst.ReadToEnd.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains("[ERR]")))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs radnja and returns the texts of the message boxes it showed, each closed as a click
    ''' would close it (a message box waits for a click under Xvfb). A timer of this thread reads
    ''' them inside the message box's own loop; Mono's message box keeps its text in msgbox_text.
    ''' </summary>
    Public Shared Function Poruke(radnja As Action) As List(Of String)
        Dim tekstovi As New List(Of String)
        Using sat As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler sat.Tick, Sub()
                                     For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(x) x.GetType.Name = "MessageBoxForm").ToList
                                         tekstovi.Add(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f).ToString)
                                         f.Close()
                                     Next
                                 End Sub
            sat.Start()
            radnja()
        End Using
        Return tekstovi
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If kGlavna IsNot Nothing Then kGlavna.Dispose()
        kGlavna = Nothing
        bLog = Nothing
        bTrenutniOperater = Nothing
        bZabiljeske = Nothing
        bPlaner = Nothing
        bTecaj = Nothing
        CType(bLogger, IDisposable).Dispose()
        bLogger = Nothing
        SQLite.SQLiteConnection.ClearAllPools()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
