' Two property-only data classes with no behaviour: one holds an IBAN, a structured remittance
' reference and an entry reference as lookup input, and the other holds a matched document's
' identifiers, date, amounts and integer flags.
Imports System.Net, System.ComponentModel, System.Text, System.Windows.Forms
Imports Serilog

Public Class EPlatiTraziFakturaRequest
    Public Property Iban As String
    Public Property remittanceInformationStructured As String
    Public Property entryReference As String
End Class

Public Class EPlatiTraziFakturaResponse
    Public Property DocumentId As Integer
    Public Property Broj As Integer
    Public Property Datum As Date
    Public Property Sveukupno As Decimal
    Public Property PlacenoIznos As Decimal
    Public Property DokumentPoveznica As String
    Public Property DokumentVrsta As Integer
    Public Property Placeno As Integer
    Public Property Povezano As Integer
End Class
