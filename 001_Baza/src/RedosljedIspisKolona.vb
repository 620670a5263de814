Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' Base of the print templates: the order, width and visibility of the article columns
''' (RedosljedKolona), stored in the template's XML as a RedosljedKolona element after the Opcije
''' element, and the change notification the templates' properties raise.
''' </summary>
Public Class RedosljedIspisKolona
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _ImaPromijene As Boolean
    ''' <summary>Set when a column or an option changes. Its attribute keeps it out of the stored XML.</summary>
    <Category("Opcija")>
    Public Property ImaPromijene As Boolean
        Get
            Return _ImaPromijene
        End Get
        Set(ByVal value As Boolean)
            _ImaPromijene = value
            NotifyPropertyChanged("ImaPromijene")
        End Set
    End Property

    Public Property RedosljedKolona As New SortableBindingList(Of Kolona)

    ''' <summary>True for a property that is stored in the template's XML: one without custom attributes.</summary>
    Public Function ProvjeriPropertyAtributi(ByVal pInf As Reflection.PropertyInfo) As Boolean
        Return pInf.GetCustomAttributes(False).Length = 0
    End Function

    ''' <summary>Whether the column of that name is printed; a column the list lacks is not.</summary>
    Public Function ArtikliKolonaVidljiva(ByVal NazivKolone As String) As Boolean
        For Each k As Kolona In RedosljedKolona
            If k.NazivKolone = NazivKolone Then Return k.Vidljiva
        Next
        Return False
    End Function

    ''' <summary>The printed columns besides the ordinal number, which the exports size on its own.</summary>
    Public Function BrojVidljivihKolona() As Integer
        Return (From k As Kolona In RedosljedKolona Where k.Vidljiva AndAlso k.NazivKolone <> "RedniBroj").Count
    End Function

    ''' <summary>The sum of the printed columns' fill weights; each column gets its share of the width.</summary>
    Public Function KoloneFillUkupno() As Single
        Dim ukupno As Single = 0
        For Each k As Kolona In RedosljedKolona
            If k.Vidljiva Then ukupno += k.FillWeight
        Next
        Return ukupno
    End Function

    ''' <summary>Appends the columns to the template's root element, one Kolona element a column.</summary>
    Public Sub WriteRedosljedXml(ByVal xmlDoc As XmlDocument)
        Dim el As XmlElement = xmlDoc.CreateElement("RedosljedKolona")
        For Each k As Kolona In RedosljedKolona
            Dim kol As XmlElement = xmlDoc.CreateElement("Kolona")
            kol.SetAttribute("NazivKolone", k.NazivKolone)
            kol.SetAttribute("RedniBroj", k.RedniBroj.ToString)
            kol.SetAttribute("Vidljiva", k.Vidljiva.ToString)
            kol.SetAttribute("FillWeight", k.FillWeight.ToString)
            kol.SetAttribute("DisplayName", k.DisplayName)
            el.AppendChild(kol)
        Next
        xmlDoc.DocumentElement.AppendChild(el)
    End Sub

    ''' <summary>
    ''' Reads the columns back. A template without a RedosljedKolona element leaves the list empty,
    ''' and the template then builds its default columns.
    ''' </summary>
    Public Sub ReadRedosljedXml(ByVal xmlDoc As XmlDocument)
        RedosljedKolona.Clear()
        Dim el As XmlNode = xmlDoc.DocumentElement.SelectSingleNode("RedosljedKolona")
        If el Is Nothing Then Return
        For Each kol As XmlElement In el.SelectNodes("Kolona")
            RedosljedKolona.Add(New Kolona(kol.GetAttribute("NazivKolone"), CInt(kol.GetAttribute("RedniBroj")),
                                           CBool(kol.GetAttribute("Vidljiva")), CInt(kol.GetAttribute("FillWeight")),
                                           kol.GetAttribute("DisplayName")))
        Next
    End Sub

End Class
