Imports System.IO

''' <summary>The program's start (Pokretanje.Main) on a data folder of the test's own.</summary>
Public Class PokretanjeTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "BazaStart_" & Guid.NewGuid().ToString("N"))

    Private Function Postavke(ByVal bazaFolder As String) As String
        Directory.CreateDirectory(Folder)
        Dim datoteka As String = Path.Combine(Folder, "OpcijeLokalno.xml")
        File.WriteAllText(datoteka, "<OpcijeLokalno><DatabaseDirectory>" & bazaFolder & "</DatabaseDirectory></OpcijeLokalno>")
        Return datoteka
    End Function

    Private Function Dnevnik() As String
        Return File.ReadAllText(Path.Combine(Folder, "Baza.log"))
    End Function

    <Fact>
    Public Sub PrvoPokretanjeNapraviBazeIUcitaSve()
        Dim datoteka As String = Postavke("Podaci")
        Assert.Equal(0, Pokretanje.Main({datoteka}))

        Assert.True(File.Exists(Path.Combine(Folder, "Podaci", "Baza.db")))
        Assert.True(File.Exists(Path.Combine(Folder, "Podaci", "Jezici.db")))
        For Each globalna As Object In New Object() {bLog, bOpcijeTvrtka, bOpcijeOperater, bTrenutniJezik, bPredlosci, bTrenutniOperater, kGlavna,
                kBankeIzvodi, bPredlozakFaktura, bPredlozakOtpremnica, bPredlozakNarudzbenica, bPredlozakPonuda, bTecaj, bPlaner, bZabiljeske,
                kFakture, kPonude, kDostavnice, kUFakture, kDostavniceDobavljaca, kPovratKupci, kPovratniceDobavljacima, kNarudzbenice,
                kInventure, kFondoviPrometi, kAvansRacun, bServis, bServisPrimke, bServisOtpremnice, bServisRadniNalog, bServisPeriodicni, bRadniNalog}
            Assert.NotNull(globalna)
        Next
        Assert.Contains("Radni nalozi: 0 redova", Dnevnik())
        ' The start grants no licence.
        Assert.NotEqual("UNLIMITED", kGlavna.Licenca)
        Assert.NotEqual("DEMO", kGlavna.Licenca)
    End Sub

    <Fact>
    Public Sub DrugoPokretanjeOstaviBazuIUcitaSpremljenogPartnera()
        Dim datoteka As String = Postavke("Podaci")
        Assert.Equal(0, Pokretanje.Main({datoteka}))
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            cn.Open()
            Using cmd As New SQLite.SQLiteCommand("INSERT INTO Partneri (Naziv, OIB, Rabat) VALUES (@Naziv, @OIB, 0)", cn)
                cmd.Parameters.AddWithValue("@Naziv", "Drugi start d.o.o.")
                cmd.Parameters.AddWithValue("@OIB", "12345678903")
                cmd.ExecuteNonQuery()
            End Using
        End Using
        SQLite.SQLiteConnection.ClearAllPools()

        Assert.Equal(0, Pokretanje.Main({datoteka}))
        Assert.Single(kGlavna.TablaPartneri.Select("Naziv = 'Drugi start d.o.o.'"))
    End Sub

    <Fact>
    Public Sub NeupotrebljivFolderZavrsiGreskomUDnevniku()
        Dim datoteka As String = Postavke("/proc/nema/ovog/foldera")
        Assert.NotEqual(0, Pokretanje.Main({datoteka}))
        Assert.Contains("[FTL] Pokretanje nije uspjelo", Dnevnik())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If kGlavna IsNot Nothing Then kGlavna.Dispose()
        kGlavna = Nothing
        bLog = Nothing
        SQLite.SQLiteConnection.ClearAllPools()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
