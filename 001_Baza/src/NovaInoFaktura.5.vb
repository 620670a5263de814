Option Compare Text

Imports System.ComponentModel
Imports Jezici
Imports Tipovi

Partial Public Class NovaInoFaktura
    Implements IDisposable
    Implements INotifyPropertyChanged





    Function ImaPartnerRabateArtikli() As Boolean

        ' Rows whose "artikal" is neither "1" nor "0", DBNull included, go into neither array;
        ' CInt throws on a DBNull IDArtikal.
        Dim RabatArtikl() As Integer = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "1" Select CInt(row("IDArtikal"))).ToArray
        Dim NemaRabatArtikl() As Integer = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "0" Select CInt(row("IDArtikal"))).ToArray
        ' Same filter as the line above, so both arrays hold identical IDs.
        Dim NemaRabatArtiklUFakturi = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "0" Select CInt(row("IDArtikal"))).ToArray

        Return kGlavna.ImaPopustiPartner(Partner, RabatArtikl, NemaRabatArtikl, NemaRabatArtiklUFakturi)

    End Function


End Class
