Option Compare Text

Imports System.ComponentModel
Imports Jezici
Imports Tipovi

Partial Public Class NovaInoFaktura
    Implements IDisposable
    Implements INotifyPropertyChanged





    Function ImaPartnerRabateArtikli() As Boolean

        ' Rows whose "artikal" is not "1", "0" or "2", DBNull included, go into no array;
        ' CInt throws on a DBNull IDArtikal.
        Dim RabatArtikl() As Integer = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "1" Select CInt(row("IDArtikal"))).ToArray
        Dim NemaRabatArtikl() As Integer = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "0" Select CInt(row("IDArtikal"))).ToArray
        ' Rows with "artikal" = "2" are normatives.
        Dim NemaRabatArtiklUFakturi = (From row As DataRow In m_Tablica.Rows Where row("artikal").ToString = "2" Select CInt(row("IDArtikal"))).ToArray

        Return kGlavna.ImaPopustiPartner(Partner, RabatArtikl, NemaRabatArtikl, NemaRabatArtiklUFakturi)

    End Function


End Class
