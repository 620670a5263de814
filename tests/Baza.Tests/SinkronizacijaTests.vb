Imports System.IO

''' <summary>A backup database merged into the program's database by SinkronizacijaBaze.</summary>
Public Class SinkronizacijaTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own TestBaza, so each works on a fresh database in its own temporary
    ''' folder, which Dispose deletes.
    ''' </summary>
    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        ' The partner ID that PripremiPodatke returns is kept so the invoices and contacts made in
        ' the tests can point at an existing partner.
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
            ' The array has 11 elements, indexes 0 to 10.
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
        End Using
        ' Pooled connections to Baza.db are closed before the file is copied, so the copy is taken
        ' from a file that no open connection holds.
        SQLite.SQLiteConnection.ClearAllPools()
        Dim backup As String = Path.Combine(baza.Folder, "backup.db")
        File.Copy(Path.Combine(baza.Opcije.DatabaseTvrtkaDirectory, "Baza.db"), backup)
        ' All three invoice tables are emptied after the copy, so the invoice, its item and its
        ' tax rows exist only in the backup and must come back through the import.
        baza.Izvrsi("DELETE FROM FakturaArtikli; DELETE FROM FakturePorezi; DELETE FROM Fakture")

        Using s As New SinkronizacijaBaze
            s.BackupBazePath = backup
            Dim greska As String = String.Empty
            ' The error text that OtovoriBazuBackup fills is passed as the assertion message, so a
            ' failed open shows its reason.
            Assert.True(s.OtovoriBazuBackup(greska), greska)
            Assert.True(s.Uvoz(False, False, False))
        End Using

        ' Only the re-imported invoice can be in Fakture here, so ExecuteScalar's single value is
        ' its total of 250, and it has exactly one item row.
        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Fakture")))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM FakturaArtikli")))
    End Sub

    <Fact>
    Public Sub Backup_PutBezBazeVracaGresku()
        Using s As New SinkronizacijaBaze
            ' The folder "nema" is never created, so the path names a database that cannot exist;
            ' the open must return False and leave a non-empty message.
            s.BackupBazePath = Path.Combine(baza.Folder, "nema", "backup.db")
            Dim greska As String = String.Empty
            Assert.False(s.OtovoriBazuBackup(greska))
            Assert.NotEmpty(greska)
        End Using
    End Sub

    <Fact>
    Public Sub Backup_NoviKontaktPartneraSeUvozi()
        ' The contact is added after the seed data, so it is the only row that the deletion in
        ' UveziKopiju removes and the import must restore.
        baza.Izvrsi("INSERT INTO PartneriKontakti (Ime, Email, Telefoni, IDPartner) VALUES ('Ana', 'ana@kupac.hr', '01 234', @p0)", partnerID)
        UveziKopiju("DELETE FROM PartneriKontakti")

        Assert.Equal("Ana", CStr(baza.Izvrsi("SELECT Ime FROM PartneriKontakti WHERE IDPartner = @p0", partnerID)))
    End Sub

    <Fact>
    Public Sub Backup_StavkaGotovogProizvodaZadrzavaSvojProizvod()
        ' A delivery note with article 9, then finished product 5 (artikal 3).
        baza.Izvrsi("INSERT INTO Dostavnice (ID, Broj, Datum, Partner, storno) VALUES (1, 1, @p0, @p1, 0)", New Date(2026, 3, 1), partnerID)
        ' Row 1 is article 9 under artikal 1; row 2 is product 5 under artikal 3. The import must
        ' not swap or merge their IDArtikal values.
        baza.Izvrsi("INSERT INTO DostavnicaArtikli (IDDostavnica, artikal, IDArtikal, Kolicina, rbr) VALUES (1, 1, 9, 3, 1), (1, 3, 5, 1, 2)")
        UveziKopiju("DELETE FROM DostavnicaArtikli; DELETE FROM Dostavnice")

        ' Only the row with artikal 3 is read, so the test passes only if that row still names
        ' product 5, not article 9.
        Assert.Equal(5L, CLng(baza.Izvrsi("SELECT IDArtikal FROM DostavnicaArtikli WHERE artikal = 3")))
    End Sub

    ''' <summary>Copies the database as a backup, runs <paramref name="brisanje"/> and imports the backup back.</summary>
    Private Sub UveziKopiju(brisanje As String)
        ' As in the first test, the pool is cleared so the copy is taken with no connection
        ' holding the file.
        SQLite.SQLiteConnection.ClearAllPools()
        Dim backup As String = Path.Combine(baza.Folder, "backup.db")
        File.Copy(Path.Combine(baza.Opcije.DatabaseTvrtkaDirectory, "Baza.db"), backup)
        ' The deletion runs after the copy, so the backup still holds the rows and the live
        ' database does not.
        baza.Izvrsi(brisanje)

        Using s As New SinkronizacijaBaze
            s.BackupBazePath = backup
            Dim greska As String = String.Empty
            Assert.True(s.OtovoriBazuBackup(greska), greska)
            Assert.True(s.Uvoz(False, False, False))
        End Using
    End Sub

End Class
