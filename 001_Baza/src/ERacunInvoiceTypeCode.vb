''' <summary>
''' The e-invoice's document kind (UNTDID 1001 code, ERacunEkstenzijaModel.InvoiceTypeCode):
''' 386 is the advance payment invoice.
''' </summary>
Public Enum ERacunInvoiceTypeCode
    node_386 = 386
End Enum
