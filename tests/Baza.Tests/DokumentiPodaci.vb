''' <summary>Master data and document lines the documents-and-money tests share.</summary>
Friend Module DokumentiPodaci

    ''' <summary>A partner, service 7 (100, 25 % tax) and article 9 (20, 100 in stock), then kGlavna loaded.</summary>
    Friend Function PripremiPodatke(baza As TestBaza) As Integer
        Dim partnerID As Integer = CInt(baza.Izvrsi("INSERT INTO Partneri (Naziv, Adresa, Mjesto, OIB, Rabat) VALUES ('Kupac d.o.o.', 'Ilica 1', 'Zagreb', '12345678903', 0); SELECT last_insert_rowid()"))
        baza.Izvrsi("INSERT INTO Usluge (ID, Naziv, Sifra, Cijena, Mjera, tbp, Grupa) VALUES (7, 'Servis', 'U7', 100, 0, 0, 0)")
        baza.Izvrsi("INSERT INTO Artikli (ID, Sifra, Naziv, Mjera, Grupa, TBP, NabCijena, Kolicina, Cijena, IDSkladiste) VALUES (9, 'A9', 'Vijak', 0, 0, 0, 10, 100, 20, 0)")
        baza.UcitajGlavnu()
        Return partnerID
    End Function

    ''' <summary>A line of service 7 at 100 a unit, 25 % tax, as the entry screens fill it.</summary>
    Friend Sub DodajUslugu(tablica As DataTable, kolicina As Decimal)
        DodajRed(tablica, 7, "U7", "Servis", 0, kolicina, 100D)
    End Sub

    ''' <summary>A line of article 9 at 20 a unit, 25 % tax.</summary>
    Friend Sub DodajArtikal(tablica As DataTable, kolicina As Decimal)
        DodajRed(tablica, 9, "A9", "Vijak", 1, kolicina, 20D)
    End Sub

    Friend Sub DodajRed(tablica As DataTable, id As Integer, sifra As String, naziv As String, artikal As Integer, kolicina As Decimal, cijena As Decimal)
        Dim red As DataRow = tablica.NewRow
        red("IDArtikal") = id : red("Sifra") = sifra : red("Naziv") = naziv : red("Mjera") = 0
        red("TBP") = 0 : red("PorezStopa") = 25D : red("Kolicina") = kolicina
        red("CijenaNabava") = 0D : red("NabCijena") = cijena : red("Cijena") = cijena
        red("RabatIznos") = 0D : red("NabavaIznos") = cijena * kolicina : red("Iznos") = cijena * kolicina
        red("IznosMinusPopust") = cijena * kolicina : red("PorezIznos") = cijena * kolicina / 4D
        red("Ukupno") = cijena * kolicina * 1.25D : red("artikal") = artikal
        tablica.Rows.Add(red)
    End Sub

End Module
