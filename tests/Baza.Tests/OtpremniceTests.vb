''' <summary>
''' Delivery notes (NovaDostavnica, Otpremnice): saved with their stock, then invoiced together by
''' NovaFakturaDostavnica.
''' </summary>
Public Class OtpremniceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own TestBaza,
    ''' which Dispose releases again.
    ''' </summary>
    Private ReadOnly baza As New TestBaza
    Private ReadOnly partnerID As Integer

    Public Sub New()
        ' PripremiPodatke seeds the data and returns the partner ID that the notes below are
        ' issued to.
        partnerID = PripremiPodatke(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The invoice test puts lists into these globals; they are cleared so that no later test
        ' starts with lists bound to this test's database.
        kDostavnice = Nothing
        kFakture = Nothing
        baza.Dispose()
    End Sub

    ''' <summary>
    ''' Saves a note with one line of article 9 in the given quantity, asserts that the save worked
    ''' and returns the note's ID; in these tests each unit comes to 25, so 4 units total 100.
    ''' </summary>
    Private Function SpremljenaOtpremnica(kolicina As Decimal) As Integer
        Using o As New NovaDostavnica(0, 1, 0)
            o.Partner = partnerID
            DodajArtikal(o.Tablica, kolicina)
            ' New Integer(10) {} is an eleven-element array of zeros.
            Assert.True(o.SpremiOtpremnicu(New Integer(10) {}))
            Return o.IDOtpremnica
        End Using
    End Function

    <Fact>
    Public Sub Otpremnica_SeSpremaISkidaZalihu()
        Dim id As Integer = SpremljenaOtpremnica(4D)

        Assert.Equal(100D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Dostavnice WHERE ID = @p0", id)))
        ' The stock of article 9 starts at 100 in PripremiPodatke, so saving the note already
        ' takes the 4 units off: 100 - 4 = 96.
        Assert.Equal(96D, CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 9")))
        ' A note with no additional number shows none for <DODATNO>.
        bOpcijeTvrtka.NumeriranjeCustomString = "<B>/<DODATNO>"
        baza.Izvrsi("UPDATE Dostavnice SET BrojDodatno = NULL WHERE ID = @p0", id)
        Dim lista As New Otpremnice(2, 0)
        Assert.Equal(partnerID, CInt(lista.Tablica.Select("ID = " & id.ToString).Single()("Partner")))
        ' With the format "<B>/<DODATNO>", number 1 and an empty additional number, the list shows
        ' "1/".
        Assert.Equal("1/", lista.Tablica.Select("ID = " & id.ToString).Single()("Broj").ToString)
        ' Kvacica flips the row's mark and writes it to the database, where the column then reads
        ' 1.
        Assert.True(lista.Kvacica(lista.Tablica.Select("ID = " & id.ToString).Single()))
        Assert.Equal(1, CInt(baza.Izvrsi("SELECT Kvacica FROM Dostavnice WHERE ID = @p0", id)))
    End Sub

    <Fact>
    Public Sub Racun_IzDvijeOtpremnice_ZbrajaIVezeIh()
        ' Notes of 1 and 3 units come to 25 + 75 = 100, the total the invoice must carry.
        Dim prva As Integer = SpremljenaOtpremnica(1D)
        Dim druga As Integer = SpremljenaOtpremnica(3D)
        ' The lists the start makes, which the invoice's save updates.
        kDostavnice = New Otpremnice(0, 0)
        kFakture = New Fakture(0)

        Dim idRacuna As Integer
        Using f As New NovaFakturaDostavnica(0, 1, 0, {prva, druga})
            Assert.True(f.SpremiFakturu(0))
            idRacuna = f.IDFakture
        End Using

        Assert.Equal(100D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Fakture WHERE ID = @p0", idRacuna)))
        ' Saving the invoice sets IDFaktura on both notes, which links them to it.
        Assert.Equal(2L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Dostavnice WHERE IDFaktura = @p0", idRacuna)))
        ' Stock left the store with the delivery notes; the invoice takes none again.
        Assert.Equal(96D, CDec(baza.Izvrsi("SELECT Kolicina FROM Artikli WHERE ID = 9")))
    End Sub

End Class
