Imports System.IO

''' <summary>A backup database merged into the program's database by SinkronizacijaBaze.</summary>
Public Class SinkronizacijaTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub Backup_RacunKojegNemaSeUvozi()
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, 2D)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
        End Using
        SQLite.SQLiteConnection.ClearAllPools()
        Dim backup As String = Path.Combine(baza.Folder, "backup.db")
        File.Copy(Path.Combine(baza.Opcije.DatabaseTvrtkaDirectory, "Baza.db"), backup)
        baza.Izvrsi("DELETE FROM FakturaArtikli; DELETE FROM FakturePorezi; DELETE FROM Fakture")

        Using s As New SinkronizacijaBaze
            s.BackupBazePath = backup
            Dim greska As String = String.Empty
            Assert.True(s.OtovoriBazuBackup(greska), greska)
            Assert.True(s.Uvoz(False, False, False))
        End Using

        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Fakture")))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM FakturaArtikli")))
    End Sub

    <Fact>
    Public Sub Backup_PutBezBazeVracaGresku()
        Using s As New SinkronizacijaBaze
            s.BackupBazePath = Path.Combine(baza.Folder, "nema", "backup.db")
            Dim greska As String = String.Empty
            Assert.False(s.OtovoriBazuBackup(greska))
            Assert.NotEmpty(greska)
        End Using
    End Sub

End Class
