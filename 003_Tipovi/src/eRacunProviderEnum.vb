Imports System.ComponentModel

''' <summary>
''' The e-invoice service the company sends through. OpcijeTvrtka.eProvider stores the description.
''' </summary>
Public Enum eRacunProvider
    <Description("Nije odabrano")> NijeOdabrano = 0
    <Description("FINA")> FINA = 1
    <Description("moj-eRačun")> MojERacun = 2
    <Description("ePoslovanje")> ePoslovanje = 3
End Enum
