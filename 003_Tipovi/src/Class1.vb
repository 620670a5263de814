''' <summary>
''' Enums shared by the parts of the program. Values stored in templates and settings are the
''' integer values, so members keep their numbers; alias names used by callers share the value.
''' </summary>
Public Class Class1

    Public Enum VrstaArtikla
        Artikal = 0
        Usluga = 1
        Normativ = 2
    End Enum

    ''' <summary>
    ''' The document (or the article list) whose line items own extra fields (Dodatno1..10).
    ''' </summary>
    Public Enum ArtikalDodatnoParent
        Artikal = 0
        IzlazniRacun = Artikal
        DostavnicaDobavljaca = 1
        UlazniRacun = DostavnicaDobavljaca
        Faktura = 2
        FakturaMaloPos = 3
        FakturaMalo = FakturaMaloPos
        Narudzbenica = 4
        Otpremnica = 5
        Dostavnica = Otpremnica
        OtpremnicaMaloPOS = 6
        DostavnicaMalo = OtpremnicaMaloPOS
        MaloprodajniRacun = OtpremnicaMaloPOS   ' the retail delivery notes' print (Printanje.PopuniOtpremniceKupcu)
        Ponuda = 7
        Ponude = Ponuda
        artikl = Ponuda                         ' the offers' print, with an offer's ID (Printanje.PopuniPonude)
        UFaktura = 8
        Fatkura = UFaktura
        Racun = 9
        Predujam = 10
        Faktura_Predujam = 11
        Dokument = 12
    End Enum

    ''' <summary>Values as MigraDoc's Orientation (Portrait 0, Landscape 1).</summary>
    Public Enum PredlozakOrientation
        Portrait = 0
        Landscape = 1
    End Enum

    ''' <summary>The price field of the euro conversion row being edited (NULA: none).</summary>
    Public Enum EUREditFocus
        NULA = 0
        KN = 1
        EUR = 2
        MalKN = 3
        MalEUR = 4
    End Enum

    Public Enum DocumentContentAlign
        Lijevo = 0
        Sredina = 1
        Desno = 2
    End Enum

End Class
