''' <summary>
''' Globals of the e-invoice writer. The caller sets kOpcijeTvrtka (the company that issues the
''' invoice); Exporter's constructor sets kOpcijeLokalno. The operators' OIBs come from the
''' program's own kGlavna (001_Baza's Module1).
''' </summary>
Public Module Module1
    Public kOpcijeTvrtka As Tipovi.OpcijeTvrtka
    Public kOpcijeLokalno As Tipovi.OpcijeLokalno

    ''' <summary>
    ''' Splits an address into street and house number: the number is the last word when it starts
    ''' with a digit or is "bb" (bez broja), e.g. "Ilica 12a" gives "Ilica" and "12a". ulica = True
    ''' returns the street, False the number; an address without a number is all street.
    ''' </summary>
    Public Function DajAdresaSubstring(adresa As String, ulica As Boolean) As String
        Dim tekst As String = If(adresa, String.Empty).Trim()
        Dim razmak As Integer = tekst.LastIndexOfAny({" "c, ","c})
        Dim zadnjaRijec As String = tekst.Substring(razmak + 1)
        Dim imaBroj As Boolean = razmak >= 0 AndAlso zadnjaRijec.Length > 0 AndAlso
            (Char.IsDigit(zadnjaRijec(0)) OrElse zadnjaRijec.Equals("bb", StringComparison.OrdinalIgnoreCase))

        If ulica Then
            Return If(imaBroj, tekst.Substring(0, razmak).TrimEnd(" "c, ","c), tekst)
        End If
        Return If(imaBroj, zadnjaRijec, String.Empty)
    End Function

    ''' <summary>
    ''' The MIME type of an attachment by its file extension (with or without the dot), for the
    ''' attachment types EN 16931 allows; any other gives application/octet-stream.
    ''' </summary>
    Public Function DajMimeType(ekstenzija As String) As String
        Select Case If(ekstenzija, String.Empty).TrimStart("."c).ToLowerInvariant()
            Case "pdf" : Return "application/pdf"
            Case "png" : Return "image/png"
            Case "jpg", "jpeg" : Return "image/jpeg"
            Case "csv" : Return "text/csv"
            Case "xlsx" : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case "ods" : Return "application/vnd.oasis.opendocument.spreadsheet"
            Case Else : Return "application/octet-stream"
        End Select
    End Function
End Module
