' Persists eleven Boolean switches to and from attributes of one XML element. It uses reflection
' over the class's own public properties rather than a hand-written list. Each property keeps its
' state in a private Byte field holding 1 or 0, and raises PropertyChanged on every set, so a
' bound view refreshes even when the value is unchanged. WriteXml appends a child element, named
' by the caller, under the document's root. ReadXml later finds that element by the same name and
' pushes each attribute back through the property setters, which therefore also raise change
' notifications.
Imports System.Data.SQLite
Imports System.ComponentModel
Imports System.Xml
Public Class DokumentUnosDodatno
    Implements INotifyPropertyChanged

#Region "Atributi"

    ''' <summary>
    ''' Backing store for DokumentUnosDodatnoLink; the property maps True to 1 and False to 0, and
    ''' reads any value other than 1 as False. The other ten fields follow the same pattern for
    ''' their numbered properties.
    ''' </summary>
    Private _DokumentUnosDodatnoLink As Byte = 0
    Private _DokumentUnosDodatno1 As Byte = 0
    Private _DokumentUnosDodatno2 As Byte = 0
    Private _DokumentUnosDodatno3 As Byte = 0
    Private _DokumentUnosDodatno4 As Byte = 0
    Private _DokumentUnosDodatno5 As Byte = 0
    Private _DokumentUnosDodatno6 As Byte = 0
    Private _DokumentUnosDodatno7 As Byte = 0
    Private _DokumentUnosDodatno8 As Byte = 0
    Private _DokumentUnosDodatno9 As Byte = 0
    Private _DokumentUnosDodatno10 As Byte = 0


#End Region 'Atributi

#Region "Publicmetode"

    ''' <summary>
    ''' Looks up the first child of the root element with the given name and, for each attribute on
    ''' it, sets the public property of the same name. It skips attributes with no matching
    ''' property, properties carrying any custom attribute, read-only properties, and types other
    ''' than Boolean or Byte. If the element is absent nothing changes.
    ''' </summary>
    Public Function ReadXml(xmlDok As XmlDocument, inNodeName As String) As Boolean
        Dim nd As XmlNode = xmlDok.DocumentElement(inNodeName)
        If nd IsNot Nothing Then
            For Each a As XmlAttribute In nd.Attributes

                ' Each attribute is converted inside its own Try, so a value that CBool or CByte
                ' rejects, or a setter that throws, skips only that attribute and the rest are
                ' still read.
                Try
                    Dim pi As System.Reflection.PropertyInfo = Me.GetType.GetProperty(a.Name)

                    ' These are the same three checks as in WriteXml, so only properties that were
                    ' written can be read back; adding any attribute to a property takes it out of
                    ' both directions.
                    If (pi IsNot Nothing) AndAlso (pi.GetCustomAttributes(False).Length() = 0) AndAlso (pi.CanWrite) Then
                        Select Case pi.PropertyType.ToString
                            Case "System.Boolean"
                                ' SetValue goes through the property setter, so the Byte field is
                                ' stored as 1 or 0 and PropertyChanged is raised for this name.
                                ' For example, an attribute DokumentUnosDodatno3="True" sets
                                ' _DokumentUnosDodatno3 to 1.
                                pi.SetValue(Me, CBool(a.Value))
                            Case "System.Byte"
                                pi.SetValue(Me, CByte(a.Value))
                        End Select
                    End If
                Catch ex As Exception

                End Try
            Next
        End If

    End Function

    ''' <summary>
    ''' Builds a new element with the caller's name and adds one attribute per writable public
    ''' property that has no custom attributes. It then appends the element as the last child of the
    ''' document's root, so the document must already have a root element. Calling it twice with the
    ''' same name yields two such elements, and ReadXml reads only the first.
    ''' </summary>
    Public Function WriteXml(xmlDok As XmlDocument, inNodeName As String) As Boolean

        Dim el As XmlElement = xmlDok.CreateNode(XmlNodeType.Element, inNodeName, "")
        Dim attrib As XmlAttribute

        For Each pi As System.Reflection.PropertyInfo In Me.GetType.GetProperties
            If (pi IsNot Nothing) AndAlso pi.CanWrite AndAlso (pi.GetCustomAttributes(False).Length() = 0) Then
                attrib = xmlDok.CreateAttribute(pi.Name)

                Select Case pi.PropertyType.ToString
                    Case "System.Boolean"
                        ' Boolean.ToString gives "True" or "False", which CBool in ReadXml turns
                        ' back into the same value.
                        attrib.Value = pi.GetValue(Me, Nothing).ToString
                    Case "System.Byte"
                        attrib.Value = pi.GetValue(Me, Nothing).ToString
                End Select
                el.Attributes.Append(attrib)

            End If
        Next

        xmlDok.DocumentElement.AppendChild(el)

    End Function

#End Region 'Publicmetode

#Region "Properties"


    ''' <summary>
    ''' Getter and setter translate between the Boolean seen by callers and the 1/0 Byte kept in the
    ''' field; the setter raises PropertyChanged after storing, even if the value did not change.
    ''' The numbered properties below repeat this exactly for their own fields and names.
    ''' </summary>
    Public Property DokumentUnosDodatnoLink() As Boolean
        Get
            If _DokumentUnosDodatnoLink = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatnoLink = 1
            Else
                _DokumentUnosDodatnoLink = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatnoLink")
        End Set
    End Property
    Public Property DokumentUnosDodatno1() As Boolean
        Get
            If _DokumentUnosDodatno1 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno1 = 1
            Else
                _DokumentUnosDodatno1 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno1")

        End Set
    End Property
    Public Property DokumentUnosDodatno2() As Boolean
        Get
            If _DokumentUnosDodatno2 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno2 = 1
            Else
                _DokumentUnosDodatno2 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno2")

        End Set
    End Property
    Public Property DokumentUnosDodatno3() As Boolean
        Get
            If _DokumentUnosDodatno3 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno3 = 1
            Else
                _DokumentUnosDodatno3 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno3")

        End Set
    End Property
    Public Property DokumentUnosDodatno4() As Boolean
        Get
            If _DokumentUnosDodatno4 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno4 = 1
            Else
                _DokumentUnosDodatno4 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno4")

        End Set
    End Property
    Public Property DokumentUnosDodatno5() As Boolean
        Get
            If _DokumentUnosDodatno5 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno5 = 1
            Else
                _DokumentUnosDodatno5 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno5")

        End Set
    End Property
    Public Property DokumentUnosDodatno6() As Boolean
        Get
            If _DokumentUnosDodatno6 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno6 = 1
            Else
                _DokumentUnosDodatno6 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno6")

        End Set
    End Property
    Public Property DokumentUnosDodatno7() As Boolean
        Get
            If _DokumentUnosDodatno7 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno7 = 1
            Else
                _DokumentUnosDodatno7 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno7")

        End Set
    End Property
    Public Property DokumentUnosDodatno8() As Boolean
        Get
            If _DokumentUnosDodatno8 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno8 = 1
            Else
                _DokumentUnosDodatno8 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno8")

        End Set
    End Property
    Public Property DokumentUnosDodatno9() As Boolean
        Get
            If _DokumentUnosDodatno9 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno9 = 1
            Else
                _DokumentUnosDodatno9 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno9")

        End Set
    End Property
    Public Property DokumentUnosDodatno10() As Boolean
        Get
            If _DokumentUnosDodatno10 = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                _DokumentUnosDodatno10 = 1
            Else
                _DokumentUnosDodatno10 = 0
            End If
            NotifyPropertyChanged("DokumentUnosDodatno10")

        End Set
    End Property

#End Region 'Properties

#Region "Publicevents"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region 'Publicevents

#Region "Publicmetode"

    ''' <summary>
    ''' Raises PropertyChanged with the given name; the string must match a property name for bound
    ''' controls to refresh that property.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region 'Publicmetode

End Class
