''' <summary>
''' Draws a QR code as a square bitmap of the size given in pixels; QRBarkodGenerator uses it for the fiscal
''' QR code of receipts. The encoding is done by ZXing.Net.
''' </summary>
Public Class QRCodeGenerator

    Private ReadOnly _pxSize As Integer

    Sub New(ByVal pxSize As Integer)
        _pxSize = pxSize
    End Sub

    ''' <summary>The QR code of the text, pxSize by pxSize pixels, with the standard white quiet zone.</summary>
    Public Function Encode(ByVal text As String) As Bitmap
        Dim writer As New ZXing.BarcodeWriter With {
            .Format = ZXing.BarcodeFormat.QR_CODE,
            .Options = New ZXing.QrCode.QrCodeEncodingOptions With {.Width = _pxSize, .Height = _pxSize}
        }
        Return writer.Write(text)
    End Function

End Class
