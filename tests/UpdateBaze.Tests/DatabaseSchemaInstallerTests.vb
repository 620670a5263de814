Imports System.Data.SQLite
Imports System.IO

Public Class DatabaseSchemaInstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, because xUnit builds a new instance of
    ''' the class for every test, so no test sees another's database files.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "UpdateBazeTests_" & Guid.NewGuid.ToString("N"))

    ' The program's own connection string form (OpcijeLokalno / EuroPrebacivanje): FailIfMissing=True.
    Private Function ConnString(ByVal file As String) As String
        ' With FailIfMissing=True, opening a missing file throws instead of creating it, so the
        ' installer has to create the database file itself, and in the first test also its missing
        ' subfolder.
        Return "Data Source=" & file & ";Version=3;New=False;Compress=True;FailIfMissing=True;"
    End Function

    ''' <summary>
    ''' Opens a fresh connection for each query and returns the first column of the first row. When
    ''' there is no row it returns Nothing, which the last test relies on to show that a table
    ''' exists but is empty.
    ''' </summary>
    Private Function Scalar(ByVal cs As String, ByVal sql As String) As Object
        Using conn As New SQLiteConnection(cs)
            conn.Open()
            Using cmd As New SQLiteCommand(sql, conn)
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

    ''' <summary>
    ''' SQLite keeps pooled connections that hold the database files open, so the pools are cleared
    ''' before the folder is deleted. Any failure of the delete is swallowed so cleanup can never
    ''' fail a test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SQLiteConnection.ClearAllPools()
        Try : Directory.Delete(folder, True) : Catch : End Try
    End Sub

    <Fact>
    Public Sub CreatesMissingDatabaseThatTheProgramsSqlRunsAgainst()
        ' The "5" subfolder does not exist yet, so this also checks that the installer creates the
        ' directory path, not just the file.
        Dim file As String = Path.Combine(folder, "5", "Baza.db")
        Dim cs As String = ConnString(file)

        ' InstalirajBazu reports success as an empty string and failure as the error text, as the
        ' failing-script tests below show.
        Assert.Equal(String.Empty, New DatabaseSchemaInstaller().InstalirajBazu(cs))

        Assert.True(IO.File.Exists(file))
        ' SQLite hands integers back as Int64, hence CLng and a Long literal on the expected side.
        ' The expected value is the highest version row the install script seeds.
        Assert.Equal(1405L, CLng(Scalar(cs, "SELECT MAX(Verzija) FROM Verzije")))
        Assert.Equal("EUR", Scalar(cs, "SELECT Sifra FROM Valute WHERE ID = 1"))

        ' Queries from 001_Baza (BankaIzvodiOdabirRacuna, Graf.NabavaArtikliIznos, Printanje.PopuniOtpremniceKupcu) run on the new schema.
        Dim upiti() As String = {
            "SELECT Fakture.ID, Broj, date(datum) AS Datum, date(datum,'+' || Odgoda || ' days'), Partneri.ID, Naziv, Adresa, Mjesto, Model, PozivBroj, Iznos, Fakture.Rabat, Ukupno, Porez, Sveukupno, 0, Placeno, BrojDodatno FROM Fakture LEFT OUTER JOIN Partneri ON Fakture.Partner = Partneri.ID WHERE  storno = 0  ",
            "SELECT Sifra, Naziv, (SELECT SUM(Kolicina * NabCijena) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo), (SELECT Partner FROM UFakture LEFT OUTER JOIN UFaktureArtikli WHERE sifra = Artikli.Sifra ORDER BY Datum DESC LIMIT 1) FROM Artikli WHERE (SELECT SUM(Kolicina * NabCijena) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL",
            "SELECT Dostavnice.ID, Broj, Datum, Partneri.Naziv, Adresa, Posta || ' ' || Mjesto, MB, Partneri.OIB, Ukupno, Porez, Sveukupno, Odgoda, BrojDodatno, Komentar, Storno, Dostavnice.Rabat, Iznos, Partneri.ID AS IDPartner, Dodatno, Drzava, CASE WHEN T1.ID IS NULL THEN Kontakt ELSE T1.Ime END AS Kontakt, CASE WHEN T1.ID IS NULL THEN ifnull(Tel,'')  || ifnull(', ' || Tel1,'') ELSE T1.Telefoni END AS Telefon, CASE WHEN T1.ID IS NULL THEN Partneri.Mail ELSE Email END AS Mail, T2.Ime AS Dostavljac, T3.Naziv AS Vozilo, ifnull( Izradio,'') AS Izradio, Skonto FROM Dostavnice LEFT OUTER JOIN Partneri ON Dostavnice.Partner = Partneri.ID LEFT OUTER JOIN PartneriKontakti T1 ON IDKontakt = T1.ID  LEFT OUTER JOIN Operateri T2 ON IDDostavljac = T2.ID LEFT OUTER JOIN Vozila T3 ON IDVozilo = T3.ID WHERE Dostavnice.ID = @ID"}
        ' Each query only has to compile and run against the fresh schema; the tables are empty,
        ' so no rows come back. A missing table or column would throw here instead.
        Using conn As New SQLiteConnection(cs)
            conn.Open()
            For Each upit As String In upiti
                Using cmd As New SQLiteCommand(upit, conn)
                    ' The three parameters are added to every query whether it uses them or not,
                    ' so one loop serves all the queries.
                    cmd.Parameters.AddWithValue("@DatumOd", Date.Today.AddYears(-1))
                    cmd.Parameters.AddWithValue("@DatumDo", Date.Today)
                    cmd.Parameters.AddWithValue("@ID", 1)
                    Using reader As SQLiteDataReader = cmd.ExecuteReader
                        Assert.False(reader.Read)
                    End Using
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LeavesAnExistingDatabaseAsItIs()
        Dim cs As String = ConnString(Path.Combine(folder, "Baza.db"))
        Dim installer As New DatabaseSchemaInstaller()
        Assert.Equal(String.Empty, installer.InstalirajBazu(cs))
        Using conn As New SQLiteConnection(cs)
            conn.Open()
            ' Removing a seeded row leaves a marker: if the second install re-ran the script, the
            ' row would come back and Verzije would get a second row.
            Using cmd As New SQLiteCommand("DELETE FROM Valute WHERE ID = 2", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        Assert.Equal(String.Empty, installer.InstalirajBazu(cs))

        ' A single Verzije row after two installs shows the second call left the existing database
        ' untouched.
        Assert.Equal(1L, CLng(Scalar(cs, "SELECT COUNT(*) FROM Verzije")))
        Assert.Equal(0L, CLng(Scalar(cs, "SELECT COUNT(*) FROM Valute WHERE ID = 2")))
    End Sub

    <Fact>
    Public Sub AFailingStatementRollsTheWholeScriptBackAndReportsIt()
        Dim cs As String = ConnString(Path.Combine(folder, "Baza.db"))
        ' The directory must exist first, because the hand-made database is created directly by
        ' SQLite here rather than by the installer.
        Directory.CreateDirectory(folder)
        ' A database without Verzije whose Valute already holds ID 1: the script's seed row fails.
        Using conn As New SQLiteConnection(cs.Replace("FailIfMissing=True", "FailIfMissing=False"))
            conn.Open()
            Using cmd As New SQLiteCommand("CREATE TABLE Valute (ID INTEGER PRIMARY KEY, Sifra TEXT)", conn)
                cmd.ExecuteNonQuery()
                cmd.CommandText = "INSERT INTO Valute (ID, Sifra) VALUES (1, 'HRK')"
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The script's seed insert into Valute collides with the existing ID 1, so the install
        ' fails partway through.
        Dim greska As String = New DatabaseSchemaInstaller().InstalirajBazu(cs)

        Assert.Contains("Valute", greska)
        ' None of the script's tables survive, which means everything the script created before
        ' the failing statement was rolled back as one unit.
        Assert.Equal(0L, CLng(Scalar(cs, "SELECT COUNT(*) FROM sqlite_master WHERE name IN ('Verzije', 'Fakture', 'Artikli')")))
        ' The row that existed before the install is still there, so the rollback did not touch
        ' data it had not written.
        Assert.Equal("HRK", Scalar(cs, "SELECT Sifra FROM Valute WHERE ID = 1"))
    End Sub

    <Fact>
    Public Sub AFileThatIsNoDatabaseGivesItsErrorText()
        Directory.CreateDirectory(folder)
        Dim file As String = Path.Combine(folder, "Baza.db")
        ' The file exists, so FailIfMissing does not stop the open, but its content is not a valid
        ' SQLite header. The error comes from SQLite itself, and only its presence is asserted,
        ' not its wording.
        IO.File.WriteAllText(file, "this is not a database, only some text long enough to fill a header page")

        Dim greska As String = New DatabaseSchemaInstaller().InstalirajBazu(ConnString(file))

        Assert.NotEqual(String.Empty, greska)
    End Sub

    <Fact>
    Public Sub CreatesTheLanguagesDatabaseWithItsOpcijeTable()
        Dim cs As String = ConnString(Path.Combine(folder, "Jezici.db"))
        Dim installer As New DatabaseSchemaInstaller()
        ' The languages database has its own installer entry point and connection string, separate
        ' from Baza.db.
        Assert.Equal(String.Empty, installer.InstalirajBazuJezici(cs))
        Using conn As New SQLiteConnection(cs)
            conn.Open()
            ' A row is inserted before the second install so that re-running the installer can be
            ' seen to leave existing data alone.
            Using cmd As New SQLiteCommand("INSERT INTO Opcije(IDTvrtka, OpcijeString) VALUES (@IDTvrtka, @OpcijeString)", conn)
                cmd.Parameters.AddWithValue("@IDTvrtka", 3)
                cmd.Parameters.AddWithValue("@OpcijeString", "<root/>")
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The second call must succeed on the existing file and keep the inserted row, as the next
        ' assert checks.
        Assert.Equal(String.Empty, installer.InstalirajBazuJezici(cs))

        Assert.Equal("<root/>", Scalar(cs, "SELECT OpcijeString FROM Opcije WHERE IDTvrtka = 3"))
        ' The languages' own tables, as Jezici.TrenutniJezik (001_Baza) reads them.
        Assert.Null(Scalar(cs, "SELECT ID FROM Jezici WHERE Osnovni = 1 ORDER BY ID LIMIT 1"))
        ' ExecuteScalar returns only the first column, Naziv; the query still fails if either
        ' column or the table is missing.
        Assert.Null(Scalar(cs, "SELECT Naziv, Tekst FROM JeziciTekst WHERE IDJezik = 0"))
    End Sub
End Class
