Option Compare Text

Public Class Encoder
    Dim _sEncryptPassword As String = "AKSDGHSDJCMSDOFJCMSKLFJERITUCMLSDFJCM"
    Public Sub New(Optional ByVal sPassword As String = "")
        If sPassword.Length > 0 Then _sEncryptPassword = sPassword
    End Sub
    Public Function EnigmaEncrypt(ByVal message As String) As String
        message = EnkripcijaNeHr(message)
        If message = "" Or _sEncryptPassword = "" Then Return message
        Dim iLenMessage As Integer = Len(message)
        Dim iLenPass As Integer = Len(_sEncryptPassword)
        Dim i As Integer
        Dim iBaseChar As Int16
        Dim iPassChar As Int16
        Dim iCipherChar As Double
        Dim sCipher As String = String.Empty 'ovo mora biti String jer spremam hex vrijednosti
        For i = 1 To iLenMessage
            'Get next two characters, but convert to integer
            iBaseChar = Asc(Mid$(message, i, 1))
            iPassChar = Asc(Mid$(_sEncryptPassword, i Mod iLenPass + 1, 1))
            iCipherChar = iBaseChar + iPassChar
            'Convert if sum is above 255
            If iCipherChar > 255 Then
                iCipherChar -= 255
            End If
            'Convert Cipher character and add to cipher message
            sCipher += Right("0" + Hex(iCipherChar), 2)  'formatirano za dvoznamenkasti hex broj
        Next i
        Return sCipher
    End Function
    Public Function EnigmaDecrypt(ByVal message As String) As String
        If message = "" Or _sEncryptPassword = "" Then Return message
        'Declare variables
        Dim sMessage As String = String.Empty
        Dim lLenMessage As Integer = Len(message) \ 2
        Dim lLenPass As Integer = Len(_sEncryptPassword)
        Dim i As Integer
        Dim iCipherChar As Int16
        Dim iPassChar As Int16
        Dim iBaseChar As Integer
        'Loop through message
        On Error Resume Next
        For i = 1 To lLenMessage
            'Get two-digit hex number, and convert it
            iCipherChar = "&h" & Mid$(message, (i - 1) * 2 + 1, 2)
            'Get next password character
            iPassChar = Asc(Mid$(_sEncryptPassword, i Mod lLenPass + 1, 1))
            'Subtract character to get original character
            iBaseChar = iCipherChar - iPassChar
            'Convert if sum is below 0
            If iBaseChar < 0 Then
                iBaseChar += 255
            End If
            'Convert back to character and add to decoded message
            sMessage += Chr(iBaseChar)
        Next i
        'Return the decoded message
        Return EnkripcijaHr(sMessage)
    End Function
    Private Function EnkripcijaNeHr(strvrati As String) As String
        strvrati = strvrati.Replace("č", "<chh>")
        strvrati = strvrati.Replace("ž", "<zh>")
        strvrati = strvrati.Replace("ć", "<ch>")
        strvrati = strvrati.Replace("š", "<sh>")
        strvrati = strvrati.Replace("đ", "<dh>")
        strvrati = strvrati.Replace("Č", "<CHH>")
        strvrati = strvrati.Replace("Ž", "<ZH>")
        strvrati = strvrati.Replace("Ć", "<CH>")
        strvrati = strvrati.Replace("Š", "<SH>")
        strvrati = strvrati.Replace("Đ", "<DH>")
        Return strvrati
    End Function
    Private Function EnkripcijaHr(strvrati As String) As String
        strvrati = strvrati.Replace("<chh>", "č")
        strvrati = strvrati.Replace("<zh>", "ž")
        strvrati = strvrati.Replace("<ch>", "ć")
        strvrati = strvrati.Replace("<sh>", "š")
        strvrati = strvrati.Replace("<dh>", "đ")
        strvrati = strvrati.Replace("<CHH>", "Č")
        strvrati = strvrati.Replace("<ZH>", "Ž")
        strvrati = strvrati.Replace("<CH>", "Ć")
        strvrati = strvrati.Replace("<SH>", "Š")
        strvrati = strvrati.Replace("<DH>", "Đ")
        Return strvrati
    End Function
End Class
