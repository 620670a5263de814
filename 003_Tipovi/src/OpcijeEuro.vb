' Holds the euro changeover display settings and persists them as attributes of one XML element,
' using the same reflection-driven ReadXml and WriteXml scheme as DokumentUnosDodatno. It also
' converts Decimal values through the OLE Automation currency form, a 64-bit integer scaled by
' 10,000. The auto-implemented properties do not call NotifyPropertyChanged, so change events are
' raised only when other code calls it.
Imports System.Xml
Imports System.ComponentModel
Imports System.Reflection
Public Class OpcijeEuro
    Implements INotifyPropertyChanged
#Region "Properties"

    Public Property EuroPrikazRujanViewed As Boolean

    Public Property EuroPrikazRujan As Boolean

    ''' <summary>
    ''' A String property has no case in ReadXml or WriteXml, so its attribute is written without a
    ''' value and is not read back; after loading, callers see the initial text.
    ''' </summary>
    Public Property EuroTecajString As String = "Tečaj :"

    Public Property EuroPrikazRujanRacuni As Boolean


    Public Property EuroPrikazRujanRacuniPredujam As Boolean


    Public Property EuroPrikazRujanCijeneArtikli As Boolean


    Public Property EuroPrikazRujanPonude As Boolean

    Public Property EuroPrikazRujanCijeneUsluge As Boolean

    Public Property EuroPrikazRujanCijeneNormativi As Boolean

    Public Property EuroPrikazRujanOtpremnice As Boolean

    Public Property OnlyEuroDontAsk As Boolean = False

    Public Property EuroSwitchViewed As Boolean

    Public Property EuroSwitchDontAskNovi As Boolean

    Public Property EuroSwitched As Boolean

    ''' <summary>
    ''' Being ReadOnly, this property has CanWrite False, so both ReadXml and WriteXml skip it and
    ''' its value comes from this initializer.
    ''' </summary>
    Public ReadOnly Property EuroTecaj As Decimal = 7.5345D


#End Region 'Properties
#Region "Publicmetode"
    Public Function ReadXml(xmlDok As XmlDocument, inNodeName As String) As Boolean
        Dim nd As XmlNode = xmlDok.DocumentElement(inNodeName)
        If nd IsNot Nothing Then
            For Each a As XmlAttribute In nd.Attributes

                Try
                    Dim pi As Reflection.PropertyInfo = Me.GetType.GetProperty(a.Name)

                    If (pi IsNot Nothing) AndAlso (pi.GetCustomAttributes(False).Length() = 0) AndAlso (pi.CanWrite) Then
                        Select Case pi.PropertyType.ToString
                            Case "System.Boolean"
                                pi.SetValue(Me, CBool(a.Value))
                            Case "System.Byte"
                                pi.SetValue(Me, CByte(a.Value))
                            Case "System.Decimal"
                                ' The attribute text is converted to Long implicitly and divided
                                ' by 10,000; for example, "75345" becomes 7.5345. No writable
                                ' property here is Decimal, so this case is not reached.
                                pi.SetValue(Me, Decimal.FromOACurrency(a.Value))
                        End Select
                    End If
                Catch ex As Exception

                End Try
            Next
        End If

    End Function

    Public Function WriteXml(xmlDok As XmlDocument, inNodeName As String) As Boolean

        Dim el As XmlElement = xmlDok.CreateNode(XmlNodeType.Element, inNodeName, "")
        Dim attrib As XmlAttribute

        For Each pi As Reflection.PropertyInfo In Me.GetType.GetProperties
            If (pi IsNot Nothing) AndAlso pi.CanWrite AndAlso (pi.GetCustomAttributes(False).Length() = 0) Then
                attrib = xmlDok.CreateAttribute(pi.Name)

                Select Case pi.PropertyType.ToString
                    Case "System.Decimal"
                        ' ToOACurrency multiplies by 10,000 and rounds to a Long, the inverse of
                        ' FromOACurrency in ReadXml.
                        attrib.Value = Decimal.ToOACurrency(pi.GetValue(Me, Nothing)).ToString
                    Case "System.Boolean"
                        attrib.Value = pi.GetValue(Me, Nothing).ToString
                    Case "System.Byte"
                        attrib.Value = pi.GetValue(Me, Nothing).ToString
                End Select
                el.Attributes.Append(attrib)

            End If
        Next

        xmlDok.DocumentElement.AppendChild(el)

    End Function

    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
End Class
