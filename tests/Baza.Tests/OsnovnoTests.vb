Imports System.Globalization
Imports System.Threading

''' <summary>Master data in kGlavna: loaded from the database and looked up.</summary>
Public Class GlavnaTests

    <Fact>
    Public Sub MaticniPodaciSeUcitavajuIDohvacaju()
        Using baza As New TestBaza
            ' The same command inserts the partner and returns last_insert_rowid(), so the
            ' generated ID is known without a second query.
            Dim id As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Adresa, Mjesto, Posta, OIB, Rabat) VALUES ('Kupac d.o.o.', 'Ilica 1', 'Zagreb', '10000', '12345678901', 0); SELECT last_insert_rowid()"))
            Dim idFakture As Integer = CInt(baza.Izvrsi("INSERT INTO Fakture (Broj, Datum, Partner, Sveukupno, Ukupno, Porez, storno, IDNacPlac) VALUES (1, @p0, @p1, 1000, 800, 200, 0, 0); SELECT last_insert_rowid()", New Date(2024, 3, 1), id))
            ' The invoice totals 1000 and has 400 paid, so the partner's Duguje checked below is
            ' 1000 - 400 = 600.
            baza.Izvrsi("INSERT INTO FakturePlacanje (IDFakture, Datum, Iznos, rbr) VALUES (@p0, @p1, 400, 1)", idFakture, New Date(2024, 3, 5))
            Dim idArtikla As Integer = CInt(baza.Izvrsi("INSERT INTO Artikli (Sifra, Naziv, Mjera, Grupa, TBP, NabCijena, Kolicina, Cijena, KPD2025) VALUES ('A1', 'Vijak', 0, 0, 0, 2.5, 40, 4, '25.94.11'); SELECT last_insert_rowid()"))
            baza.Izvrsi("INSERT INTO NormativPravi (ID, Sifra, Naziv, IDPorez, IDMjera, Cijena) VALUES (7, 'N1', 'Komplet', 0, 0, 30)")
            ' Normative 7 needs 4 of the item whose purchase price is 2.5, giving the purchase
            ' value 4 × 2.5 = 10 that is checked at the end.
            baza.Izvrsi("INSERT INTO NormativPraviArtikli (IDNormativ, IDArtikal, Artikal, Kolicina, rbr) VALUES (7, @p0, 1, 4, 1)", idArtikla)

            ' UcitajGlavnu loads the master data and returns the same object that becomes kGlavna.
            Dim glavna As Glavna = baza.UcitajGlavnu()

            Assert.Same(glavna, kGlavna)
            ' An empty ZapisaneGreske means loading logged no error.
            Assert.Equal(String.Empty, baza.ZapisaneGreske())
            Assert.Equal("Kupac d.o.o.", glavna.DajPartnerNaziv(id))
            Dim partner As DataRow = glavna.TablaPartneri.Select("ID = " & id.ToString)(0)
            Assert.Equal(600D, CDec(partner("Duguje")))
            ' Sjediste joins Posta and Mjesto with a space.
            Assert.Equal("10000 Zagreb", partner("Sjediste").ToString)
            ' Taxes, currencies, payment methods and funds are not inserted here; they come from
            ' the database TestBaza builds.
            Assert.Equal(25D, glavna.DajPorezStopa(0))
            Assert.Equal("PDV 25%", glavna.DajPorezNaziv(0))
            Assert.Equal(0, glavna.DajOsnovniIDPorez())
            Assert.Equal(1, glavna.IDOsnovneValute())
            ' The base currency is ID 1, and the dated lookup returns its mark for 1 January 2024.
            Assert.Equal("€", glavna.DajParametarOsnovneValute("Oznaka", New Date(2024, 1, 1)))
            Assert.Equal("$", glavna.DajParametarValute("ID", "2", "Oznaka"))
            Assert.Equal("euros", glavna.DajNazivIspisValuta(1, True))
            Assert.Equal("cent", glavna.DajPodNazivIspisValuta(1, False))
            Assert.Equal(5, glavna.TablicaNacinPlacanja.Rows.Count)
            Assert.Equal(4, glavna.TablicaFondovi.Rows.Count)
            Assert.Equal(40D, CDec(glavna.TablaArtikli.Select("ID = " & idArtikla.ToString)(0)("Kolicina")))
            ' DajKPD2025 returns the KPD2025 code stored on the item.
            Assert.Equal("25.94.11", glavna.DajKPD2025(1, idArtikla))
            Assert.Equal(10D, glavna.DajNabavnuVrijednostPraviNormativ(7))
        End Using
    End Sub

    <Fact>
    Public Sub JedanPartnerSePonovnoUcitavaNaMjestuIBrisePoOdgodenojPromjeni()
        Using baza As New TestBaza
            Dim id As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Rabat) VALUES ('Prvi', 0); SELECT last_insert_rowid()"))
            Dim glavna As Glavna = baza.UcitajGlavnu()
            ' The row count taken before the reload shows whether MrezaPopuniPartnere replaces the
            ' row instead of adding one.
            Dim prije As Integer = glavna.TablaPartneri.Rows.Count
            baza.Izvrsi("UPDATE Partneri SET Naziv = 'Drugi' WHERE ID = @p0", id)

            ' Only the changed partner is read again, yet its new name must appear in the loaded
            ' table.
            glavna.MrezaPopuniPartnere(id)

            Assert.Equal(prije, glavna.TablaPartneri.Rows.Count)
            Assert.Equal("Drugi", glavna.DajPartnerNaziv(id))
            ' MrezaObrisiRedak returns True when it removes the row and False when none is left. A
            ' missing partner's name comes back empty.
            Assert.True(glavna.MrezaObrisiRedak(id, glavna.TablaPartneri))
            Assert.Equal(String.Empty, glavna.DajPartnerNaziv(id))
            Assert.False(glavna.MrezaObrisiRedak(id, glavna.TablaPartneri))
        End Using
    End Sub

    <Fact>
    Public Sub RacunBezBankeIDatumaOtvaranjaSeUcitava()
        Using baza As New TestBaza
            ' Only these columns are filled, so the bank and the opening date stay empty.
            ' TestBaza.Poruke collects what loading reports, and the list must stay empty.
            baza.Izvrsi("INSERT INTO Zirac (ID, Ziro, IBAN, IDValuta, Osnovni) VALUES (1, '1234567', 'HR1210010051863000160', 1, 1)")
            Dim glavna As Glavna = Nothing
            Assert.Empty(TestBaza.Poruke(Sub() glavna = baza.UcitajGlavnu()))
            Assert.Equal("1234567", glavna.TablaZiro.Select("ID = 1").Single()("Ziro").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub TecajSeTraziZadnjiDoDatumaIliJeJedan()
        Using baza As New TestBaza
            Dim glavna As Glavna = baza.UcitajGlavnu()
            ' The only rate for currency 2 is 0.9 from 10 January 2024, inserted after loading.
            baza.Izvrsi("INSERT INTO Tecaj (IDValuta, Datum, Jedinica, Iznos) VALUES (2, @p0, 1, 0.9)", New Date(2024, 1, 10))
            Dim tecaj, jedinica As Decimal

            ' TraziTecaj takes the last rate on or before the date, so 1 February finds 0.9 from
            ' 10 January.
            Assert.True(glavna.TraziTecaj(2, New Date(2024, 2, 1), tecaj, jedinica))
            Assert.Equal(0.9D, tecaj)
            ' On 9 January there is no earlier rate, so it returns False and sets the rate to 1.
            Assert.False(glavna.TraziTecaj(2, New Date(2024, 1, 9), tecaj, jedinica))
            Assert.Equal(1D, tecaj)

            ' A foreign document's own rate is stored once for its day; the base currency's never.
            Assert.True(glavna.provjeriTecaj(New Date(2024, 1, 9), 2, 1, 0.95D))
            ' A second rate for the same day is refused, and the stored 0.95 stays, as the lookup
            ' below shows.
            Assert.False(glavna.provjeriTecaj(New Date(2024, 1, 9), 2, 1, 0.97D))
            ' Currency 1 is the base currency, whose rate is not stored.
            Assert.False(glavna.provjeriTecaj(New Date(2024, 1, 9), 1, 1, 1D))
            Assert.True(glavna.TraziTecaj(2, New Date(2024, 1, 9), tecaj, jedinica))
            Assert.Equal(0.95D, tecaj)
        End Using
    End Sub

End Class

''' <summary>Operators: saved with their rights by Operateri and logged in by TrenutniOperater.</summary>
Public Class OperaterTests

    <Fact>
    Public Sub OperaterSeSpremaIPrijavljujeSaSvojimOvlastima()
        Using baza As New TestBaza
            baza.UcitajGlavnu()
            Dim operateri As New Operateri
            operateri.FormaOperaterIme = "Ana"
            operateri.FormaOperaterSifra = "ana"
            operateri.FormaOperaterLozinka = "Đurđa-Đ1"
            operateri.FormaOperaterOIB = "11111111111"
            ' DodajOperatera saves the operator from the Forma fields, and the new ID is then
            ' found by Sifra in TablaOperateri.
            Assert.True(operateri.DodajOperatera())
            Dim id As Integer = CInt(operateri.TablaOperateri.Select("Sifra = 'ana'")(0)("ID"))

            operateri.TrenutniOperater = id
            ' SveFalse clears every right, so after SpremiOvlasti only Fondovi and Planer are
            ' granted to the operator chosen through TrenutniOperater.
            operateri.KlasaOperater.SveFalse()
            operateri.KlasaOperater.Fondovi = True
            operateri.KlasaOperater.Planer = True
            Assert.True(operateri.SpremiOvlasti())

            ' After construction and setting IDOperater, the login is the global bTrenutniOperater
            ' and carries that operator's name and rights.
            Dim prijava As New TrenutniOperater(0, baza.Opcije)
            prijava.IDOperater = id

            Assert.Same(prijava, bTrenutniOperater)
            Assert.Equal("Ana", prijava.OperaterIme)
            Assert.False(prijava.JeAdministrator)
            Assert.True(prijava.KlasaOperater.Fondovi)
            Assert.True(prijava.KlasaOperater.Planer)
            Assert.False(prijava.KlasaOperater.TecajnaLista)
            ' The password is stored encoded and is read back with the same key, capital Đ as well.
            Assert.NotEqual("Đurđa-Đ1", baza.Izvrsi("SELECT Lozinka FROM Operateri WHERE ID = @p0", id).ToString)
            ' PromijenaLozinke returns -1 for a wrong old password and 1 once the old password
            ' matches the stored one.
            Assert.Equal(-1, prijava.PromijenaLozinke("kriva", "nova"))
            Assert.Equal(1, prijava.PromijenaLozinke("Đurđa-Đ1", "nova"))
        End Using
    End Sub

    <Fact>
    Public Sub OperaterBezRetkaNemaOvlasti()
        Using baza As New TestBaza
            Dim prijava As New TrenutniOperater(0, baza.Opcije)
            ' No operator has ID 99, so the login gets no rights and is not an administrator.
            prijava.IDOperater = 99

            Assert.False(prijava.JeAdministrator)
            Assert.False(prijava.KlasaOperater.Fondovi)
        End Using
    End Sub

End Class

''' <summary>Print templates: the options and the column order written to XML and read back.</summary>
Public Class PredlozakTests

    <Fact>
    Public Sub PredlozakSeSpremaIUcitava()
        Using baza As New TestBaza
            Dim predlozak As New PredlozakFaktura
            ' Loading an empty Opcije element leaves the template on its defaults, including the
            ' full column list.
            predlozak.UcitajOpcije("<root><Opcije/></root>", False)
            predlozak.NaslovFaktura = "RAČUN - OTPREMNICA"
            ' Hiding Sifra is the one column change the XML must carry across.
            predlozak.RedosljedKolona.First(Function(k) k.NazivKolone = "Sifra").Vidljiva = False
            Dim xml As String = predlozak.XmlOpcije()

            Dim ucitan As New PredlozakFaktura
            Assert.True(ucitan.UcitajOpcije(xml, False))

            Assert.Equal("RAČUN - OTPREMNICA", ucitan.NaslovFaktura)
            Assert.False(ucitan.ArtikliKolonaVidljiva("Sifra"))
            Assert.True(ucitan.ArtikliKolonaVidljiva("Naziv"))
            ' A column name the template does not have counts as not visible.
            Assert.False(ucitan.ArtikliKolonaVidljiva("NemaTakveKolone"))
            Assert.Equal(predlozak.RedosljedKolona.Count, ucitan.RedosljedKolona.Count)
            Assert.False(ucitan.IspisHUB)
            Assert.Equal(predlozak.KoloneFillUkupno(), ucitan.KoloneFillUkupno())
            ' BrojVidljivihKolona counts the visible columns other than RedniBroj.
            Assert.Equal(ucitan.RedosljedKolona.Where(Function(k) k.Vidljiva AndAlso k.NazivKolone <> "RedniBroj").Count, ucitan.BrojVidljivihKolona())
        End Using
    End Sub

    <Fact>
    Public Sub UplatnicaHUBOstajeNakonUcitavanja()
        Using baza As New TestBaza
            Dim racun As New PredlozakFaktura With {.IspisHUB = True}
            ' Loading the object's own XML keeps IspisHUB on, and the XML then holds a HUB
            ' element.
            racun.UcitajOpcije(racun.XmlOpcije(), False)
            Assert.True(racun.IspisHUB)
            Assert.Contains("<HUB ", racun.XmlOpcije())

            Dim ponuda As New PredlozakPonuda With {.IspisHUB = True}
            ' The payment description on the offer template's HUB slip must survive the trip
            ' through XML into a new template.
            ponuda.PredlozakHUB.OpisPlacanja = "Ponuda"
            Dim ucitana As New PredlozakPonuda
            ucitana.UcitajOpcije(ponuda.XmlOpcije(), False)
            Assert.Equal("Ponuda", ucitana.PredlozakHUB.OpisPlacanja)
        End Using
    End Sub

    <Fact>
    Public Sub NeispravanXmlPredloskaSeOdbija()
        Using baza As New TestBaza
            Dim predlozak As New PredlozakFaktura
            ' Text that is not XML makes UcitajOpcije return False.
            Assert.False(predlozak.UcitajOpcije("nije xml", False))
            ' A template that fails to load still gets the default columns.
            Assert.True(predlozak.RedosljedKolona.Count > 0)
        End Using
    End Sub

    <Fact>
    Public Sub PredlozakPonudeCuvaOrijentacijuStranice()
        Using baza As New TestBaza
            ' Landscape is set on one template and must come back on a fresh one read from its
            ' XML.
            Dim ponuda As New PredlozakPonuda With {.DocumentOrientation = Tipovi.Class1.PredlozakOrientation.Landscape}
            Dim ucitana As New PredlozakPonuda
            Assert.True(ucitana.UcitajOpcije(ponuda.XmlOpcije(), False))
            Assert.Equal(Tipovi.Class1.PredlozakOrientation.Landscape, ucitana.DocumentOrientation)
        End Using
    End Sub

End Class

''' <summary>The change log: an entry written on one workstation and replayed by another's poll.</summary>
Public Class LogTests

    <Fact>
    Public Sub PromjenaPartneraSeOdigravaNaDrugojRadnojStanici()
        Using baza As New TestBaza
            Dim id As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Rabat) VALUES ('Staro ime', 0); SELECT last_insert_rowid()"))
            Dim glavna As Glavna = baza.UcitajGlavnu()
            ' bLog, the log in place after loading, plays the first workstation; a second LogK on
            ' the same options plays the other.
            Dim prvaStanica As LogK = bLog
            Dim drugaStanica As New LogK(baza.Opcije)

            baza.Izvrsi("UPDATE Partneri SET Naziv = 'Novo ime' WHERE ID = @p0", id)
            ' The rename is written to the database first, then logged with code 10 and the
            ' partner's ID.
            prvaStanica.Upis(10, "Novo ime", String.Empty, id, -1)

            ' The poll returns True and replays the entry, so kGlavna shows the new name.
            Assert.True(drugaStanica.provjeriPromijene())
            Assert.Equal("Novo ime", glavna.DajPartnerNaziv(id))
            ' The entry is replayed once: the next poll finds nothing new.
            Assert.False(drugaStanica.provjeriPromijene())
        End Using
    End Sub

    <Fact>
    Public Sub SvakaPromjenaUJednomPozivuSeOdigravaZaSvojRedak()
        Using baza As New TestBaza
            Dim prvi As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Rabat) VALUES ('A', 0); SELECT last_insert_rowid()"))
            Dim drugi As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Rabat) VALUES ('B', 0); SELECT last_insert_rowid()"))
            Dim glavna As Glavna = baza.UcitajGlavnu()
            Dim prvaStanica As LogK = bLog
            Dim drugaStanica As New LogK(baza.Opcije)

            baza.Izvrsi("UPDATE Partneri SET Naziv = 'A2' WHERE ID = @p0", prvi)
            ' Code 10 goes with the rename and 11 with the deletion, and both are logged before a
            ' single poll.
            prvaStanica.Upis(10, "A2", String.Empty, prvi, -1)
            baza.Izvrsi("DELETE FROM Partneri WHERE ID = @p0", drugi)
            prvaStanica.Upis(11, "B", String.Empty, drugi, -1)

            Assert.True(drugaStanica.provjeriPromijene())
            Assert.Equal("A2", glavna.DajPartnerNaziv(prvi))
            ' The deleted partner's row is gone from kGlavna, while the renamed one carries its
            ' new name.
            Assert.Empty(glavna.TablaPartneri.Select("ID = " & drugi.ToString))
        End Using
    End Sub

    <Fact>
    Public Sub BrisanjePonudeIStornoUlaznogRacunaSeOdigravajuNaDrugojRadnojStanici()
        Using baza As New TestBaza
            ' After PocetniPodaci, offer 5 and receipt 3 are written straight to the database; the
            ' receipt holds 4 pieces of item 1.
            PocetniPodaci(baza)
            UpisiPonudu(baza, 5, 1, Now, 1, 1, 2D, 50D)
            UpisiUlazniRacun(baza, 3, Now, 1, 4D, 70D)
            Dim prvaStanica As LogK = bLog
            Dim ponude As New Ponude, ulazni As New UFakture
            Dim drugaStanica As New LogK(baza.Opcije)
            ' bLog is set back to the first LogK after the second is built, so the deletion and
            ' the cancellation below are logged by the first workstation.
            bLog = prvaStanica
            ' The second workstation's lists.
            kPonude = New Ponude
            kUFakture = New UFakture

            Assert.True(ponude.BrisiPonudu(5))
            ' Storno cancels receipt 3 through the first workstation's UFakture.
            Assert.True(ulazni.Storno(3, 0, Nothing))

            Assert.True(drugaStanica.provjeriPromijene())
            Assert.Empty(kPonude.Tablica.Select("ID = 5"))
            ' The cancelled receipt takes its 4 pieces back off the stock of 0.
            Assert.Equal(-4D, CDec(kGlavna.TablaArtikli.Select("ID = 1").Single()("Kolicina")))
            kPonude = Nothing
            kUFakture = Nothing
        End Using
    End Sub

    <Fact>
    Public Sub PromjenaNakonRenumeracijeSeOdigravaNaDrugojRadnojStanici()
        Using baza As New TestBaza
            Dim id As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Rabat) VALUES ('Staro ime', 0); SELECT last_insert_rowid()"))
            Dim glavna As Glavna = baza.UcitajGlavnu()
            Dim prvaStanica As LogK = bLog
            Dim fakture As New Fakture(0), dobavljaci As New DostavniceDobavljaca
            Dim drugaStanica As New LogK(baza.Opcije)
            ' As in the previous test, bLog is restored to the first workstation before anything
            ' is logged.
            bLog = prvaStanica

            ' Renumberings are logged without a RefID.
            Assert.True(fakture.Renumeriraj() AndAlso dobavljaci.Renumeriraj())
            ' The partner change is logged after the renumbering entries, so the poll has to get
            ' past them to replay it.
            baza.Izvrsi("UPDATE Partneri SET Naziv = 'Novo ime' WHERE ID = @p0", id)
            prvaStanica.Upis(10, "Novo ime", String.Empty, id, -1)

            Assert.True(drugaStanica.provjeriPromijene())
            Assert.Equal("Novo ime", glavna.DajPartnerNaziv(id))
            ' kFakture and kDostavniceDobavljaca are cleared so later tests start without them.
            kFakture = Nothing
            kDostavniceDobavljaca = Nothing
        End Using
    End Sub

End Class

''' <summary>Planner entries and notes: saved as rows are added, and loaded again.</summary>
Public Class PlanerTests

    <Fact>
    Public Sub SastanakIZabiljeskaSeSpremajuIUcitavaju()
        Using baza As New TestBaza
            Dim planer As New Planer
            ' The first column is left Nothing for the ID. Adding the row saves it, and the
            ' meeting runs from 6 May 9:00 to 7 May 10:00.
            planer.TablicaPlaner.Rows.Add(Nothing, New Date(2024, 5, 6, 9, 0, 0), New Date(2024, 5, 7, 10, 0, 0), "Sastanak", 255, 0, 128, 0)
            Dim zabiljeske As New Zabiljeske
            zabiljeske.TablicaZabiljeske.Rows.Add(Nothing, "{\rtf1 Nazvati kupca}", New Date(2024, 5, 6), 0, 3)

            ' The new Planer and Zabiljeske objects read the saved rows back from the database,
            ' not from the first objects.
            Dim planer2 As New Planer
            Dim zabiljeske2 As New Zabiljeske

            Assert.Equal(1, planer2.TablicaPlaner.Rows.Count)
            Assert.Equal("Sastanak", planer2.TablicaPlaner.Rows(0)("Tekst"))
            Assert.Equal(New Date(2024, 5, 7, 10, 0, 0), CDate(planer2.TablicaPlaner.Rows(0)("DatumDo")))
            ' Both the start day and the end day of the two-day meeting are bolded.
            Assert.Equal({New Date(2024, 5, 6), New Date(2024, 5, 7)}, planer2.BoldedDates.OrderBy(Function(d) d).ToArray)
            Assert.Equal(1, zabiljeske2.TablicaZabiljeske.Rows.Count)
            Assert.Equal("{\rtf1 Nazvati kupca}", zabiljeske2.TablicaZabiljeske.Rows(0)("Rtf"))
            Assert.Equal(3, CInt(zabiljeske2.TablicaZabiljeske.Rows(0)("IDPartner")))

            ' Deleting the row deletes the note.
            zabiljeske2.TablicaZabiljeske.Rows(0).Delete()
            ' SQLite returns COUNT(*) as a 64-bit integer, hence the comparison with a Long.
            Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Zabiljeske")))
        End Using
    End Sub

    <Fact>
    Public Sub ZabiljeskePartnera_NeuspjelaPromjenaNeBriseOstale()
        Using baza As New TestBaza
            For id = 1 To 2
                ' Two notes are written for partner 3, dated 1 and 2 May.
                baza.Izvrsi("INSERT INTO Zabiljeske (ID, Rtf, Datum, IDPartner, Vrsta) VALUES (@p0, 'Bilješka', @p1, 3, 0)", id, New Date(2024, 5, id))
            Next
            Using kontakti As New KlasaKontakti
                kontakti.IDPartner = 3
                ' Another station has deleted the first note, so changing it here is undone.
                baza.Izvrsi("DELETE FROM Zabiljeske WHERE ID = 1")
                kontakti.TablicaZabiljeske.Rows(0)("Rtf") = "Izmjena"
                ' Both notes still read Bilješka: the failed change is undone in the table, and
                ' the other note is left in place.
                Assert.Equal({"Bilješka", "Bilješka"}, kontakti.TablicaZabiljeske.Rows.Cast(Of DataRow).Select(Function(r) r("Rtf").ToString).ToArray)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BrisanjemZadnjegSastankaNemaIstaknutihDatuma()
        Using baza As New TestBaza
            Dim planer As New Planer
            planer.TablicaPlaner.Rows.Add(Nothing, New Date(2024, 5, 6, 9, 0, 0), New Date(2024, 5, 7, 10, 0, 0), "Sastanak", 255, 0, 128, 0)
            ' Deleting the only meeting must drop its days from BoldedDates.
            planer.TablicaPlaner.Rows(0).Delete()
            Assert.Empty(planer.BoldedDates)
        End Using
    End Sub

End Class

''' <summary>Exchange rates: the bank's list parsed by AutoTecajna, a rate entered through Tecaj.</summary>
Public Class TecajTests

    ''' <summary>
    ''' Redak builds one rate line: a line feed, the currency number and code, the unit 001, then
    ''' the rate three times. Each copy uses the hr-HR decimal comma and is right-aligned in 15
    ''' characters, so 0.95 becomes 0,950000 after seven spaces.
    ''' </summary>
    Private Shared Function Redak(sifra As String, broj As String, srednji As Decimal) As String
        Dim iznos As String = srednji.ToString("0.000000", CultureInfo.GetCultureInfo("hr-HR"))
        Return vbLf & broj & sifra & "001" & iznos.PadLeft(15) & iznos.PadLeft(15) & iznos.PadLeft(15)
    End Function

    <Fact>
    Public Sub TecajnaListaSeCitaITecajUnosi()
        Using baza As New TestBaza
            Dim glavna As Glavna = baza.UcitajGlavnu()
            ' The bank writes its rates with decimal commas and ends the list with a line break.
            Dim lista As String = "12300000000" & "15122022" & "00" & vbCr & Redak("USD", "840", 0.95D) & vbCr & Redak("JPY", "392", 0.0071D) & vbCrLf

            Dim autoTecaj As New AutoTecajna(lista)
            autoTecaj.ProcitajTecaj()
            ' Loading the same list again adds nothing; a currency the program lacks is skipped.
            autoTecaj = New AutoTecajna(lista)
            autoTecaj.ProcitajTecaj()

            ' After two reads there is one row: USD stored once and JPY skipped.
            Assert.Equal(1L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Tecaj")))
            Dim tecaj, jedinica As Decimal
            ' The rate from the list is found on 20 December 2022.
            Assert.True(glavna.TraziTecaj(2, New Date(2022, 12, 20), tecaj, jedinica))
            Assert.Equal(0.95D, tecaj)

            Dim tecajevi As New Tecaj
            tecajevi.OdabranaValuta = 2
            Assert.Equal(1, tecajevi.TablicaTecaj.Rows.Count)
            ' Adding a row through Tecaj saves 0.93 for 2 January 2023. A fresh Tecaj then lists
            ' two rows, and a lookup on 3 January finds 0.93 as the latest rate.
            tecajevi.TablicaTecaj.Rows.Add(Nothing, New Date(2023, 1, 2), 1, 0.93D)
            Dim ponovo As New Tecaj
            ponovo.OdabranaValuta = 2
            Assert.Equal(2, ponovo.TablicaTecaj.Rows.Count)
            Assert.True(glavna.TraziTecaj(2, New Date(2023, 1, 3), tecaj, jedinica))
            Assert.Equal(0.93D, tecaj)
        End Using
    End Sub

    <Fact>
    Public Sub KrivoZaglavljeListeNistaNeUpisuje()
        Using baza As New TestBaza
            baza.UcitajGlavnu()
            ' With this header, the read writes none of the rate lines.
            Dim autoTecaj As New AutoTecajna("kratko" & vbCr & Redak("USD", "840", 0.95D))
            autoTecaj.ProcitajTecaj()
            Assert.Equal(0L, CLng(baza.Izvrsi("SELECT COUNT(*) FROM Tecaj")))
        End Using
    End Sub

    <Fact>
    Public Sub NeuspjeloBrisanjeTecajaOstavljaRedak()
        Using baza As New TestBaza
            baza.UcitajGlavnu()
            Dim tecajevi As New Tecaj
            tecajevi.OdabranaValuta = 2
            tecajevi.TablicaTecaj.Rows.Add(Nothing, New Date(2023, 1, 2), 1, 0.93D)
            ' Another station has deleted the rate meanwhile, so deleting it here fails.
            baza.Izvrsi("DELETE FROM Tecaj")
            tecajevi.TablicaTecaj.Rows(0).Delete()
            ' The failed delete is rolled back, so the row returns to Unchanged instead of staying
            ' Deleted.
            Assert.Equal(DataRowState.Unchanged, tecajevi.TablicaTecaj.Rows(0).RowState)
        End Using
    End Sub

End Class

''' <summary>Amounts in words and document numbers in the company's formats.</summary>
Public Class BrojeviTests

    <Fact>
    Public Sub IznosSlovima()
        Dim kultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The culture is set to invariant for the test and restored in Finally, so a failure still
        ' leaves other tests on the original culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Using baza As New TestBaza
                ' The currency words come from currency 1 in the loaded master data, so kGlavna is
                ' loaded first.
                baza.UcitajGlavnu()
                ' The currency's word follows the number: 1234 takes euros and 56 takes cent,
                ' while 12001, 22001 and 2000300 end in euro.
                Assert.Equal("jedna tisuća dvjestotridesetčetiri euros i pedesetšest cent", KuneString(1234.56D, 1))
                Assert.Equal("dvanaest tisuća jedan euro", KuneString(12001D, 1))
                ' 22000 is spelled with dvadesetdvije and tisuće, unlike dvanaest tisuća for
                ' 12000.
                Assert.Equal("dvadesetdvije tisuće jedan euro", KuneString(22001D, 1))
                Assert.Equal("dva milijuna tristo euro", KuneString(2000300D, 1))
                Assert.Equal("dva euros i pedeset cent", KuneString(2.5D, 1))
                Assert.Equal("minus pet euro", KuneString(-5D, 1))
                ' With no whole part, only the cents are spelled, as tri cents.
                Assert.Equal("tri cents", KuneString(0.03D, 1))
            End Using
        Finally
            Thread.CurrentThread.CurrentCulture = kultura
        End Try
    End Sub

    <Fact>
    Public Sub BrojRacunaPoNumeraciji()
        Using baza As New TestBaza
            Dim datum As New Date(2023, 5, 4)
            ' Broj_Godina pads the number to three digits and adds the year: 7 gives 007/2023,
            ' while 1234 keeps its four digits.
            bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.Broj_Godina
            Assert.Equal("007/2023", DajBrojRacuna(TipFakture.R, 7, datum, ""))
            Assert.Equal("1234/2023", DajBrojRacuna(TipFakture.R, 1234, datum, ""))
            bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.Godina_Mjesec_Broj
            ' Godina_Mjesec_Broj joins the year, a dash, the two-digit month and the padded
            ' number: 2023-05007.
            Assert.Equal("2023-05007", DajBrojRacuna(TipFakture.R, 7, datum, ""))
            bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.CustomString
            ' <BBBB> pads the number to four digits, <GG> writes the two-digit year, and <DODATNO>
            ' takes the last argument.
            bOpcijeTvrtka.NumeriranjeCustomString = "<BBBB>-<GG>-<DODATNO>"
            Assert.Equal("0007-23-PJ1", DajBrojRacuna(TipFakture.R, 7, datum, "PJ1"))
            ' Without a custom string, and for other kinds of document, number/year is used.
            bOpcijeTvrtka.NumeriranjeCustomString = String.Empty
            Assert.Equal("007/2023", DajBrojRacuna(TipFakture.R, 7, datum, ""))
            bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.Godina_Mjesec_Broj
            ' A type other than TipFakture.R gets number/year even with Godina_Mjesec_Broj set.
            Assert.Equal("007/2023", DajBrojRacuna(1, 7, datum, ""))
        End Using
    End Sub

    <Fact>
    Public Sub BrojRacunaSKratkimOznakama()
        Using baza As New TestBaza
            bOpcijeTvrtka.NumeriranjeRacuna = NumColNum.CustomString
            bOpcijeTvrtka.NumeriranjeCustomString = "<BB>/<D>.<M>.<G>"
            ' <BB> pads the number to two digits, while <D>, <M> and <G> give 4, 5 and 23 for 4
            ' May 2023.
            Assert.Equal("07/4.5.23", DajBrojRacuna(TipFakture.R, 7, New Date(2023, 5, 4), ""))
        End Using
    End Sub

    <Fact>
    Public Sub BrojSpremljenogRacuna()
        Using baza As New TestBaza
            Dim glavna As Glavna = baza.UcitajGlavnu()
            Dim id As Integer = CInt(baza.Izvrsi("INSERT INTO Fakture (Broj, Datum, Partner, Sveukupno, Ukupno, Porez, storno, IDNacPlac) VALUES (12, @p0, 0, 10, 8, 2, 0, 0); SELECT last_insert_rowid()", New Date(2024, 2, 3)))
            ' The stored number 12 and its 2024 date give 012/2024 under the options TestBaza
            ' starts with.
            Assert.Equal("012/2024", glavna.DajBrojRacuna(id, 0))
            ' An ID with no invoice gives an empty string.
            Assert.Equal(String.Empty, glavna.DajBrojRacuna(id + 1, 0))
        End Using
    End Sub

End Class

''' <summary>The print language: captions read from the languages database over the Croatian ones.</summary>
Public Class JeziciTests

    <Fact>
    Public Sub JezikSeUcitavaIzBazeJezika()
        Using baza As New TestBaza
            ' Languages are kept in their own database, reached through ConnectionStringJezici.
            Using cn As New SQLite.SQLiteConnection(baza.Opcije.ConnectionStringJezici)
                cn.Open()
                ' Croatian is flagged Osnovni, and English overrides only Kolicina and Tisuca.
                Using cmd As New SQLite.SQLiteCommand("INSERT INTO Jezici (ID, Naziv, Osnovni) VALUES (1, 'Hrvatski', 1), (2, 'English', 0); " &
                                                      "INSERT INTO JeziciTekst (IDJezik, Naziv, Tekst) VALUES (2, 'Kolicina', 'Quantity'), (2, 'Tisuca', 'thousand')", cn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' UcitajJezik lays language 2's captions over the Croatian ones.
            bTrenutniJezik.UcitajJezik(2)
            Assert.Equal(2, bTrenutniJezik.IDJezik)
            Assert.Equal("Quantity", bTrenutniJezik.Kolicina)
            Assert.Equal("thousand", bTrenutniJezik.Tisuca)
            ' A caption the language leaves out keeps the Croatian text.
            Assert.Equal("Cijena", bTrenutniJezik.Cijena)

            ' UcitajOsnovni returns to the language flagged Osnovni, which brings back Količina.
            bTrenutniJezik.UcitajOsnovni()
            Assert.Equal(1, bTrenutniJezik.DajIDJezikOsnovni())
            Assert.Equal(1, bTrenutniJezik.IDJezik)
            Assert.Equal("Količina", bTrenutniJezik.Kolicina)
        End Using
    End Sub

End Class
