Imports System.IO

''' <summary>
''' A data folder of the test's own with its settings file, as a run of the program names one.
''' Tipovi keeps its current settings objects in globals, so the tests run one at a time.
''' </summary>
Public MustInherit Class TestFolder
    Implements IDisposable

    Protected ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "TipoviTests_" & Guid.NewGuid.ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Protected Function NapraviOpcijeLokalno(ByVal idTvrtke As Integer) As OpcijeLokalno
        Dim file As String = Path.Combine(folder, "OpcijeLokalno.xml")
        IO.File.WriteAllText(file, "<OpcijeLokalno><DatabaseDirectory>Podaci</DatabaseDirectory><IDTvrtke>" & idTvrtke & "</IDTvrtke></OpcijeLokalno>")
        Return New OpcijeLokalno(file)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        System.Data.SQLite.SQLiteConnection.ClearAllPools()
        Try : Directory.Delete(folder, True) : Catch : End Try
    End Sub
End Class

<CollectionDefinition("Globals", DisableParallelization:=True)>
Public Class GlobalsCollection
End Class
