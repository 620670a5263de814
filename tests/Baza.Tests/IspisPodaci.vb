Imports System.IO

''' <summary>
''' The print and export tests' data: a partner, an article and invoices written into the test
''' database as the program stores them, and the means to read the exported files back.
''' </summary>
Friend Module IspisPodaci

    Friend Sub UpisiPartnera(ByVal baza As TestBaza, ByVal id As Integer, ByVal naziv As String)
        baza.Izvrsi("INSERT INTO Partneri (ID, Naziv, Adresa, Posta, Mjesto, OIB, MB, Drzava, Rabat) VALUES (@p0, @p1, 'Ilica 1', '10000', 'Zagreb', '12345678901', '0123456', 'Hrvatska', 0)", id, naziv)
    End Sub

    Friend Sub UpisiArtikal(ByVal baza As TestBaza, ByVal id As Integer, ByVal sifra As String, ByVal naziv As String, ByVal nabCijena As Decimal, ByVal cijena As Decimal)
        baza.Izvrsi("INSERT INTO Artikli (ID, Sifra, Naziv, Kataloski, NabCijena, Cijena, TBP, Mjera, Grupa, Kolicina, PocetnoStanje, IDSkladiste) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 0, 0, 0, 0, 0, 0)", id, sifra, naziv, "KAT-" & sifra, nabCijena, cijena)
    End Sub

    ''' <summary>A supplier's invoice from partner 1 of one goods line: kolicina × nabCijena net and 25% tax, as the entry stores it.</summary>
    Friend Sub UpisiUlazniRacun(ByVal baza As TestBaza, ByVal id As Integer, ByVal datum As Date, ByVal artikal As Integer, ByVal kolicina As Decimal, ByVal nabCijena As Decimal)
        Dim neto As Decimal = kolicina * nabCijena
        Dim porez As Decimal = Math.Round(neto * 0.25D, 2)
        baza.Izvrsi("INSERT INTO UFakture (ID, Broj, Datum, Partner, Ukupno, Porez, Sveukupno, Odgoda, storno, Placeno) VALUES (@p0, @p0, @p1, 1, @p2, @p3, @p4, 15, 0, 0)", id, datum, neto, porez, neto + porez)
        baza.Izvrsi("INSERT INTO UFaktureArtikli (IDUFaktura, artikal, IDArtikal, rbr, Mjera, Sifra, Naziv, Kolicina, Kupovna, NabCijena, Rabat, PorezNabava, PorezStopaNabava, tbp) " &
                    "SELECT @p0, 1, ID, 1, 0, Sifra, Naziv, @p1, @p2, @p2, 0, @p3, 25, 0 FROM Artikli WHERE ID = @p4", id, kolicina, nabCijena, porez, artikal)
    End Sub

    ''' <summary>
    ''' An invoice of one goods line with 25% tax: kolicina × cijena net, its tax and the gross total,
    ''' with its tax summary, in the wholesale tables or the retail ones (malo), as NovaFaktura stores them.
    ''' </summary>
    Friend Sub UpisiRacun(ByVal baza As TestBaza, ByVal id As Integer, ByVal broj As Integer, ByVal datum As Date, ByVal partner As Integer, ByVal artikal As Integer, ByVal kolicina As Decimal, ByVal cijena As Decimal, Optional ByVal malo As Boolean = False, Optional ByVal nabCijena As Decimal = 0, Optional ByVal placeno As Integer = 0)
        Dim neto As Decimal = kolicina * cijena
        Dim porez As Decimal = Math.Round(neto * 0.25D, 2)
        Dim tablica As String = If(malo, "FaktureMalo", "Fakture")
        Dim tablicaArtikli As String = If(malo, "FakturaArtikliMalo", "FakturaArtikli")
        baza.Izvrsi("INSERT INTO " & tablica & " (ID, Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, Odgoda, storno, IDNacPlac, Skonto, Prolazna, IspisJezik, Placeno, Model, PozivBroj) " &
                    "VALUES (@p0, @p1, @p2, @p3, @p4, 0, @p4, @p5, @p6, 15, 0, 0, 0, 0, 0, @p7, '00', @p8)", id, broj, datum, partner, neto, porez, neto + porez, placeno, broj.ToString & "-" & datum.Year.ToString)
        baza.Izvrsi("INSERT INTO " & tablicaArtikli & " (IDFaktura, artikal, IDArtikal, rbr, Mjera, Sifra, Naziv, Kolicina, NabCijena, Cijena, RabatPosto, Rabat, Skonto, SkontoPosto, PorezStopa, PorezIznos, Ukupno, TBP, CijenaNabava) " &
                    "SELECT @p0, 1, ID, 1, 0, Sifra, Naziv, @p1, @p2, @p2, 0, 0, 0, 0, 25, @p3, @p4, 0, @p5 FROM Artikli WHERE ID = @p6", id, kolicina, cijena, porez, neto + porez, nabCijena, artikal)
        baza.Izvrsi("INSERT INTO " & tablica & "Porezi (IDFaktura, IDPorez, Stopa, Osnovica, Iznos) VALUES (@p0, 0, 25, @p1, @p2)", id, neto, porez)
    End Sub

    ''' <summary>An offer of one goods line with 25% tax, as NovaPonuda stores it.</summary>
    Friend Sub UpisiPonudu(ByVal baza As TestBaza, ByVal id As Integer, ByVal broj As Integer, ByVal datum As Date, ByVal partner As Integer, ByVal artikal As Integer, ByVal kolicina As Decimal, ByVal cijena As Decimal)
        Dim neto As Decimal = kolicina * cijena
        Dim porez As Decimal = Math.Round(neto * 0.25D, 2)
        baza.Izvrsi("INSERT INTO Ponude (ID, Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, Odgoda, storno, Skonto, Prolazna, IspisJezik) VALUES (@p0, @p1, @p2, @p3, @p4, 0, @p4, @p5, @p6, 15, 0, 0, 0, 0)", id, broj, datum, partner, neto, porez, neto + porez)
        baza.Izvrsi("INSERT INTO PonudaArtikli (IDPonuda, artikal, IDArtikal, rbr, Mjera, Sifra, Naziv, Kolicina, NabCijena, Cijena, RabatPosto, Rabat, Skonto, SkontoPosto, PorezStopa, PorezIznos, Ukupno, TBP, CijenaNabava) " &
                    "SELECT @p0, 1, ID, 1, 0, Sifra, Naziv, @p1, @p2, @p2, 0, 0, 0, 0, 25, @p3, @p4, 0, NabCijena FROM Artikli WHERE ID = @p5", id, kolicina, cijena, porez, neto + porez, artikal)
        baza.Izvrsi("INSERT INTO PonudePorezi (IDPonuda, IDPorez, Stopa, Osnovica, Iznos) VALUES (@p0, 0, 25, @p1, @p2)", id, neto, porez)
    End Sub

    ''' <summary>
    ''' The tests' starting data: partner 1, article A-001 (purchase 30, sale 50) and wholesale
    ''' invoice 1, no. 7 of 10 March 2026, for two of them (100 + 25% tax = 125); kGlavna loaded
    ''' and the four print templates loaded by the start's own code.
    ''' </summary>
    Friend Sub PocetniPodaci(ByVal baza As TestBaza)
        bOpcijeTvrtka.NazivTvrtke = "Moja Tvrtka d.o.o."
        bOpcijeTvrtka.Adresa = "Glavna 5"
        bOpcijeTvrtka.Posta = "21000"
        bOpcijeTvrtka.Sjediste = "Split"
        bOpcijeTvrtka.OIB = "98765432109"
        UpisiPartnera(baza, 1, "Kupac Jedan d.o.o.")
        UpisiArtikal(baza, 1, "A-001", "Vijak M8", 30D, 50D)
        UpisiRacun(baza, 1, 7, New Date(2026, 3, 10), 1, 1, 2D, 50D, nabCijena:=30D)
        baza.UcitajGlavnu()
        Pokretanje.UcitajPredloske()
    End Sub

    ''' <summary>The text of a PDF file, as poppler's pdftotext reads it (laid out, or with each word's box for -bbox).</summary>
    Friend Function PdfTekst(ByVal datoteka As String, Optional ByVal nacin As String = "-layout") As String
        Dim psi As New ProcessStartInfo("pdftotext", nacin & " """ & datoteka & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(psi)
            Dim tekst As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return tekst
        End Using
    End Function

    ''' <summary>The machine's default printer's settings (a CUPS PDF printer here), as the program hands them to the exports.</summary>
    Friend Function Pisac() As System.Drawing.Printing.PrinterSettings
        Return New System.Drawing.Printing.PrinterSettings()
    End Function

    ''' <summary>An amount as the exports print it (FormatNumber, two decimals).</summary>
    Friend Function Iznos(ByVal d As Decimal) As String
        Return FormatNumber(d, 2)
    End Function

End Module
