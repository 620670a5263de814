Imports System.IO

''' <summary>
''' Print data and their PDF/RTF exports: Printanje loads a document or a book into its tables and
''' Exporter writes them; the files are read back.
''' </summary>
Public Class IspisTests
    Implements IDisposable

    Private ReadOnly baza As New TestBaza

    Public Sub New()
        PocetniPodaci(baza)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        baza.Dispose()
    End Sub

    <Fact>
    Public Sub Racun_UPdfIRtf_NosiBrojPartneraStavkuIZbroj()
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja)
        Assert.Equal(1, ispis.Tablica.Rows.Count)
        Assert.Equal(1, ispis.TablicaArtikli.Rows.Count)

        Dim pdf As String = Path.Combine(baza.Folder, "racun.pdf")
        Dim rtf As String = Path.Combine(baza.Folder, "racun.rtf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportFakture(pdf, 0, Enumi.iSustav.Veleprodaja, True, 0, False, Pisac(), ispis, False))
            Assert.True(izvoz.ExportFakture(rtf, 1, Enumi.iSustav.Veleprodaja, True, 0, False, Pisac(), ispis, False))
        End Using

        ' The RTF writes č and the euro sign as \u escapes; the number, names and amounts stand plain.
        For Each tekst In {PdfTekst(pdf), File.ReadAllText(rtf)}
            Assert.Contains("UN br. 7", tekst)
            Assert.Contains("Kupac Jedan d.o.o.", tekst)
            Assert.Contains("Vijak M8", tekst)
            Assert.Contains(Iznos(100D), tekst)
            Assert.Contains(Iznos(125D), tekst)
        Next
    End Sub

    ''' <summary>The lines of the HUB-3 barcode in a PDF, read back from its image as poppler's pdfimages gives it.</summary>
    Private Function Barkod(ByVal pdf As String) As String()
        Process.Start(New ProcessStartInfo("pdfimages", "-png """ & pdf & """ """ & pdf & """") With {.UseShellExecute = False}).WaitForExit()
        Using slika As New Drawing.Bitmap(Directory.GetFiles(baza.Folder, Path.GetFileName(pdf) & "*.png").Single())
            Return BarkodTests.Procitaj(slika).Split(ChrW(10))
        End Using
    End Function

    <Fact>
    Public Sub RacunIPredujam_UPdf_BarkodHUB3SHrvatskimSlovimaIMjestomPlatitelja()
        bOpcijeTvrtka.IBAN = "HR1210010051863000160"
        bPredlozakFaktura.PDFBarcode = True
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja)
        Dim pdf As String = Path.Combine(baza.Folder, "racun.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportFakture(pdf, 0, Enumi.iSustav.Veleprodaja, True, 0, True, Pisac(), ispis, False))
        End Using
        Dim redovi As String() = Barkod(pdf)
        Assert.Equal("10000 Zagreb", redovi(5))
        Assert.StartsWith("RAČUN br. 7", redovi(13))

        ' An advance invoice on an offer, printed with the same template.
        UpisiPonudu(baza, 1, 3, New Date(2026, 3, 9), 1, 1, 2D, 50D)
        Dim idAvansa As Integer
        Using a As New NovaAvansniRacun(1)
            a.NacinPlacanja = 0
            a.Uplata = 100D
            Assert.True(a.SpremiRacun())
            idAvansa = a.IDAvansRacun
        End Using
        ispis.AvansniRacuni(False, True, {idAvansa})
        pdf = Path.Combine(baza.Folder, "predujam.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportFakturePredujam(pdf, 0, False, True, 0, True, Pisac(), ispis, bPredlozakFaktura, False))
        End Using
        redovi = Barkod(pdf)
        Assert.Equal("10000 Zagreb", redovi(5))
        Assert.StartsWith("RAČUN ZA PRIMLJENI PREDUJAM br. 1", redovi(13))
    End Sub

    <Fact>
    Public Sub RacunIPredujam_UPdfPolozeno_TablicaUnutarMarginaPredloska()
        ' Landscape with the template's own margins of 3 cm a side: nothing may run past 3 cm from the right edge.
        bPredlozakFaktura.DocumentOrientation = Tipovi.Class1.PredlozakOrientation.Landscape
        bPredlozakFaktura.FakturaMargine = False
        bPredlozakFaktura.FakturaMargineLijevo = 3D
        bPredlozakFaktura.FakturaMargineDesno = 3D
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja)
        Dim pdf As String = Path.Combine(baza.Folder, "racun.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportFakture(pdf, 0, Enumi.iSustav.Veleprodaja, True, 0, False, Pisac(), ispis, False))
        End Using
        ' An advance invoice on an offer, printed with the same template.
        UpisiPonudu(baza, 1, 3, New Date(2026, 3, 9), 1, 1, 2D, 50D)
        Using a As New NovaAvansniRacun(1)
            a.NacinPlacanja = 0
            a.Uplata = 100D
            Assert.True(a.SpremiRacun())
            Dim predujam As New Printanje
            predujam.AvansniRacuni(False, True, {a.IDAvansRacun})
            Using izvoz As New Exporter
                Assert.True(izvoz.ExportFakturePredujam(Path.Combine(baza.Folder, "predujam.pdf"), 0, False, True, 0, False, Pisac(), predujam, bPredlozakFaktura, False))
            End Using
        End Using
        For Each datoteka In {pdf, Path.Combine(baza.Folder, "predujam.pdf")}
            Dim html As String = PdfTekst(datoteka, "-bbox")
            Dim sirina As Double = Double.Parse(Text.RegularExpressions.Regex.Match(html, "<page width=""([0-9.]+)""").Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
            Dim desno As Double = Text.RegularExpressions.Regex.Matches(html, "xMax=""([0-9.]+)""").Cast(Of Text.RegularExpressions.Match).Max(Function(m) Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture))
            Assert.True(sirina > 800, "landscape A4")
            Assert.True(desno <= sirina - 3 / 2.54 * 72 + 1, Path.GetFileName(datoteka) & ": text ends at " & desno & " pt of " & sirina)
            Assert.Contains(Iznos(100D), PdfTekst(datoteka))
        Next
    End Sub

    <Fact>
    Public Sub RacunUDolarima_NacinTri_RabatRetkaPoTecajuJedinice()
        ' Dollars at 750 per 100 (7.50 a dollar); the line of two has a discount of 5.00 a piece.
        baza.Izvrsi("UPDATE Fakture SET IDValuta = 2, Tecaj = 750, Jedinica = 100 WHERE ID = 1")
        baza.Izvrsi("UPDATE FakturaArtikli SET Rabat = 5 WHERE IDFaktura = 1")
        bOpcijeOperater.InozemniValutaZadano = True
        bOpcijeOperater.InozemniPitajValutaNacin = 3
        bPredlozakFaktura.RedosljedKolona.Single(Function(k) k.NazivKolone = "Rabat").Vidljiva = True
        bPredlozakFaktura.RedosljedKolona.Single(Function(k) k.NazivKolone = "CijenaRabat").Vidljiva = False
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(True, True, {1}, Enumi.iSustav.Veleprodaja)
        Dim pdf As String = Path.Combine(baza.Folder, "racun.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportFakture(pdf, 0, Enumi.iSustav.Veleprodaja, True, 0, False, Pisac(), ispis, False))
        End Using
        ' The line's discount of 10.00 is 1.33 dollars under it.
        Assert.Contains(Iznos(1.33D) & " $", PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub Predujmovi_NacinTri_DolarNePrelaziNaSljedeciUOsnovnojValuti()
        ' Two advance invoices on one offer printed together: the first in dollars at 7.50, the second in euros.
        UpisiPonudu(baza, 1, 3, New Date(2026, 3, 9), 1, 1, 2D, 50D)
        Dim idovi As New List(Of Integer)
        For i = 1 To 2
            Using a As New NovaAvansniRacun(1)
                a.NacinPlacanja = 0
                a.Uplata = 100D
                Assert.True(a.SpremiRacun())
                idovi.Add(a.IDAvansRacun)
            End Using
        Next
        baza.Izvrsi("UPDATE AvansRacun SET IDValuta = 2, Tecaj = 7.5, Jedinica = 1 WHERE ID = @p0", idovi(0))
        bOpcijeOperater.InozemniValutaZadano = True
        bOpcijeOperater.InozemniPitajValutaNacin = 3
        Dim ispis As New Printanje
        ispis.AvansniRacuni(True, True, idovi.ToArray)
        Dim pdf As String = Path.Combine(baza.Folder, "predujmovi.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportFakturePredujam(pdf, 0, False, True, 0, False, Pisac(), ispis, bPredlozakFaktura, False))
        End Using
        ' The rate line and the dollar totals belong to the first page only.
        Dim stranice As String() = PdfTekst(pdf).Split(ChrW(12))
        Assert.Contains("Tečaj: " & FormatNumber(7.5D, 6), stranice(0))
        Assert.DoesNotContain("Tečaj", stranice(1))
    End Sub

    <Fact>
    Public Sub Racuni_BezJezikaPaEngleski_DrugiUSvomJeziku()
        Using cn As New SQLite.SQLiteConnection(baza.Opcije.ConnectionStringJezici)
            cn.Open()
            Using cmd As New SQLite.SQLiteCommand("INSERT INTO Jezici (ID, Naziv, Osnovni) VALUES (1, 'Hrvatski', 1), (2, 'English', 0); " &
                                                  "INSERT INTO JeziciTekst (IDJezik, Naziv, Tekst) VALUES (2, 'BrojRacuna', 'INVOICE no. ')", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Invoice 1 has no print language; invoice 2 is to be printed in English.
        UpisiRacun(baza, 2, 8, New Date(2026, 3, 11), 1, 1, 1D, 50D)
        baza.Izvrsi("UPDATE Fakture SET IspisJezik = 2 WHERE ID = 2")
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(False, True, {1, 2}, Enumi.iSustav.Veleprodaja)
        Dim pdf As String = Path.Combine(baza.Folder, "racuni.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportFakture(pdf, 0, Enumi.iSustav.Veleprodaja, False, 0, False, Pisac(), ispis, False))
        End Using
        Dim stranice As String() = PdfTekst(pdf).Split(ChrW(12))
        Assert.Contains("UN br. 7", stranice(0))
        Assert.Contains("INVOICE no. 8", stranice(1))
    End Sub

    <Fact>
    Public Sub Racun_StavkaNosiKataloskiBrojArtikla()
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja)
        Assert.Equal("KAT-A-001", ispis.TablicaArtikli.Rows(0)("Kataloski"))
    End Sub

    <Fact>
    Public Sub RacunZaExcel_NabavnaCijenaIzArtikla()
        baza.Izvrsi("UPDATE Artikli SET NabCijena = 33 WHERE ID = 1")
        Dim ispis As New Printanje
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja, True)
        Assert.Equal(33D, CDec(ispis.TablicaArtikli.Rows(0)("NabCijena")))
        ' Printed, not for Excel, the line keeps the purchase price it was sold with.
        ispis.IzlazniRacuni(False, True, {1}, Enumi.iSustav.Veleprodaja, False)
        Assert.Equal(30D, CDec(ispis.TablicaArtikli.Rows(0)("NabCijena")))
    End Sub

    <Fact>
    Public Sub Ponuda_UPdf_SaZaglavljemIPodnozjemPredloskaPonude()
        UpisiPonudu(baza, 1, 3, New Date(2026, 3, 9), 1, 1, 2D, 50D)
        bOpcijeTvrtka.MBS = "080000001"
        bPredlozakPonuda.PonudaFooterMBS = True
        bPredlozakPonuda.PonudaFooterAdresa = True
        Dim ispis As New Printanje
        ispis.Ponude(False, True, {1})
        Dim pdf As String = Path.Combine(baza.Folder, "ponuda.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportPonude(pdf, 0, True, 0, False, Pisac(), ispis, False))
        End Using
        Dim tekst As String = PdfTekst(pdf)
        Assert.Contains("Kupac Jedan d.o.o.", tekst)
        Assert.Contains("Vijak M8", tekst)
        Assert.Contains(Iznos(125D), tekst)
        ' The header names the company; the footer line its address and its registration number (MBS).
        Assert.Contains("Moja Tvrtka d.o.o.", tekst)
        Assert.Contains("Glavna 5", tekst)
        Assert.Contains("MBS: 080000001", tekst)
    End Sub

    <Fact>
    Public Sub PonudaMaloprodajnaUDolarima_NacinTri_SestStupaca_UkupnoUOsnovnojValuti()
        ' Dollars at 750 per 100 (7.50 a dollar), printed retail with both currencies in a table of six columns.
        UpisiPonudu(baza, 1, 3, New Date(2026, 3, 9), 1, 1, 2D, 50D)
        baza.Izvrsi("UPDATE Ponude SET IDValuta = 2, Tecaj = 750, Jedinica = 100 WHERE ID = 1")
        bOpcijeOperater.InozemniValutaZadano = True
        bOpcijeOperater.InozemniPitajValutaNacin = 3
        bPredlozakPonuda.PonudeIspisMaloprodaja = True
        Dim stupci As String() = {"RedniBroj", "Sifra", "Naziv", "Kolicina", "Cijena", "Iznos"}
        For Each k In bPredlozakPonuda.RedosljedKolona
            k.Vidljiva = stupci.Contains(k.NazivKolone)
        Next
        Dim ispis As New Printanje
        ispis.Ponude(True, True, {1})
        Dim pdf As String = Path.Combine(baza.Folder, "ponuda.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportPonude(pdf, 0, True, 0, False, Pisac(), ispis, False))
        End Using
        ' The total of 125.00 in euros stands beside its 16.67 dollars.
        Assert.Matches(Iznos(16.67D) & " \$ +" & Iznos(125D), PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub Otpremnica_UPdf_StupacIznosNosiSvojNaslov()
        baza.Izvrsi("INSERT INTO Dostavnice (ID, Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno) VALUES (1, 4, @p0, 1, 100, 0, 100, 25, 125, 0)", New Date(2026, 3, 6))
        baza.Izvrsi("INSERT INTO DostavnicaArtikli (IDDostavnica, artikal, IDArtikal, rbr, Mjera, Sifra, Naziv, Kolicina, NabCijena, Cijena, RabatPosto, Rabat, PorezStopa, PorezIznos, Ukupno, TBP) " &
                    "VALUES (1, 1, 1, 1, 0, 'A-001', 'Vijak M8', 2, 50, 50, 0, 0, 25, 25, 125, 0)")
        Dim ispis As New Printanje
        ispis.OtpremniceKupcu({1}, Enumi.iSustav.Veleprodaja)
        Dim pdf As String = Path.Combine(baza.Folder, "otpremnica.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportDostavnice(pdf, 0, Enumi.iSustav.Veleprodaja, Pisac(), ispis, False))
        End Using
        Dim tekst As String = PdfTekst(pdf)
        Assert.Contains("Vijak M8", tekst)
        Assert.Contains("Iznos", tekst)
        Assert.DoesNotContain("PDV %", tekst)
    End Sub

    <Fact>
    Public Sub PovratnicaKupca_UPdf_NosiJedinicuMjere()
        baza.Izvrsi("INSERT INTO PovratKupcima (ID, Broj, Datum, Partner, storno, NabavaUkupno, ProdajaUkupno, Ukupno, Porez, Sveukupno) VALUES (1, 1, @p0, 1, 0, 30, 50, 50, 12.5, 62.5)", New Date(2026, 3, 4))
        baza.Izvrsi("INSERT INTO PovratKupciArtikli (IDPovrat, IDArtikal, Sifra, Naziv, Kolicina, NabCijena, ProdCijena, rbr, Mjera) VALUES (1, 1, 'A-001', 'Vijak M8', 1, 30, 50, 1, 0)")
        Dim ispis As New Printanje
        ispis.PovratniceKupaca({1})
        Dim pdf As String = Path.Combine(baza.Folder, "povrat.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportPovratniceKupcu(pdf, 0, Pisac(), ispis, False, False))
        End Using
        Dim tekst As String = PdfTekst(pdf)
        Assert.Contains("Kupac Jedan d.o.o.", tekst)
        Assert.Contains("Vijak M8", tekst)
        ' The line's unit comes from the table's Mjera column, whatever the language calls it.
        Assert.Contains("KOM", tekst)
    End Sub

    <Fact>
    Public Sub KnjigaIRA_UPdf()
        Dim ispis As New Printanje
        ' Its fourth argument (Fifo) picks the wholesale invoices.
        ispis.IRA(New Date(2026, 3, 1), New Date(2026, 3, 31), True, True, False, 0, String.Empty)
        Dim pdf As String = Path.Combine(baza.Folder, "ira.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportIRA(pdf, 0, New Date(2026, 3, 1), New Date(2026, 3, 31), Enumi.iSustav.Veleprodaja, True, True, True, Pisac(), ispis, False))
        End Using
        ' The book's row: the partner, its OIB, the total and the 25% rate's base and tax.
        Dim tekst As String = PdfTekst(pdf)
        Assert.Contains("KNJIGA IZDANIH (IZLAZNIH) RA", tekst)
        Assert.Contains("Kupac Jedan", tekst)
        Assert.Contains("12345678901", tekst)
        Assert.Contains(Iznos(125D), tekst)
        Assert.Contains(Iznos(100D), tekst)
        Assert.Contains(Iznos(25D), tekst)
    End Sub

    <Fact>
    Public Sub PopisPartnera_UPdf()
        Dim pdf As String = Path.Combine(baza.Folder, "partneri.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportPartneri(pdf, 0, "Naziv", Pisac()))
        End Using
        Assert.Contains("Kupac Jedan d.o.o.", PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub KarticePartnera_FilterPlacenihUPodacimaIPdf()
        UpisiRacun(baza, 2, 8, New Date(2026, 3, 11), 1, 1, 4D, 50D, placeno:=1)
        Dim ispis As New Printanje
        ispis.KarticePartnera({1}, New Date(2026, 3, 1), New Date(2026, 3, 31), True, FilterPlacanjeMogucnosti.Placeno, String.Empty)
        Dim placeni = ispis.TablicaArtikli.Select("Placeno > 0")
        Assert.Single(placeni)
        Assert.Equal(250D, CDec(placeni(0)("Ukupno")))

        Dim pdf As String = Path.Combine(baza.Folder, "kartice.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportKarticePartnera(pdf, 0, New Date(2026, 3, 1), New Date(2026, 3, 31), True, True, FilterPlacanjeMogucnosti.Placeno, Pisac(), ispis))
        End Using
        Dim tekst As String = PdfTekst(pdf)
        Assert.Contains("Kupac Jedan d.o.o.", tekst)
        Assert.Contains(Iznos(250D), tekst)
        Assert.DoesNotContain(Iznos(125D), tekst)
    End Sub

    <Fact>
    Public Sub KarticePartnera_FilterSIliURazdobljuSamoPartneriSRacunima()
        ' Partner 2 has no invoice in March, so the dated cards list partner 1 alone.
        UpisiPartnera(baza, 2, "Kupac Dva d.o.o.")
        Dim ispis As New Printanje
        ispis.KarticePartnera(Nothing, New Date(2026, 3, 1), New Date(2026, 3, 31), False, FilterPlacanjeMogucnosti.PlacenoObaTipa, "ID = 2 OR ID = 1")
        Assert.Equal({1}, ispis.Tablica.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())
        ' The debt book takes the same filter in front of its invoice test.
        ispis.KnjigaDugovanja(False, "ID = 2 OR ID = 1", True, False, New Date(2026, 3, 1), New Date(2026, 3, 31), False)
        Assert.Equal({1}, ispis.Tablica.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())
    End Sub

    <Fact>
    Public Sub KnjigaIRA_RacunNaPrviDanRazdobljaUIspisu()
        ' Invoice no. 7 is dated 10 March at midnight, the period's first day.
        Dim ispis As New Printanje
        ispis.IRA(New Date(2026, 3, 10), New Date(2026, 3, 31), True, True, False, 0, String.Empty)
        Dim pdf As String = Path.Combine(baza.Folder, "ira.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportIRA(pdf, 0, New Date(2026, 3, 10), New Date(2026, 3, 31), Enumi.iSustav.Veleprodaja, True, True, True, Pisac(), ispis, False))
        End Using
        Dim tekst As String = PdfTekst(pdf)
        Assert.Contains("Kupac Jedan", tekst)
        Assert.Contains(Iznos(125D), tekst)
    End Sub

    <Fact>
    Public Sub KnjigaKPI_DonosUkljucujeRacunOdPrvogSijecnja()
        ' An invoice of 1 January (100 + 25) is carried forward into March's book: the year's
        ' total of receipts with tax is 125 + 125 = 250.
        UpisiRacun(baza, 2, 1, New Date(2026, 1, 1), 1, 1, 2D, 50D)
        Dim ispis As New Printanje
        ispis.KPI(New Date(2026, 3, 1), New Date(2026, 3, 31), True)
        Dim pdf As String = Path.Combine(baza.Folder, "kpi.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportKPI(pdf, 0, New Date(2026, 3, 1), New Date(2026, 3, 31), True, True, True, Pisac(), ispis))
        End Using
        Assert.Contains(Iznos(250D), PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub RobnoStanje_BezArtikala_UPdf()
        ' A company with no articles yet: the start loads its empty article list.
        baza.Izvrsi("DELETE FROM Artikli")
        kGlavna.Dispose()
        baza.UcitajGlavnu()
        Dim ispis As New Printanje
        ispis.IzvjestajiRobnoStanje(New Date(2026, 3, 1), New Date(2026, 3, 31))
        Assert.Equal(0, ispis.Tablica.Rows.Count)
        Dim pdf As String = Path.Combine(baza.Folder, "stanje.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportRobnoStanje(pdf, 0, New Date(2026, 3, 1), New Date(2026, 3, 31), False, Pisac(), ispis))
        End Using
        Assert.True(File.Exists(pdf))
    End Sub

    <Fact>
    Public Sub Otpremnica_UPdf_BrojPoPrilagodjenojNumeraciji()
        baza.Izvrsi("INSERT INTO Dostavnice (ID, Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno) VALUES (1, 4, @p0, 1, 100, 0, 100, 25, 125, 0)", New Date(2026, 3, 6))
        bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.CustomString
        bOpcijeTvrtka.NumeriranjeCustomString = "<BB>-<M>-<D>"
        Dim ispis As New Printanje
        ispis.OtpremniceKupcu({1}, Enumi.iSustav.Veleprodaja)
        Dim pdf As String = Path.Combine(baza.Folder, "otpremnica.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportDostavnice(pdf, 0, Enumi.iSustav.Veleprodaja, Pisac(), ispis, False))
        End Using
        ' Two B's pad the number to two digits; one-letter month and day give their plain numbers.
        Assert.Contains("04-3-6", PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub PopisPartnera_UPdf_DrugiTelefonBezPrvogBezZareza()
        baza.Izvrsi("UPDATE Partneri SET Tel1 = '01 555 666' WHERE ID = 1")
        kGlavna.MrezaPopuniPartnere()
        Dim pdf As String = Path.Combine(baza.Folder, "partneri.pdf")
        Using izvoz As New Exporter
            Assert.True(izvoz.ExportPartneri(pdf, 0, "Naziv", Pisac()))
        End Using
        Assert.Contains("Telefon : 01 555 666", PdfTekst(pdf))
    End Sub

    <Fact>
    Public Sub RobnoStanje_DvaJednakaRacunaNaPrviDan_IzlazObaju()
        ' A second sale of two on 10 March, the period's first day, like invoice no. 7.
        UpisiRacun(baza, 2, 8, New Date(2026, 3, 10), 1, 1, 2D, 50D, nabCijena:=30D)
        Dim ispis As New Printanje
        ispis.IzvjestajiRobnoStanje(New Date(2026, 3, 10), New Date(2026, 3, 31))
        Assert.Equal(4D, CDec(ispis.Tablica.Select("Sifra = 'A-001'")(0)("Izlaz")))
    End Sub

    <Fact>
    Public Sub BlagajnickiIzvjestaj_JednakiIznosiIzObjeTabliceUDanu()
        ' A retail invoice of the same day, payment method and total as invoice no. 7.
        UpisiRacun(baza, 2, 1, New Date(2026, 3, 10), 1, 1, 2D, 50D, malo:=True)
        Dim ispis As New Printanje
        ispis.BlagajnickiIzvjestaj(New Date(2026, 3, 1), New Date(2026, 3, 31))
        Assert.Equal(250D, CDec(ispis.Tablica.Rows.Cast(Of DataRow).Single()("Ukupno")))
    End Sub

    <Fact>
    Public Sub KnjigaIRA_StorniraniRacunDobivaNegativniRedak()
        baza.Izvrsi("UPDATE Fakture SET storno = 1 WHERE ID = 1")
        Dim ispis As New Printanje
        ispis.IRA(New Date(2026, 3, 1), New Date(2026, 3, 31), True, True, False, 0, String.Empty)
        Assert.Equal({125D, -125D}, ispis.Tablica.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("IznosUkupno"))).ToArray())
    End Sub

    <Fact>
    Public Sub Racuni_NepostojeciIDNeZaustavljaIspisOstalih()
        Dim ispis As New Printanje
        Dim poruke = TestBaza.Poruke(Sub() ispis.IzlazniRacuni(False, True, {99, 1}, Enumi.iSustav.Veleprodaja))
        Assert.Empty(poruke)
        Assert.Equal(1, ispis.Tablica.Rows.Count)
        Assert.Equal(1, ispis.TablicaArtikli.Rows.Count)
    End Sub

    <Fact>
    Public Sub ProdanaRoba_ArtikalBezProdaneKolicineNeSkracujeIzvjestaj()
        ' A credit note takes back the two pieces of invoice 1; another article is sold after it.
        UpisiRacun(baza, 2, 8, New Date(2026, 3, 11), 1, 1, -2D, 50D)
        UpisiArtikal(baza, 2, "B-002", "Matica M8", 5D, 10D)
        UpisiRacun(baza, 3, 9, New Date(2026, 3, 12), 1, 2, 3D, 10D)
        Dim ispis As New Printanje
        Assert.Empty(TestBaza.Poruke(Sub() ispis.ProdanaRoba(New Date(2026, 3, 1), New Date(2026, 3, 31), True)))
        Assert.Equal(2, ispis.Tablica.Rows.Count)
        Assert.Equal(10D, CDec(ispis.Tablica.Select("Sifra = 'B-002'").Single()("Cijena")))
    End Sub

    <Fact>
    Public Sub KarticaArtikla_PocetnoStanjeIzZadnjeInventurePrijeRazdoblja()
        baza.Izvrsi("INSERT INTO Inventure (ID, Broj, Datum, Zakljucena) VALUES (1, 1, @p0, 1), (2, 2, @p1, 1)", New Date(2026, 1, 5), New Date(2026, 2, 5))
        baza.Izvrsi("INSERT INTO InventureArtikli (IDInventure, IDArtikal, KolicinaStara, KolicinaNova, NabCijena, ProdCijena, rbr) VALUES (1, 1, 0, 10, 30, 50, 1), (2, 1, 10, 20, 30, 50, 1)")
        Dim ispis As New Printanje
        ispis.IzvjestajiKarticeArtikala({1}, New Date(2026, 3, 1), New Date(2026, 3, 31), False, True)
        Assert.Equal(20D, CDec(ispis.Tablica.Rows(0)("Pocetno")))
    End Sub

    <Fact>
    Public Sub KarticaArtikla_FifoIzlazVeciOdZaliheZadrzavaCijeluKolicinu()
        ' Five pieces received in two lots; eight sold, two on invoice 1 and six on invoice 2.
        UpisiUlazniRacun(baza, 1, New Date(2026, 2, 1), 1, 3D, 30D)
        UpisiUlazniRacun(baza, 2, New Date(2026, 2, 5), 1, 2D, 40D)
        UpisiRacun(baza, 2, 8, New Date(2026, 3, 12), 1, 1, 6D, 50D, nabCijena:=30D)
        Dim ispis As New Printanje
        ispis.IzvjestajiKarticeArtikala({1}, New Date(2026, 1, 1), New Date(2026, 3, 31), False, True)
        Assert.Equal(8D, CDec(ispis.TablicaArtikli.Compute("SUM(Kolicina)", "Vrsta = 1")))
    End Sub

End Class
