Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' In the "Globals" collection, so it runs one at a time with the other settings tests.
''' </summary>
<Collection("Globals")>
Public Class OpcijeTvrtkaTests
    Inherits TestFolder

    ''' <summary>
    ''' Sample values that Provjeri expects after a round trip.
    ''' </summary>
    Private Function Popuni() As OpcijeTvrtka
        Dim t As New OpcijeTvrtka
        t.OIB = "12345678903"
        t.IBAN = "HR1210010051863000160"
        t.DnevniPolog = 150.25D
        t.FiskalizacijaPocetakNumeracijaOdJedan = True
        t.FiskalizacijaPocetakNumeracijaDatum = New Date(2024, 1, 1)
        t.eRacuniPass = "tajna lozinka"
        Return t
    End Function

    Private Sub Provjeri(ByVal t As OpcijeTvrtka)
        Assert.Equal("12345678903", t.OIB)
        Assert.Equal("HR1210010051863000160", t.IBAN)
        Assert.Equal(150.25D, t.DnevniPolog)
        Assert.True(t.FiskalizacijaPocetakNumeracijaOdJedan)
        Assert.Equal(New Date(2024, 1, 1), t.FiskalizacijaPocetakNumeracijaDatum)
        Assert.Equal("tajna lozinka", t.eRacuniPass)
    End Sub

    <Fact>
    Public Sub SavedToTheLanguagesDatabaseAndReadBack()
        ' OpcijeTvrtka is not handed these settings; the test relies on it reaching company 0's
        ' languages database by itself.
        Dim lokalno As OpcijeLokalno = NapraviOpcijeLokalno(0)
        Assert.Equal(String.Empty, New DatabaseSchemaInstaller().InstalirajBazuJezici(lokalno.ConnectionStringJezici))

        Dim t As OpcijeTvrtka = Popuni()
        Assert.True(t.SpremiSettings())
        t.OIB = "98765432106"
        ' The second save changes the OIB of the same company; the count check below expects one
        ' row, not two.
        Assert.True(t.SpremiSettings())

        Dim t2 As New OpcijeTvrtka
        Assert.True(t2.UcitajOpcije())
        ' The read returns the second save's OIB; it is then set back to the first value so
        ' Provjeri can check all the other values.
        Assert.Equal("98765432106", t2.OIB)
        t2.OIB = "12345678903"
        Provjeri(t2)

        ' One row per company; the password is stored encrypted.
        Using conn As New SQLiteConnection(lokalno.ConnectionStringJezici)
            conn.Open()
            ' Opcije is expected to hold a single row, so MAX returns that row's text.
            Using cmd As New SQLiteCommand("SELECT COUNT(*), MAX(OpcijeString) FROM Opcije", conn)
                Using r As SQLiteDataReader = cmd.ExecuteReader
                    Assert.True(r.Read)
                    Assert.Equal(1L, r.GetInt64(0))
                    Assert.DoesNotContain("tajna lozinka", r.GetString(1))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnotherCompanyOrAMissingDatabaseReadsNothing()
        Dim lokalno As OpcijeLokalno = NapraviOpcijeLokalno(0)
        Dim t As New OpcijeTvrtka
        ' No languages database yet: saving and reading fail without an exception.
        Assert.False(t.SpremiSettings())
        ' Both calls return False when the languages database does not exist.
        Assert.False(t.UcitajOpcije())

        Call New DatabaseSchemaInstaller().InstalirajBazuJezici(lokalno.ConnectionStringJezici)
        Assert.True(Popuni().SpremiSettings())
        ' The settings were saved for company 0; switching to company 2 leaves nothing to read,
        ' and the OIB stays empty.
        lokalno.IDTvrtke = 2
        Dim t2 As New OpcijeTvrtka
        Assert.False(t2.UcitajOpcije())
        Assert.Equal(String.Empty, t2.OIB)
    End Sub

    <Fact>
    Public Sub SavedToAnXmlFileAndReadBack()
        NapraviOpcijeLokalno(0)
        Dim file As String = Path.Combine(folder, "tvrtka.xml")
        ' The file form takes a path and needs no languages database.
        Assert.True(Popuni().SpremiSettings(file))

        Dim t2 As New OpcijeTvrtka
        Assert.True(t2.UcitajOpcijeFile(file))
        Provjeri(t2)
    End Sub
End Class
