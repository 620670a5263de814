' Enums that the print data, exports and offers' .xls name. Their values are the ones the data and
' settings hold.

''' <summary>Payment filter of the partner cards (Printanje.KarticePartnera and Exporter.ExportKarticePartnera).</summary>
Public Enum FilterPlacanjeMogucnosti
    PlacenoObaTipa = 0
    Placeno = 1
    Neplaceno = 2
End Enum

''' <summary>Column Vrsta of the partner cards: 0 for incoming invoices (UFakture); 1 and 2 are outgoing (Fakture, FaktureMalo).</summary>
Public Enum VrstaRacuna
    RacunUlaz = 0
End Enum

''' <summary>Column Vrsta of the stock cards: -1 inventory (opening state), 0 receipt, 1 issue.</summary>
Public Enum eVrstaRacuna
    Pocetno = -1
    PrimkaOtpremnica = 0
    Izlaz = 1
    Povrat = 2
End Enum

''' <summary>OpcijeTvrtka.PartnerIspisMBOIB: 0 prints the partner's registration number, 1 the OIB.</summary>
Public Enum MBOIB_TYPE
    Maticni_Broj = 0
End Enum

''' <summary>OpcijeTvrtka.NumeriranjeRacuna: number/year, year-month-number or the custom string.</summary>
Public Enum NumColNum
    Broj_Godina = 0
    Godina_Mjesec_Broj = 1
    CustomString = 2
End Enum

''' <summary>Order of the name and code columns (the templates' RedosljedNazivSifra).</summary>
Public Enum NazivSifra
    ŠifraNaziv = 1
End Enum
