Imports System.IO

''' <summary>The program's start (Pokretanje.Main) on a data folder of the test's own.</summary>
Public Class PokretanjeTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh temporary folder that holds the settings file, the log and
    ''' the databases; Dispose deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "BazaStart_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Writes OpcijeLokalno.xml with the database folder and the company ID, and returns its path
    ''' for Main. A relative bazaFolder such as "Podaci" ends up under Folder, as the file checks
    ''' below expect.
    ''' </summary>
    Private Function Postavke(ByVal bazaFolder As String, Optional ByVal idTvrtke As Integer = 0) As String
        Directory.CreateDirectory(Folder)
        Dim datoteka As String = Path.Combine(Folder, "OpcijeLokalno.xml")
        File.WriteAllText(datoteka, "<OpcijeLokalno><DatabaseDirectory>" & bazaFolder & "</DatabaseDirectory><IDTvrtke>" & idTvrtke & "</IDTvrtke></OpcijeLokalno>")
        Return datoteka
    End Function

    Private Function Dnevnik() As String
        ' Main writes its log, Baza.log, next to the settings file.
        Return File.ReadAllText(Path.Combine(Folder, "Baza.log"))
    End Function

    <Fact>
    Public Sub PrvoPokretanjeNapraviBazeIUcitaSve()
        Dim datoteka As String = Postavke("Podaci")
        ' Main returns 0 when the start succeeds and non-zero when it fails.
        Assert.Equal(0, Pokretanje.Main({datoteka}))

        Assert.True(File.Exists(Path.Combine(Folder, "Podaci", "Baza.db")))
        Assert.True(File.Exists(Path.Combine(Folder, "Podaci", "Jezici.db")))
        ' Every global listed here must be filled by one successful start on empty databases.
        For Each globalna As Object In New Object() {bLog, bOpcijeTvrtka, bOpcijeOperater, bTrenutniJezik, bPredlosci, bTrenutniOperater, kGlavna,
                kBankeIzvodi, bPredlozakFaktura, bPredlozakOtpremnica, bPredlozakNarudzbenica, bPredlozakPonuda, bTecaj, bPlaner, bZabiljeske,
                kFakture, kPonude, kDostavnice, kUFakture, kDostavniceDobavljaca, kPovratKupci, kPovratniceDobavljacima, kNarudzbenice,
                kInventure, kFondoviPrometi, kAvansRacun, bServis, bServisPrimke, bServisOtpremnice, bServisRadniNalog, bServisPeriodicni, bRadniNalog}
            Assert.NotNull(globalna)
        Next
        ' On a fresh database the start logs how many rows it read for each list, and here the
        ' work orders have none.
        Assert.Contains("Radni nalozi: 0 redova", Dnevnik())
        ' The start grants no licence.
        Assert.NotEqual("UNLIMITED", kGlavna.Licenca)
        Assert.NotEqual("DEMO", kGlavna.Licenca)
    End Sub

    <Fact>
    Public Sub DrugoPokretanjeOstaviBazuIUcitaSpremljenogPartneraIPredlozak()
        Dim datoteka As String = Postavke("Podaci")
        Assert.Equal(0, Pokretanje.Main({datoteka}))
        ' A partner saved without a discount (Rabat NULL) and an invoice template stored in the
        ' languages database.
        bPredlozakFaktura.NaslovFaktura = "RAČUN IZ BAZE"
        ' Both rows go straight through SQLite, not through the program: a partner whose Rabat is
        ' left NULL goes into Baza.db, and template 5 goes into Jezici.db holding the current
        ' template's XML with the changed title.
        For Each upis In {({bOpcijeLokalno.ConnectionString, "INSERT INTO Partneri (Naziv, OIB) VALUES (@p0, '12345678903')", "Drugi start d.o.o."}),
                          ({bOpcijeLokalno.ConnectionStringJezici, "INSERT INTO Predlosci (ID, Vrsta, Naziv, Opcije) VALUES (5, 3, 'Moj', @p0)", bPredlozakFaktura.XmlOpcije()})}
            Using cn As New SQLite.SQLiteConnection(upis(0))
                cn.Open()
                Using cmd As New SQLite.SQLiteCommand(upis(1), cn)
                    cmd.Parameters.AddWithValue("@p0", upis(2))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Next
        ' Clearing the pools ensures that no connection from the inserts stays open on the files
        ' when the second start runs.
        SQLite.SQLiteConnection.ClearAllPools()

        Assert.Equal(0, Pokretanje.Main({datoteka}))
        ' A partner stored with NULL Rabat is loaded with a Rabat of 0.
        Assert.Equal(0D, CDec(kGlavna.TablaPartneri.Select("Naziv = 'Drugi start d.o.o.'").Single()("Rabat")))
        Assert.Equal("RAČUN IZ BAZE", bPredlozakFaktura.NaslovFaktura)
    End Sub

    <Fact>
    Public Sub PostavkeOperateraTvrtkeUFolderuTvrtke()
        ' With company 2, per-company settings belong under Podaci/2 and not in the data folder
        ' itself.
        Dim datoteka As String = Postavke("Podaci", 2)
        Assert.Equal(0, Pokretanje.Main({datoteka}))
        bOpcijeOperater.PonudeCijeneMaloprodaja = True
        bOpcijeOperater.SpremiSettings()
        Assert.True(File.Exists(Path.Combine(Folder, "Podaci", "2", "config.xml")))
        Assert.False(File.Exists(Path.Combine(Folder, "Podaci", "config.xml")))

        Assert.Equal(0, Pokretanje.Main({datoteka}))
        ' The saved setting comes back on the next start, read from the company folder.
        Assert.True(bOpcijeOperater.PonudeCijeneMaloprodaja)
    End Sub

    <Fact>
    Public Sub NeupotrebljivFolderZavrsiGreskomUDnevniku()
        ' Main is given a path where the data folder cannot be created, so the start must fail and
        ' write a fatal line to the log.
        Dim datoteka As String = Postavke("/proc/nema/ovog/foldera")
        Assert.NotEqual(0, Pokretanje.Main({datoteka}))
        Assert.Contains("[FTL] Pokretanje nije uspjelo", Dnevnik())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The main form and the log are released, and the pools cleared, so that the database
        ' files are free before the folder is deleted.
        If kGlavna IsNot Nothing Then kGlavna.Dispose()
        kGlavna = Nothing
        bLog = Nothing
        SQLite.SQLiteConnection.ClearAllPools()
        ' If a file in the folder is still locked, the resulting IOException is swallowed, so
        ' cleanup cannot fail the test.
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
