''' <summary>The program's own enums that Module1, LogK and the documents name.</summary>
Public Class Enumi
    ''' <summary>The sales system of a document: wholesale (Fakture, Dostavnice) or retail (FaktureMalo, DostavniceMalo).</summary>
    Public Enum iSustav
        Veleprodaja = 0
        Maloprodaja = 1
    End Enum
End Class

''' <summary>The kind of an invoice number (DajBrojRacuna): R, an invoice, follows the company's numbering.</summary>
Public Enum TipFakture
    R = 0
End Enum

Partial Public Class LogK
    ''' <summary>The codes of the logged actions (Povijest.Radnja) that the documents name; TablaRadnja lists them all.</summary>
    Public Enum ZapisTipoviLog
        Obriši_dostavnicu = 47
        Faktura_Unos = 51
        ObrisiPrimkuNarudzbenica = 59
        BrisanjePovratnice = 68
        BrisanjePovratnicuKupca = 71
        Storniraj_dostavnicu = 77
        RenumeracijaOtpremnica = 78
        StornoPrimkaNarudzbenica = 83
        PromjeniRedniBroj = 84
        StornoPovratnica = 87
        RenumeriranjePovration = 88
        StorniranjePovratnicuKupca = 89
        PromjenaRenumeriraJ = 90
        BrisanjeServisnePrimke = 103
        BrisanjeServisneOtpremnice = 109
    End Enum
End Class
