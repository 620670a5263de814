' Part of the stand-in for MigraDoc: readies MigraDocCore before a document is built or measured.
' MigraDocCore reads images through an ImageSource implementation that must be set first (here the
' ImageSharp one of PdfSharpCore), and finds fonts through a font resolver: the documents name
' Windows fonts (Arial, Tahoma …) that a Linux machine mostly lacks, so a family that is not
' installed is drawn in DejaVu Sans (fonts-dejavu-core), which holds the Croatian letters.
Imports PdfSharpCore.Fonts
Imports MigraDocCore.DocumentObjectModel.MigraDoc.DocumentObjectModel.Shapes

Namespace MigraDoc.DocumentObjectModel

    Friend Module Engine
        Private ReadOnly _lock As New Object
        Private _ready As Boolean

        Friend Sub Prepare()
            SyncLock _lock
                If _ready Then Return
                If ImageSource.ImageSourceImpl Is Nothing Then
                    ImageSource.ImageSourceImpl = New PdfSharpCore.Utils.ImageSharpImageSource(Of SixLabors.ImageSharp.PixelFormats.Rgba32)()
                End If
                GlobalFontSettings.FontResolver = New FallbackFontResolver()
                _ready = True
            End SyncLock
        End Sub

        ' A value handed to SetValue: a stand-in value becomes its MigraDocCore counterpart.
        Friend Function ToCore(value As Object) As Object
            If TypeOf value Is Unit Then Return DirectCast(value, Unit).Core
            If TypeOf value Is Color Then Return DirectCast(value, Color).Core
            Return value
        End Function

        ' The program writes Windows paths (folder\file): on Linux the same file is read with slashes.
        Friend Function ImageFromFile(fileName As String) As ImageSource.IImageSource
            Prepare()
            If Not IO.File.Exists(fileName) AndAlso IO.Path.DirectorySeparatorChar = "/"c Then
                fileName = fileName.Replace("\"c, "/"c)
            End If
            Return ImageSource.FromFile(fileName)
        End Function

        Private Class FallbackFontResolver
            Implements IFontResolver

            Private Const Fallback As String = "DejaVu Sans"
            Private ReadOnly _installed As New PdfSharpCore.Utils.FontResolver() With {.NullIfFontNotFound = True}

            Public ReadOnly Property DefaultFontName As String Implements IFontResolver.DefaultFontName
                Get
                    Return Fallback
                End Get
            End Property

            Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
                Dim info As FontResolverInfo = Nothing
                If Not String.IsNullOrEmpty(familyName) Then info = _installed.ResolveTypeface(familyName, isBold, isItalic)
                If info Is Nothing Then info = _installed.ResolveTypeface(Fallback, isBold, isItalic)
                Return info
            End Function

            Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
                Return _installed.GetFont(faceName)
            End Function
        End Class
    End Module

End Namespace
