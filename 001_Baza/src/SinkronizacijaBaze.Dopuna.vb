''' <summary>
''' SinkronizacijaBaze's constructor: the groups of tables its checks and imports go through,
''' named as its relations (NapraviTabliceStrukturaBaze), checks (ProvijeraMasterDetail) and counts
''' (PrebrojiRedove) name them, and the relation map built from them.
''' </summary>
Partial Public Class SinkronizacijaBaze

    Public Sub New()
        _ImenaTabliceDokumenti = {"Ponude", "Dostavnice", "DostavniceMalo", "Fakture", "FaktureMalo", "PovratKupcima", "Narudzbenica", "DostavniceDobavljaca", "UFakture", "PovratDobavljacima"}
        _ImenaTablicaOsnovno = {"Porezi", "Artikli", "Usluge", "Partneri", "Normativ", "NormativPravi"}
        _ImenaTablicaOsnovnoArtikli = {"NormativArtikli", "NormativPraviArtikli", "PartneriKontakti"}
        _ImenaTablicaSifrarnici = {"Mjere", "Grupe", "NacinPlacanja", "Skladista", "Operateri", "Vozila", "GrupePartnera"}
        _ImenaTablicaAlati = {"Valute", "Zirac", "Fondovi", "Planer", "Zabiljeske"}
        _ImenaTablicaAlatiArtikli = {"Tecaj", "ZiracPromet", "FondoviPrometi"}
        NapraviTabliceStrukturaBaze()
    End Sub

End Class
