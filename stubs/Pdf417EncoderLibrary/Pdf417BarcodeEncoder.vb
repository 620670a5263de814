' Stand-in for the outside PDF417 encoder library (it can't be had here): the encoder with the members the
' program uses, handing the encoding on to ZXing.Net's PDF417 writer. See README.md, "Stand-ins".
Imports System.Drawing
Imports System.Drawing.Imaging
Imports ZXing
Imports ZXing.Common
Imports ZXing.PDF417
Imports ZXing.PDF417.Internal

Namespace Pdf417EncoderLibrary

    ''' <summary>How the data is compacted into codewords: the program asks for byte compaction.</summary>
    Public Enum EncodingControl
        ByteOnly
    End Enum

    ''' <summary>The PDF417 error correction level the program uses; the value is the level.</summary>
    Public Enum ErrorCorrectionLevel
        Level_4 = 4
    End Enum

    Public Class Pdf417BarcodeEncoder

        Public Property EncodingControl As EncodingControl
        Public Property ErrorCorrection As ErrorCorrectionLevel = ErrorCorrectionLevel.Level_4
        ''' <summary>Width of the narrowest bar (one module), in pixels.</summary>
        Public Property NarrowBarWidth As Integer = 2
        ''' <summary>Height of one row, in narrow bar widths (1 to 4).</summary>
        Public Property RowHeight As Integer = 3
        ''' <summary>White margin around the code, in narrow bar widths.</summary>
        Public Property QuietZone As Integer = 2
        ''' <summary>Number of data columns of the code.</summary>
        Public Property DefaultDataColumns As Integer = 3

        Private _matrica As BitMatrix

        ''' <summary>Encodes the text (each character as one ISO-8859-2 byte, as the HUB-3 slip has it) with the settings above.</summary>
        Public Sub Encode(text As String)
            Dim opcije As New PDF417EncodingOptions With {
                .ErrorCorrection = CType(ErrorCorrection, PDF417ErrorCorrectionLevel),
                .Compaction = Compaction.BYTE,
                .CharacterSet = "ISO-8859-2",
                .AspectRatio = CType(Math.Min(Math.Max(RowHeight, 1), 4), PDF417AspectRatio),
                .Dimensions = New Dimensions(DefaultDataColumns, DefaultDataColumns, 3, 90),
                .Margin = QuietZone,
                .Width = 0,
                .Height = 0
            }
            Dim writer As New BarcodeWriter With {.Format = BarcodeFormat.PDF_417, .Options = opcije}
            _matrica = writer.Encode(text)
        End Sub

        ''' <summary>The last encoded code as a black and white bitmap, NarrowBarWidth pixels a module.</summary>
        Public Function CreateBarcodeBitmap() As Bitmap
            Dim m As Integer = Math.Max(NarrowBarWidth, 1)
            Dim bmp As New Bitmap(_matrica.Width * m, _matrica.Height * m, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                For y As Integer = 0 To _matrica.Height - 1
                    For x As Integer = 0 To _matrica.Width - 1
                        If _matrica(x, y) Then g.FillRectangle(Brushes.Black, x * m, y * m, m, m)
                    Next
                Next
            End Using
            Return bmp
        End Function

    End Class

End Namespace
