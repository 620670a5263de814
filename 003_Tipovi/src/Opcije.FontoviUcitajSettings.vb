' Loads an operator's option settings from an XML file into this class's properties, and turns
' fonts into text and back so they can be stored in XML attributes. UcitajSetings picks the file
' and reads the attributes of the first element under the root. It maps each attribute by name
' onto a writable property through reflection and converts the text according to the property's
' type. Fonts pass through FontUcitajFont, which base64-decodes them and deserializes with
' FontBinder limiting the types allowed. DajFontString does the reverse for one of 26 font fields
' chosen by index, and UcitajFont uses the same index table to fill a field directly, with
' fallback fonts. PrinterNameConverter supplies the installed printer names as the fixed choice
' list for a string property.
Imports System.Xml
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports System.ComponentModel.Design.Serialization
Imports System.Drawing.Drawing2D
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing.Printing
Imports System.Collections.ObjectModel

Partial Public Class OpcijeOperater
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Fontovi do DB, potreba na izbor za korisnika !"


    ''' <summary>
    ''' Resolves only three full type names and ignores the assembly name. Any other type in the
    ''' stream throws SerializationException, which the callers catch, so data naming other types
    ''' does not load.
    ''' </summary>
    Private Class FontBinder
        Inherits SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Select Case typeName
                Case "System.Drawing.Font" : Return GetType(System.Drawing.Font)
                Case "System.Drawing.FontStyle" : Return GetType(FontStyle)
                Case "System.Drawing.GraphicsUnit" : Return GetType(GraphicsUnit)
            End Select
            Throw New SerializationException(typeName)
        End Function
    End Class

    ''' <summary>
    ''' Serializes the font field picked by koji and returns it as base64 text ready for an XML
    ''' attribute. FontUcitajFont and UcitajFont read this format back.
    ''' </summary>
    Private Function DajFontString(ByVal koji As Integer) As String
        Dim formatter As BinaryFormatter = New BinaryFormatter()
        Dim ms As MemoryStream = New MemoryStream()
        Try

            ' The index-to-field table must stay in step with UcitajFont. An index outside 0–25
            ' writes nothing, so the stream stays empty and the result is an empty string.
            Select Case koji
                Case 0
                    formatter.Serialize(ms, _PonudaFontV)
                Case 1
                    formatter.Serialize(ms, _PonudaFontM)
                Case 2
                    formatter.Serialize(ms, _FakturaFontV)
                Case 3
                    formatter.Serialize(ms, _FakturaFontM)
                Case 4
                    formatter.Serialize(ms, _PonudaFontF)
                Case 5
                    formatter.Serialize(ms, _FakturaFontF)
                Case 6
                    formatter.Serialize(ms, _IzvjestaFontM)
                Case 7
                    formatter.Serialize(ms, _IzvjestajFontV)
                Case 8
                    formatter.Serialize(ms, _FakturaFontNaslov)
                Case 9
                    formatter.Serialize(ms, _PonudaFontNaslov)
                Case 10
                    formatter.Serialize(ms, _OtpremnicaFontV)
                Case 11
                    formatter.Serialize(ms, _OtpremnicaFontM)
                Case 12
                    formatter.Serialize(ms, _OtpremnicaFontF)
                Case 13
                    formatter.Serialize(ms, _OtpremnicaFontNaslov)
                Case 14
                    formatter.Serialize(ms, _FakturaFontDodatno)
                Case 15
                    formatter.Serialize(ms, _PonudaFontDodatno)
                Case 16
                    formatter.Serialize(ms, _OtpremnicaFontDodatno)
                Case 17
                    formatter.Serialize(ms, _NarudzbenicaFontDodatno)
                Case 18
                    formatter.Serialize(ms, _NarudzbenicaFontF)
                Case 19
                    formatter.Serialize(ms, _NarudzbenicaFontV)
                Case 20
                    formatter.Serialize(ms, _NarudzbenicaFontM)
                Case 21
                    formatter.Serialize(ms, _NarudzbenicaFontNaslov)
                Case 22
                    formatter.Serialize(ms, _FakturaFontVNaziv)
                Case 23
                    formatter.Serialize(ms, _PonudaFontVNaziv)
                Case 24
                    formatter.Serialize(ms, _OtpremnicaFontVNaziv)
                Case 25
                    formatter.Serialize(ms, _NarudzbenicaFontVNaziv)
            End Select

            ' Base64 output uses only letters, digits, +, / and =, so FormatXml leaves it
            ' unchanged here. The call only guarantees the text is attribute-safe.
            Dim vrati As String = FormatXml(System.Convert.ToBase64String(ms.ToArray()))
            ms.Close()
            Return vrati

        Catch ex As Exception
            ' A serialization failure gives the same empty string as an unknown index, so callers
            ' see no exception.
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when the text is not valid base64, when the stream holds a type FontBinder
    ''' rejects, or when the result will not convert to a Font. UcitajSetings treats Nothing as
    ''' "keep the current value".
    ''' </summary>
    Private Function FontUcitajFont(ByVal InnerText As String) As System.Drawing.Font
        Dim retval As System.Drawing.Font = Nothing
        Try
            Dim formatter As BinaryFormatter = New BinaryFormatter()
            formatter.Binder = New FontBinder()
            Dim bytes() As Byte = System.Convert.FromBase64String(InnerText)
            Dim ms As MemoryStream = New MemoryStream(bytes)
            retval = formatter.Deserialize(ms)
            Return retval

        Catch ex As Exception
        End Try


        Return retval

    End Function

    ''' <summary>
    ''' Uses the same index table as DajFontString but assigns the backing field directly instead of
    ''' going through a property. On any failure only indices 0–9 and 17–21 get a fallback font;
    ''' indices 10–16 and 22–25 keep whatever they held before.
    ''' </summary>
    Private Function UcitajFont(ByVal InnerText As String, ByVal koji As Integer) As Byte

        Try
            Dim formatter As BinaryFormatter = New BinaryFormatter()
            formatter.Binder = New FontBinder()
            Dim bytes() As Byte = System.Convert.FromBase64String(InnerText)
            Dim ms As MemoryStream = New MemoryStream(bytes)

            Select Case koji
                Case 22
                    Me._FakturaFontVNaziv = formatter.Deserialize(ms)
                Case 23
                    Me._PonudaFontVNaziv = formatter.Deserialize(ms)
                Case 24
                    Me._OtpremnicaFontVNaziv = formatter.Deserialize(ms)
                Case 25
                    Me._NarudzbenicaFontVNaziv = formatter.Deserialize(ms)
                Case 21
                    Me._NarudzbenicaFontNaslov = formatter.Deserialize(ms)
                Case 20
                    Me._NarudzbenicaFontM = formatter.Deserialize(ms)
                Case 19
                    Me._NarudzbenicaFontV = formatter.Deserialize(ms)
                Case 18
                    Me._NarudzbenicaFontF = formatter.Deserialize(ms)
                Case 17
                    Me._NarudzbenicaFontDodatno = formatter.Deserialize(ms)
                Case 14
                    Me._FakturaFontDodatno = formatter.Deserialize(ms)
                Case 15
                    Me._PonudaFontDodatno = formatter.Deserialize(ms)
                Case 16
                    _OtpremnicaFontDodatno = formatter.Deserialize(ms)
                Case 10
                    _OtpremnicaFontV = formatter.Deserialize(ms)
                Case 11
                    _OtpremnicaFontM = formatter.Deserialize(ms)
                Case 12
                    _OtpremnicaFontF = formatter.Deserialize(ms)
                Case 13
                    _OtpremnicaFontNaslov = formatter.Deserialize(ms)
                Case 0
                    _PonudaFontV = formatter.Deserialize(ms)
                Case 1
                    _PonudaFontM = formatter.Deserialize(ms)
                Case 2
                    _FakturaFontV = formatter.Deserialize(ms)
                Case 3
                    _FakturaFontM = formatter.Deserialize(ms)
                Case 4
                    _PonudaFontF = formatter.Deserialize(ms)
                Case 5
                    _FakturaFontF = formatter.Deserialize(ms)
                Case 6
                    _IzvjestaFontM = formatter.Deserialize(ms)
                Case 7
                    _IzvjestajFontV = formatter.Deserialize(ms)
                Case 8
                    _FakturaFontNaslov = formatter.Deserialize(ms)
                Case 9
                    _PonudaFontNaslov = formatter.Deserialize(ms)
            End Select


        Catch ex As Exception
            ' Fallback fonts are regular style with a fixed size per slot. For example, index 19
            ' gets 11 points and index 18 gets 8 points.
            Select Case koji
                Case 21
                    _NarudzbenicaFontNaslov = New Drawing.Font("Tahoma", 9, FontStyle.Regular)
                Case 20
                    _NarudzbenicaFontM = New Drawing.Font("Tahoma", 9, FontStyle.Regular)
                Case 19
                    _NarudzbenicaFontV = New Drawing.Font("Tahoma", 11, FontStyle.Regular)
                Case 18
                    _NarudzbenicaFontF = New Drawing.Font("Tahoma", 8, FontStyle.Regular)
                Case 17
                    _NarudzbenicaFontDodatno = New Drawing.Font("Tahoma", 8, FontStyle.Regular)
                Case 0
                    _PonudaFontV = New Drawing.Font("Tahoma", 11, FontStyle.Regular)
                Case 1
                    _PonudaFontM = New Drawing.Font("Tahoma", 9, FontStyle.Regular)
                Case 2
                    _FakturaFontV = New Drawing.Font("Tahoma", 11, FontStyle.Regular)
                Case 3
                    _FakturaFontM = New Drawing.Font("Tahoma", 11, FontStyle.Regular)
                Case 4
                    _PonudaFontF = New Drawing.Font("Tahoma", 8, FontStyle.Regular)
                Case 5
                    _FakturaFontF = New Drawing.Font("Tahoma", 8, FontStyle.Regular)

                Case 6
                    _IzvjestaFontM = New Drawing.Font("Tahoma", 9, FontStyle.Regular)
                Case 7
                    _IzvjestajFontV = New Drawing.Font("Tahoma", 8, FontStyle.Regular)
                Case 8
                    _FakturaFontNaslov = New Drawing.Font("Tahoma", 9, FontStyle.Regular)
                Case 9
                    _PonudaFontNaslov = New Drawing.Font("Tahoma", 9, FontStyle.Regular)
            End Select
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Reads settings into this object. The ucitavam flag is true for the whole load and is cleared
    ''' on every exit path.
    ''' </summary>
    Public Function UcitajSetings(Optional ByVal file_name As String = Nothing) As Byte

        Try
            ucitavam = True
            Dim cFilename As String = String.Empty

            ' An explicit name wins, even an empty one. Otherwise a firm ID of 0 uses config.xml
            ' in the application folder, and any other ID uses a subfolder, e.g. _IDFirme = 3
            ' gives mAppPath\3\config.xml.
            If Not (file_name Is Nothing) Then
                cFilename = file_name
            ElseIf _IDFirme = 0 Then

                cFilename = mAppPath & "\config.xml"
            Else
                cFilename = mAppPath & "\" & _IDFirme.ToString & "\config.xml"
            End If

            ' A missing file, including an empty file_name, does nothing and leaves every property
            ' as it was.
            If System.IO.File.Exists(cFilename) Then
                XMLDOK = New XmlDocument()
                ' Without a resolver the loader does not fetch external resources such as DTDs
                ' referenced by the file.
                XMLDOK.XmlResolver = Nothing
                XMLDOK.Load(cFilename)

                Dim iAlpha As Integer
                Dim iGreen As Integer
                Dim iRed As Integer

                Dim xch As XmlNode
                ' Only a declaration with exactly this text is treated as a prolog, in which case
                ' the settings element is the first child of the second top-level node. Otherwise
                ' it is the first child of the first node.
                If XMLDOK.ChildNodes(0).InnerText = "version=""1.0"" standalone=""yes""" Then
                    xch = XMLDOK.ChildNodes(1).ChildNodes(0)
                Else
                    xch = XMLDOK.ChildNodes(0).ChildNodes(0)
                End If


                ' Each attribute sets at most one property. The inner Try means a bad value skips
                ' only that attribute and the rest still load.
                For Each ch As XmlAttribute In xch.Attributes()
                    Try
                        Dim pi As PropertyInfo = Me.[GetType]().GetProperty(ch.Name)
                        ' Unknown names, read-only properties and properties carrying any custom
                        ' attribute are all skipped.
                        If (Not (pi) Is Nothing) AndAlso (pi.GetCustomAttributes(False).Length = 0) AndAlso (pi.CanWrite) Then
                            Select Case pi.PropertyType.ToString
                                Case "System.String" : pi.SetValue(Me, ch.Value, Nothing)
                                Case "System.Boolean" : pi.SetValue(Me, CBool(ch.Value), Nothing)
                                Case "System.Byte" : pi.SetValue(Me, CByte(ch.Value), Nothing)
                                Case "System.Int32" : pi.SetValue(Me, CInt(ch.Value), Nothing)
                                ' Decimals are stored as OLE Automation currency, an integer
                                ' scaled by 10000. For example, "125000" loads as 12.5.
                                Case "System.Decimal" : pi.SetValue(Me, Decimal.FromOACurrency(CLng(ch.Value)), Nothing)
                                Case "System.Drawing.Color"
                                    ' Colors are stored as "A;R;G;B" and passed to FromArgb in
                                    ' that order. For example, "255;0;128;0" gives opaque green.
                                    ' Any other part count leaves the property unchanged.
                                    Dim strbrojevi() As String = ch.Value.Split(";".ToCharArray)
                                    If strbrojevi.Length = 4 Then
                                        iAlpha = CInt(strbrojevi(0))
                                        iRed = CInt(strbrojevi(1))
                                        iGreen = CInt(strbrojevi(2))
                                        Dim iBlue As Integer = CInt(strbrojevi(3))
                                        pi.SetValue(Me, System.Drawing.Color.FromArgb(iAlpha, iRed, iGreen, iBlue), Nothing)
                                    End If
                                Case "System.Drawing.Font"
                                    ' A font that fails to decode leaves the property's current
                                    ' font in place instead of setting Nothing.
                                    Dim font As Font = FontUcitajFont(ch.Value)
                                    If Not font Is Nothing Then pi.SetValue(Me, font, Nothing)
                                Case "System.DateTime"
                                    Try
                                        ' Dates are stored as the Int64 from DateTime.ToBinary, so
                                        ' kind and ticks round-trip exactly.
                                        pi.SetValue(Me, DateTime.FromBinary(CLng(ch.Value)), Nothing)
                                    Catch ex As Exception
                                    End Try
                                Case Else
                                    ' Any other property type receives the raw string. If the type
                                    ' does not accept it, SetValue throws and the inner Catch
                                    ' skips the attribute.
                                    pi.SetValue(Me, ch.Value, Nothing)
                            End Select
                        End If
                    Catch ex As Exception
                    End Try
                Next
                XMLDOK = Nothing

                ' Files without the VNaziv fonts fall back to the matching V font, so these four
                ' fields are not left Nothing when V was loaded.
                If (Me._FakturaFontVNaziv Is Nothing) Then Me._FakturaFontVNaziv = Me._FakturaFontV
                If (Me._PonudaFontVNaziv Is Nothing) Then Me._PonudaFontVNaziv = Me._PonudaFontV
                If (Me._OtpremnicaFontVNaziv Is Nothing) Then Me._OtpremnicaFontVNaziv = Me._OtpremnicaFontV
                If (Me._NarudzbenicaFontVNaziv Is Nothing) Then Me._NarudzbenicaFontVNaziv = Me._NarudzbenicaFontV


                ' When DostavnicaIspisSamoKolicina is true, the three _OtpremnicaArtikli fields
                ' are forced to 0 whatever the file held.
                If Me.DostavnicaIspisSamoKolicina = True Then
                    _OtpremnicaArtikliCijenaRabat = 0
                    _OtpremnicaArtikliRabatKN = 0
                    _OtpremnicaArtikliRabatPosto = 0
                End If


                ' After loading from an explicit path, the settings are written back through
                ' SpremiSettings. ucitavam is cleared first because otherwise it is reset only in
                ' Finally.
                If Not (file_name Is Nothing) AndAlso (file_name.Length > 0) Then
                    ucitavam = False
                    SpremiSettings(Nothing)
                End If

            End If
        Catch ex As Exception
            ' Errors are reported only for an explicitly named file. A failing default load is
            ' silent and keeps whatever properties were already set.
            If Not (file_name Is Nothing) Then MsgBox(ex.Message)
        Finally
            ucitavam = False
            XMLDOK = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Escapes the four XML-special characters for use in attribute text. Nothing gives an empty
    ''' string.
    ''' </summary>
    Public Function FormatXml(ByVal nesto As String) As String
        If Not (nesto Is Nothing) Then
            ' The ampersand must be replaced first. Otherwise the & in the entities added below
            ' would be escaped a second time. For example, "a<b" becomes "a&lt;b".
            Dim sivar As String = nesto.Replace("&", "&amp;")
            sivar = sivar.Replace("<", "&lt;")
            sivar = sivar.Replace(">", "&gt;")
            sivar = sivar.Replace("""", "&quot;")

            Return sivar
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Raises PropertyChanged for the named property, so bound controls can refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class

''' <summary>
''' Turns a string property into a drop-down of the printers installed on the machine.
''' </summary>
Public Class PrinterNameConverter
    Inherits StringConverter
    Public Overrides Function GetStandardValuesSupported( _
            ByVal context As System.ComponentModel.ITypeDescriptorContext) _
            As Boolean
        Return True
    End Function 'GetStandardValuesSupported
    ''' <summary>
    ''' Returning True limits the editor to the listed names, so free text cannot be typed in.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive( _
            ByVal context As System.ComponentModel.ITypeDescriptorContext) _
            As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValues( _
            ByVal context As System.ComponentModel.ITypeDescriptorContext) As _
            StandardValuesCollection
        Dim values As New Collection(Of String)()
        ' The list is built again on each call, so printers added or removed since the last call
        ' show up.
        Dim settings As System.Drawing.Printing.PrinterSettings.StringCollection = Printing.PrinterSettings.InstalledPrinters

        If Not (settings Is Nothing) Then
            For Each printer As String In settings
                values.Add(printer)
            Next
        End If
        Return New StandardValuesCollection(values)
    End Function 'GetStandardValues

End Class
