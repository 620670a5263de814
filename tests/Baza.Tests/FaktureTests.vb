''' <summary>
''' Outgoing invoices: saved by NovaFaktura, listed by Fakture, cancelled and deleted, and the
''' numbering they rest on.
''' </summary>
Public Class FaktureTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza
    ''' <summary>
    ''' The partner that PripremiPodatke creates. Each invoice here is saved for it unless a test
    ''' changes it.
    ''' </summary>
    Private ReadOnly partnerID As Integer

    Public Sub New()
        partnerID = PripremiPodatke(baza)
        ' The lists the start makes, which an invoice's deletion updates.
        kPonude = New Ponude
        kDostavnice = New Otpremnice(0, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The shared lists are cleared so the next test doesn't start with lists bound to this
        ' test's database.
        kFakture = Nothing
        kPonude = Nothing
        kDostavnice = Nothing
        baza.Dispose()
    End Sub

    Private Function NovaSpremljena(kolicina As Decimal) As Integer
        ' Saves an invoice for partnerID with one service line of the given quantity and returns
        ' the ID that the save assigned.
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, kolicina)
            ' VB arrays declare the upper bound, so this gives the 11-slot index array that
            ' SpremiFakturu takes.
            Dim indexi(10) As Integer
            Assert.True(f.SpremiFakturu(indexi))
            Return f.IDFakture
        End Using
    End Function

    <Fact>
    Public Sub Racun_SeSpremaIzlistavaStornira_IBrise()
        Dim id As Integer = NovaSpremljena(2D)

        ' Two units of the service at 100 make 200 net plus 50 tax, so 250 in total.
        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Fakture WHERE ID = @p0", id)))
        ' The first invoice in an empty database gets number 1.
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT Broj FROM Fakture WHERE ID = @p0", id)))
        Assert.Equal(50D, CDec(baza.Izvrsi("SELECT Iznos FROM FakturePorezi WHERE IDFaktura = @p0", id)))

        Dim lista As New Fakture(0)
        Dim red As DataRow = lista.Tablica.Select("ID = " & id.ToString).Single
        Assert.Equal(partnerID, CInt(red("Partner")))

        Dim idStorno As Integer
        Dim indexi(10) As Integer
        ' The cancellation flags the original with storno = 1 and returns the new ID through
        ' idStorno. That new invoice carries the negated total.
        Assert.True(lista.StornoFakture(id, 1, False, True, Now, idStorno, indexi))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT storno FROM Fakture WHERE ID = @p0", id)))
        Assert.Equal(-250D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Fakture WHERE ID = @p0", idStorno)))

        ' Deleting the cancellation invoice also removes its FakturaArtikli lines.
        Assert.True(lista.BrisiFakturu(idStorno, 0, False, indexi))
        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Fakture WHERE ID = @p0", idStorno)))
        Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM FakturaArtikli WHERE IDFaktura = @p0", idStorno)))
    End Sub

    <Fact>
    Public Sub ProdajaNaRate_PrviRacunJePrvaRata()
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, 2D)
            Dim rate As NovaProdajaRate = f.DajKlasuZaProdajuNaRate()
            rate.BrojRata = 5
            ' Setting the instalment count rebuilds the table with one row per instalment.
            Assert.Equal(5, rate.TablaRate.Rows.Count)
            f.RataBroj = 1
            ' With RataBroj set to 1, the saved invoice holds only the first instalment: 250 / 5 =
            ' 50.
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            Assert.Equal(50D, CDec(baza.Izvrsi("SELECT Sveukupno FROM Fakture WHERE ID = @p0", f.IDFakture)))
        End Using
        ' All five instalments and the stored sale keep the full 250.
        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT SUM(Iznos) FROM Rate")))
        Assert.Equal(250D, CDec(baza.Izvrsi("SELECT Sveukupno FROM RateOsnovni")))
        Assert.Equal(1L, CLng(baza.Izvrsi("SELECT Rata FROM Rate WHERE IDDokument IS NOT NULL")))

        ' The second instalment is built from the stored sale's lines (RateOsnovniArtikli).
        Dim idProdaje As Integer = CInt(baza.Izvrsi("SELECT ID FROM ProdajaRate"))
        ' Poruke collects the messages the action would show, so Empty means the second instalment
        ' loaded and saved without complaint.
        Assert.Empty(TestBaza.Poruke(
            Sub()
                Using f As New NovaFaktura(True, idProdaje, 2, 0, 0)
                    Assert.Equal(50D, f.SveUkupno)
                    Assert.True(f.SpremiFakturu(New Integer(10) {}))
                End Using
            End Sub))
        Assert.Equal(2L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Rate WHERE IDDokument IS NOT NULL")))
    End Sub

    <Fact>
    Public Sub Racun_KopijaSaStavkomBezKolicine_KopiraSveStavke()
        Dim id As Integer
        Using f As New NovaFaktura(0, 1, 0)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, 1D)
            ' A zero-quantity line is given ordinal 2 so the two lines stay distinct.
            DodajUslugu(f.Tablica, 0D)
            f.Tablica.Rows(1)("rbr") = 2
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            id = f.IDFakture
        End Using
        Assert.Empty(TestBaza.Poruke(
            Sub()
                ' The copy must take both lines, the zero-quantity one included, with its price of
                ' 100 intact.
                Using kopija As New NovaFaktura(0, 1, 0, id, CByte(0))
                    Assert.Equal(2, kopija.Tablica.Rows.Count)
                    Assert.Equal(100D, CDec(kopija.Tablica.Rows(1)("Cijena")))
                End Using
            End Sub))
    End Sub

    <Fact>
    Public Sub Racun_IzDvaRadnaNalogaProizvodnje_UcitavaObaProizvoda()
        For i As Integer = 1 To 2
            ' Two work orders for the same partner, each with one product whose quantity equals
            ' the order's number.
            baza.Izvrsi("INSERT INTO RadniNalog (ID, Broj, Datum, IDPartner) VALUES (@p0, @p0, @p1, @p2)", i, Now, partnerID)
            baza.Izvrsi("INSERT INTO RadniNalogProizvodi (IDRadniNalog, IDProizvod, Sifra, Naziv, Kolicina, Rbr, IDMjera, IDPorez) VALUES (@p0, 9, 'A9', 'Vijak', @p0, 1, 0, 0)", i)
        Next
        ' The loader reads the quote template's extra-text setting.
        Dim predlozak As New PredlozakPonuda
        Using f As New NovaFaktura(0, 1, 0)
            ' Loading from both work orders must yield both products and take the orders' partner,
            ' with no messages shown.
            Assert.Empty(TestBaza.Poruke(Sub() f.UcitajRobuIzRadniNalogProizvodnja({1, 2})))
            Assert.Equal(2, f.Tablica.Rows.Count)
            Assert.Equal(partnerID, f.Partner)
        End Using
    End Sub

    <Fact>
    Public Sub VlastitoNumeriranje_UListiPrenumeriranjuIStornu()
        ' Broj 7 dated at midnight of the list's first day (1 January), and its storno.
        Dim dan As New Date(Now.Year, 1, 1)
        Dim id As Integer = NovaSpremljena(1D)
        Dim idStorno As Integer = NovaSpremljena(-1D)
        ' Invoice 7 at midnight on the first day, and cancellation 8 an hour later, linked to it
        ' through StornoREF.
        baza.Izvrsi("UPDATE Fakture SET Broj = 7, Datum = @p0 WHERE ID = @p1", dan, id)
        baza.Izvrsi("UPDATE Fakture SET Broj = 8, Datum = @p0, StornoREF = @p1 WHERE ID = @p2", dan.AddHours(1), id, idStorno)
        bOpcijeTvrtka.NumeriranjeCustomString = "<BB>-<M>.<D>/<G>"
        bOpcijeTvrtka.NumeriranjeRacuna = 2
        bOpcijeTvrtka.FakturaIspisFiskal = False
        ' "<BB>-<M>.<D>/<G>" for number 7 on 1 January yields "07-1.1/" followed by the two-digit
        ' year.
        Dim ocekivano As String = "07-1.1/" & (Now.Year Mod 100).ToString

        Dim lista As New Fakture(0)
        Assert.Equal(ocekivano, lista.Tablica.Select("ID = " & id.ToString).Single()("Broj").ToString)
        ' The cancellation's text quotes the original's formatted number and its date, with two
        ' spaces on either side of "od".
        Assert.Equal("Storno računa br. " & ocekivano & "  od  " & dan.ToString("dd.MM.yyyy"), lista.DajStornoRacunString(idStorno.ToString))
        lista.Numeriranje = 0
        ' Switching the numbering away and back must restore the same formatted number.
        lista.Numeriranje = 2
        Assert.Equal(ocekivano, lista.Tablica.Select("ID = " & id.ToString).Single()("Broj").ToString)
        Assert.True(lista.Renumeriraj())
        ' Renumbering starts from 1 in date order, so the midnight invoice becomes "01"; only the
        ' start is checked because the year part varies.
        Assert.StartsWith("01-1.1/", lista.Tablica.Select("ID = " & id.ToString).Single()("Broj").ToString)
    End Sub

    <Fact>
    Public Sub FilterPoUslugama_DrziUvjetPartnera()
        Dim prvi As Integer = NovaSpremljena(1D)
        Dim drugi As Integer = NovaSpremljena(2D)
        ' last_insert_rowid returns the SQLite row ID of the partner just inserted.
        Dim drugiPartner As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Rabat) VALUES ('Drugi', 0); SELECT last_insert_rowid()"))
        baza.Izvrsi("UPDATE Fakture SET Partner = @p0 WHERE ID = @p1", drugiPartner, drugi)
        Dim lista As New Fakture(0)
        lista.Partner = partnerID
        Dim filter As String = Nothing
        ' Both invoices hold the article, so only the partner condition kept in the filter leaves
        ' just the first one.
        Assert.Empty(TestBaza.Poruke(Sub() filter = lista.PopuniFilter("", "IDArtikal = 7")))
        Assert.Equal({prvi}, lista.Tablica.Select(filter).Select(Function(r) CInt(r("ID"))).ToArray())
    End Sub

    <Fact>
    Public Sub PartnerDuguje_DvijeJednakeUplateIDvijeOtpremnice()
        ' Two units of the service at 100 and no purchase price: the margin is 200.
        Dim id As Integer = NovaSpremljena(2D)
        ' Two equal payments of 100 and two delivery notes: both payments have to count, while the
        ' notes must not double the margin.
        baza.Izvrsi("INSERT INTO FakturePlacanje (IDFakture, Datum, Iznos, rbr) VALUES (@p0, @p1, 100, 1), (@p0, @p1, 100, 2)", id, Now)
        baza.Izvrsi("INSERT INTO FakturaDostavnice (IDFaktura, IDDostavnica, rbr) VALUES (@p0, 1, 1), (@p0, 2, 2)", id)
        Dim lista As New Fakture(0)
        lista.PopuniPartnerDuguje(partnerID)
        Dim red As DataRow = lista.Tablica.Select("ID = " & id.ToString).Single
        Assert.Equal({200D, 200D}, {CDec(red("PlacenoIznos")), CDec(red("RUC"))})
    End Sub

    <Fact>
    Public Sub PartnerDuguje_MaloprodajniRacunUzimaSvojERacunIRatu()
        Dim id As Integer
        Using f As New NovaFaktura(0, 1, 1)
            f.Partner = partnerID
            DodajUslugu(f.Tablica, 1D)
            Assert.True(f.SpremiFakturu(New Integer(10) {}))
            id = f.IDFakture
        End Using
        ' A wholesale invoice's e-invoice and instalment (type 1) under the same ID, and the retail one's own (type 2).
        baza.Izvrsi("INSERT INTO ERacuni (VrstaDokumenta, ElectronicID, StatusDokumenta, DatumObrade, FileName, IDDokument) VALUES (1, 'V', 30, @p1, 'v.xml', @p0), (2, 'M', 40, @p1, 'm.xml', @p0)", id, Now)
        baza.Izvrsi("INSERT INTO Rate (ID, IDProdajaRate, Rata, DatumZadan, IDDokument, Iznos, VrstaDokumenta) VALUES (4, 1, 1, @p1, @p0, 10, 1), (5, 1, 1, @p1, @p0, 10, 2)", id, Now)
        Dim lista As New Fakture(1)
        lista.PopuniPartnerDuguje(partnerID)
        Dim red As DataRow = lista.Tablica.Select("ID = " & id.ToString).Single
        ' The retail list picks the type-2 rows: e-invoice "M", whose status 40 reads
        ' "Dostavljen", and instalment 5.
        Assert.Equal({"M", "Dostavljen", "5"}, {red("ElectronicID").ToString, red("ERacunStatus").ToString, red("IDRate").ToString})
        ' The retail list itself takes the same three.
        Dim maloprodaja As New Fakture(1)
        red = maloprodaja.Popuni(id)
        Assert.Equal({"M", "Dostavljen", "5"}, {red("ElectronicID").ToString, red("ERacunStatus").ToString, red("IDRate").ToString})
    End Sub

    <Fact>
    Public Sub ProdajaNaRate_NoviDatum_PomicePrvuRatu()
        ' A 300 sale in three instalments; changing the date moves the first instalment and keeps
        ' the monthly spacing of the rest.
        Using rate As New NovaProdajaRate(New Date(2024, 1, 10), 300D, 0)
            rate.BrojRata = 3
            rate.Datum = New Date(2024, 2, 10)
            Assert.Equal(New Date(2024, 2, 10), CDate(rate.TablaRate.Rows(0)("Datum")))
            Assert.Equal(New Date(2024, 3, 10), CDate(rate.TablaRate.Rows(1)("Datum")))
        End Using
    End Sub

    <Fact>
    Public Sub Racun_BezProdajeNaRate_SeStvara()
        Assert.Empty(TestBaza.Poruke(
            Sub()
                ' Without an instalment sale, the invoice starts with no lines and shows no
                ' messages.
                Using f As New NovaFaktura(False, 0, 0, 0, 0)
                    Assert.Equal(0, f.Tablica.Rows.Count)
                End Using
            End Sub))
    End Sub

End Class
