Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Shares the "Globals" collection defined beside TestFolder, so it never runs in parallel with the
''' other settings tests.
''' </summary>
<Collection("Globals")>
Public Class OpcijeLokalnoTests
    Inherits TestFolder

    <Fact>
    Public Sub TheSettingsFileNamesTheDataFolderTheProgramsDatabaseIsMadeIn()
        ' The settings file names the data folder "Podaci" and company 3, so the database is
        ' expected at Podaci\3\Baza.db under the test folder.
        Dim lokalno As OpcijeLokalno = NapraviOpcijeLokalno(3)

        ' An empty string from InstalirajBazu means it succeeded.
        Assert.Equal(String.Empty, New DatabaseSchemaInstaller().InstalirajBazu(lokalno.ConnectionString))

        Assert.True(IO.File.Exists(Path.Combine(folder, "Podaci", "3", "Baza.db")))
        Using conn As New SQLiteConnection(lokalno.ConnectionString)
            conn.Open()
            Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM Partneri", conn)
                ' The new database has a Partneri table with no rows in it.
                Assert.Equal(0L, CLng(cmd.ExecuteScalar))
            End Using
        End Using
    End Sub
End Class
