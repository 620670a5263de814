' Holds program-wide option objects and converts fonts to and from text so they can be stored in
' XML. FontDajFontString binary-serializes a Font, Base64-encodes it and escapes it for XML.
' FontUcitajFont decodes such text and deserializes it through FontBinder, which admits only the
' font-related types it lists. Both functions return an empty result instead of throwing.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Module Module1
    ''' <summary>
    ''' These fields are shared by the whole program through the module; each stays Nothing until
    ''' some code assigns it.
    ''' </summary>
    Public bOpcijeLokalno As OpcijeLokalno
    Public CompanyOptions As OpcijeTvrtka
    Public bOpcijeOperater As OpcijeOperater

#Region "sFontSerializer"
    Public Function FontDajFontString(ByVal m_font As Drawing.Font) As String
        FontDajFontString = String.Empty
        Try
            Dim binary As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Dim mstream As MemoryStream = New MemoryStream()
            Dim abytes() As Byte
            binary.Serialize(mstream, m_font)
            abytes = mstream.ToArray()
            ' Base64 output contains only letters, digits, "+", "/" and "=", so FormatXml leaves
            ' it unchanged here.
            FontDajFontString = FormatXml(System.Convert.ToBase64String(abytes))
            mstream.Close()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the text is not valid Base64, when the stream names a type FontBinder
    ''' rejects, or when the result is not a Font.
    ''' </summary>
    Public Function FontUcitajFont(ByVal InnerText As String) As Drawing.Font
        FontUcitajFont = Nothing
        Try
            Dim binary As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            binary.Binder = New FontBinder()
            Dim abytes() As Byte
            abytes = System.Convert.FromBase64String(InnerText)
            Dim mstream As MemoryStream = New MemoryStream(abytes)
            Dim castedObject As Object = binary.Deserialize(mstream)
            FontUcitajFont = CType(castedObject, Drawing.Font)
        Catch ex As Exception
        End Try

    End Function
    Public Function FormatXml(nesto As String) As String
        If nesto Is Nothing Then
            FormatXml = String.Empty
        Else
            ' "&" is replaced first so the entities added by the later replaces are not escaped
            ' again. For example, a<b becomes a&lt;b. Apostrophes are left unchanged.
            FormatXml = nesto.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")

        End If
    End Function

    Private NotInheritable Class FontBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Matches on the full type name only and ignores the assembly name; any other type raises
        ''' SerializationException, which FontUcitajFont catches.
        ''' </summary>
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            For Each t As Type In {GetType(Drawing.Font), GetType(Drawing.FontStyle), GetType(Drawing.GraphicsUnit)}
                If t.FullName = typeName Then Return t
            Next
            Throw New SerializationException("Nedozvoljeni tip: " & typeName)
        End Function
    End Class

#End Region

End Module
