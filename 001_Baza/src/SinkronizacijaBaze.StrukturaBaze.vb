' Builds an in-memory list of parent-child links between database tables and keeps it in the class
' field _TabliceRelacije, where other code of the partial class can read it.
' NapraviTabliceStrukturaBaze recreates that DataTable. It then walks four name arrays in turn
' and, for each table name it recognises, adds one row per child table and column that refers to
' that parent's ID column. The result depends only on the contents and order of those four arrays,
' so they must be filled before the method runs. Each row also carries a Vrsta number, which is 0
' unless the row states 1 or 2.
Imports System.ComponentModel

Partial Public Class SinkronizacijaBaze
    Implements IDisposable, INotifyPropertyChanged

#Region "Sinkronizacija - osnovno - uneseni podaci su ponovno generirani u central"
#Region "Serializacije - izvor IdKey; SIFRARNICI - ostali sifrarnici"

#Region "Struktura tablice"
    ''' <summary>
    ''' Returns Nothing, which VB converts to the Byte value 0, so a completed run always yields 0.
    ''' Nothing is caught here, so an exception, such as one from a name array left as Nothing,
    ''' reaches the caller instead.
    ''' </summary>
    Private Function NapraviTabliceStrukturaBaze() As Byte
        ' A new table is assigned on every call, so links from an earlier call are dropped rather
        ' than appended to. Code still holding the previous table reference keeps the old rows.
        _TabliceRelacije = New DataTable("DokumentRelacije")
        With _TabliceRelacije.Columns
            .Add("TablicaChild", GetType(String))
            .Add("ChildField", GetType(String))
            .Add("TablicaParent", GetType(String))
            .Add("ParentField", GetType(String))
            ' Rows added with only four values fall back to this default, so those links read as
            ' 0. Only the Operateri, Vozila, GrupePartnera, Valute and Fondovi branches pass an
            ' explicit 1 or 2, and only for some of their rows.
            .Add("Vrsta", GetType(Integer))
            .Item("Vrsta").DefaultValue = 0
        End With

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer

        ' Each loop runs from 0 to Length - 1, so an empty array adds nothing, while an array left
        ' as Nothing throws on Length. Names without a matching Case are skipped silently, and a
        ' name that appears twice in the array adds its rows twice, producing duplicate links.
        For i = 0 To _ImenaTablicaOsnovno.Length - 1
            ' The array element is compared with the literal names below, so a name spelled
            ' differently in the array adds no rows for that parent.
            Select Case _ImenaTablicaOsnovno(i)
                Case "Porezi"
                    With _TabliceRelacije.Rows
                        ' Each row is (child table, child column, parent table, parent column),
                        ' and the parent table is the array element itself. For example, with
                        ' _ImenaTablicaOsnovno = {"Porezi", "Partneri"} this loop adds 15 + 12 =
                        ' 27 rows, all with Vrsta 0.
                        .Add("Artikli", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("DostavnicaArtikli", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("DostavnicaMaloArtikli", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        ' Child column names are stored exactly as written, including the
                        ' lower-case "tbp" here. Any code that compares them has to match that
                        ' spelling or ignore case.
                        .Add("DostavniceDobavljacaArtikli", "tbp", _ImenaTablicaOsnovno(i), "ID")
                        .Add("FakturaArtikli", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("FakturaArtikliMalo", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("FakturaArtikliProlazni", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("FakturaArtikliMaloProlazni", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("Fondovi", "IDPorez", _ImenaTablicaOsnovno(i), "ID")
                        .Add("NormativPravi", "IDPorez", _ImenaTablicaOsnovno(i), "ID")
                        .Add("PonudaArtikli", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("PonudaArtikliProlazni", "TBP", _ImenaTablicaOsnovno(i), "ID")
                        .Add("UFaktureArtikli", "tbp", _ImenaTablicaOsnovno(i), "ID")
                        ' UFaktureArtikli gets two links to the same parent through different
                        ' columns. The child table name alone therefore does not identify a link;
                        ' the child column tells them apart.
                        .Add("UFaktureArtikli", "TBPNabava", _ImenaTablicaOsnovno(i), "ID")
                        .Add("Usluge", "TBP", _ImenaTablicaOsnovno(i), "ID")

                    End With

                ' Partner links use two column names, Partner and IDPartner, depending on the
                ' child table, while the parent side is always ID.
                Case "Partneri"
                    With _TabliceRelacije.Rows
                        .Add("Dostavnice", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("DostavniceDobavljaca", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("DostavniceMalo", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("Fakture", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("FaktureMalo", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("Narudzbenica", "IDPartner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("PartneriKontakti", "IDPartner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("Ponude", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("PovratDobavljacima", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("RateOsnovni", "IDPartner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("UFakture", "Partner", _ImenaTablicaOsnovno(i), "ID")
                        .Add("Zabiljeske", "IDPartner", _ImenaTablicaOsnovno(i), "ID")

                    End With

                ' Normativ and NormativPravi are separate parents, each with its own item table
                ' linked through a column named IDNormativ.
                Case "Normativ"
                    With _TabliceRelacije.Rows
                        .Add("NormativArtikli", "IDNormativ", _ImenaTablicaOsnovno(i), "ID")
                    End With
                Case "NormativPravi"
                    With _TabliceRelacije.Rows
                        .Add("NormativPraviArtikli", "IDNormativ", _ImenaTablicaOsnovno(i), "ID")
                    End With

            End Select
        Next

        ' A table can be a child in one loop and a parent in another. For example, Fakture is
        ' added as a child of Partneri above and becomes a parent of its line, attachment and
        ' payment tables here.
        For j = 0 To _ImenaTabliceDokumenti.Length - 1
            Select Case _ImenaTabliceDokumenti(j)
                Case "Fakture"
                    With _TabliceRelacije.Rows
                        .Add("FakturaArtikli", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaArtikliProlazni", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaArtikliIno", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaDostavnice", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaNormativ", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        ' The payment table links through IDFakture, while the other Fakture
                        ' children use IDFaktura. The column name must therefore be read from the
                        ' row and cannot be inferred from the parent.
                        .Add("FakturePlacanje", "IDFakture", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturePrivitci", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                    End With

                Case "FaktureMalo"
                    With _TabliceRelacije.Rows
                        .Add("FakturaArtikliMalo", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaArtikliMaloProlazni", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaArtikliMaloIno", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaMaloDostavnice", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FakturaMaloNormativ", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FaktureMaloPlacanje", "IDFakture", _ImenaTabliceDokumenti(j), "ID")
                        .Add("FaktureMaloPrivitci", "IDFaktura", _ImenaTabliceDokumenti(j), "ID")

                    End With
                Case "Dostavnice"
                    With _TabliceRelacije.Rows
                        .Add("DostavnicaArtikli", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")
                        .Add("DostavnicaNormativ", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")
                        .Add("DostavnicaPrivitci", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")

                    End With
                Case "DostavniceMalo"
                    With _TabliceRelacije.Rows
                        .Add("DostavnicaMaloArtikli", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")
                        .Add("DostavnicaMaloNormativ", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")
                        .Add("DostavnicaMaloPrivitci", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")

                    End With
                Case "Ponude"
                    With _TabliceRelacije.Rows
                        .Add("PonudaArtikli", "IDPonuda", _ImenaTabliceDokumenti(j), "ID")
                        .Add("PonudaArtikliIno", "IDPonuda", _ImenaTabliceDokumenti(j), "ID")
                        .Add("PonudaDostavnice", "IDPonuda", _ImenaTabliceDokumenti(j), "ID")
                        .Add("PonudaArtikliProlazni", "IDPonuda", _ImenaTabliceDokumenti(j), "ID")
                        .Add("PonudePrivitci", "IDPonuda", _ImenaTabliceDokumenti(j), "ID")

                    End With

                Case "PovratDobavljacima"
                    With _TabliceRelacije.Rows
                        .Add("PovratDobavljaciArtikli", "IDPovrat", _ImenaTabliceDokumenti(j), "ID")
                        .Add("PovratDobavljacimaPrivitci", "IDPovrat", _ImenaTabliceDokumenti(j), "ID")
                    End With

                Case "Narudzbenica"
                    With _TabliceRelacije.Rows
                        .Add("NarudzbenicaArtikli", "IDNarudzbenica", _ImenaTabliceDokumenti(j), "ID")
                        .Add("NarudzbenicaPrivitci", "IDNaruzbenica", _ImenaTabliceDokumenti(j), "ID")
                    End With
                Case "DostavniceDobavljaca"
                    With _TabliceRelacije.Rows
                        .Add("DostavniceDobavljacaArtikli", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")
                        .Add("DostavnicaDobavljacaPrivitci", "IDDostavnica", _ImenaTabliceDokumenti(j), "ID")
                    End With
                Case "PovratKupcima"
                    With _TabliceRelacije.Rows
                        .Add("PovratKupciArtikli", "IDPovrat", _ImenaTabliceDokumenti(j), "ID")
                        .Add("PovratKupcimaPrivitci", "IDPovrat", _ImenaTabliceDokumenti(j), "ID")
                    End With

                Case "UFakture"
                    With _TabliceRelacije.Rows
                        .Add("UFaktureArtikli", "IDUFaktura", _ImenaTabliceDokumenti(j), "ID")
                        .Add("UFakturePlacanje", "IDUFakture", _ImenaTabliceDokumenti(j), "ID")
                        .Add("UFakturePrivitci", "IDUFaktura", _ImenaTabliceDokumenti(j), "ID")
                    End With

            End Select

        Next

        ' Code-list links. A child table such as Artikli is registered here under Mjere, Grupe and
        ' Skladista as well as under Porezi above, so one child table can have many rows across
        ' different parents.
        For k = 0 To _ImenaTablicaSifrarnici.Length - 1
            Select Case _ImenaTablicaSifrarnici(k)
                Case "Mjere"
                    With _TabliceRelacije.Rows
                        .Add("Artikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("DostavnicaArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("DostavnicaMaloArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("DostavniceDobavljacaArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("FakturaArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")

                        .Add("FakturaArtikliMalo", "Mjera", _ImenaTablicaSifrarnici(k), "ID")

                        .Add("NormativPravi", "IDMjera", _ImenaTablicaSifrarnici(k), "ID")

                        .Add("PonudaArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("PovratDobavljaciArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("PovratKupciArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("UFaktureArtikli", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("Usluge", "Mjera", _ImenaTablicaSifrarnici(k), "ID")
                    End With

                Case "Grupe"

                    With _TabliceRelacije.Rows
                        .Add("Artikli", "Grupa", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("DostavniceDobavljacaArtikli", "Grupa", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("UFaktureArtikli", "Grupa", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("Usluge", "Grupa", _ImenaTablicaSifrarnici(k), "ID")

                    End With

                Case "NacinPlacanja"
                    With _TabliceRelacije.Rows
                        .Add("Fakture", "IDNacPlac", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("FaktureMalo", "IDNacPlac", _ImenaTablicaSifrarnici(k), "ID")
                        .Add("UFakture", "IDNacPlac", _ImenaTablicaSifrarnici(k), "ID")
                    End With
                Case "Skladista"
                    With _TabliceRelacije.Rows
                        .Add("Artikli", "IDSkladiste", _ImenaTablicaSifrarnici(k), "ID")
                    End With
                ' Every Operateri row gets Vrsta 1. Dostavnice and DostavniceMalo each reference
                ' this parent twice, once through IDDostavljac and once through IDOperater.
                Case "Operateri"
                    With _TabliceRelacije.Rows
                        .Add("Dostavnice", "IDDostavljac", _ImenaTablicaSifrarnici(k), "ID", 1)
                        .Add("Dostavnice", "IDOperater", _ImenaTablicaSifrarnici(k), "ID", 1)
                        .Add("DostavniceMalo", "IDOperater", _ImenaTablicaSifrarnici(k), "ID", 1)
                        .Add("DostavniceMalo", "IDDostavljac", _ImenaTablicaSifrarnici(k), "ID", 1)
                        .Add("Fakture", "IDOperater", _ImenaTablicaSifrarnici(k), "ID", 1)
                        .Add("FaktureMalo", "IDOperater", _ImenaTablicaSifrarnici(k), "ID", 1)
                    End With
                Case "Vozila"
                    With _TabliceRelacije.Rows
                        .Add("Dostavnice", "IDVozilo", _ImenaTablicaSifrarnici(k), "ID", 1)
                        .Add("DostavniceMalo", "IDVozilo", _ImenaTablicaSifrarnici(k), "ID", 1)
                    End With
                Case "GrupePartnera"
                    With _TabliceRelacije.Rows
                        .Add("Partneri", "IDGrupa", _ImenaTablicaSifrarnici(k), "ID", 1)
                    End With

            End Select
        Next

        ' In this loop Vrsta can differ within a single parent, so the value belongs to each link
        ' and not to the parent table.
        For l = 0 To _ImenaTablicaAlati.Length - 1
            Select Case _ImenaTablicaAlati(l)
                Case "Valute"
                    With _TabliceRelacije.Rows
                        .Add("Tecaj", "IDValuta", _ImenaTablicaAlati(l), "ID")
                        ' Tecaj above keeps the default 0, while Fakture, FaktureMalo and Ponude
                        ' get 2. With _ImenaTablicaAlati = {"Valute"}, this loop adds four rows
                        ' with Vrsta values 0, 2, 2 and 2.
                        .Add("Fakture", "IDValuta", _ImenaTablicaAlati(l), "ID", 2)
                        .Add("FaktureMalo", "IDValuta", _ImenaTablicaAlati(l), "ID", 2)
                        .Add("Ponude", "IDValuta", _ImenaTablicaAlati(l), "ID", 2)
                    End With
                Case "Zirac"

                    With _TabliceRelacije.Rows
                        .Add("ZiracPromet", "IDZirac", _ImenaTablicaAlati(l), "ID")
                    End With
                ' Fondovi is a child of Porezi in the first loop, through IDPorez, and a parent
                ' here. FondoviPrometi keeps Vrsta 0, while Artikli, Usluge and NormativPravi get
                ' 1.
                Case "Fondovi"
                    With _TabliceRelacije.Rows
                        .Add("FondoviPrometi", "IDFond", _ImenaTablicaAlati(l), "ID")
                        .Add("Artikli", "IDFond", _ImenaTablicaAlati(l), "ID", 1)
                        .Add("Usluge", "IDFond", _ImenaTablicaAlati(l), "ID", 1)
                        .Add("NormativPravi", "IDFond", _ImenaTablicaAlati(l), "ID", 1)
                    End With
            End Select
        Next


        ' The returned Byte carries no information; the useful output is the table left in
        ' _TabliceRelacije.
        Return Nothing

    End Function
#End Region

#End Region

#End Region

End Class
