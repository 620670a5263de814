' Stand-in for the outside fiscalization client library (it can't be had here): the invoice types of the
' tax service's request and answer, with the members the program uses. See README.md, "Stand-ins".
Namespace Raverus.FiskalizacijaDEV.Schema

    ''' <summary>One invoice (Racun) of the request. Amounts are text with two decimals and a point.</summary>
    Public Class RacunType
        Public Property Oib As String
        Public Property USustPdv As Boolean
        ''' <summary>Issue time in the form dd.MM.yyyyTHH:mm:ss (see Razno.FormatirajDatumVrijeme).</summary>
        Public Property DatVrijeme As String
        Public Property OznSlijed As OznakaSlijednostiType
        Public Property BrRac As BrojRacunaType
        Public Property Pdv As List(Of PorezType)
        Public Property Pnp As List(Of PorezType)
        Public Property OstaliPor As List(Of PorezOstaloType)
        Public Property Naknade As List(Of NaknadaType)
        Public Property IznosUkupno As String
        Public Property NacinPlac As NacinPlacanjaType
        Public Property OibOper As String
        Public Property ZastKod As String
        Public Property NakDost As Boolean
    End Class

    ''' <summary>The invoice number: sequence number, business unit mark, device mark.</summary>
    Public Class BrojRacunaType
        Public Property BrOznRac As String
        Public Property OznPosPr As String
        Public Property OznNapUr As String
    End Class

    Public Class PorezType
        Public Property Stopa As String
        Public Property Osnovica As String
        Public Property Iznos As String
    End Class

    Public Class PorezOstaloType
        Public Property Naziv As String
        Public Property Stopa As String
        Public Property Osnovica As String
        Public Property Iznos As String
    End Class

    Public Class NaknadaType
        Public Property NazivN As String
        Public Property IznosN As String
    End Class

    ''' <summary>Payment method: G cash, K card, C cheque, T transfer, O other.</summary>
    Public Enum NacinPlacanjaType
        G
        K
        C
        T
        O
    End Enum

    ''' <summary>Numbering sequence: N per device, P per business unit.</summary>
    Public Enum OznakaSlijednostiType
        N
        P
    End Enum

    ''' <summary>The tax service's answer to an invoice.</summary>
    Public Class RacunOdgovor
    End Class

End Namespace
