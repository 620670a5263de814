' Turns the eRacunProvider enumeration into display/value pairs for selection lists and reads each
' member's Description attribute. GetProviderItems walks every enum value and uses its description
' as both the shown text and the stored value. As a result, saved settings hold the description
' rather than the enum name.
Imports System.ComponentModel

Public NotInheritable Class eRacunProviderHelper
    Private Sub New()
    End Sub

    Public NotInheritable Class ProviderOption
        Private ReadOnly _displayName As String
        Private ReadOnly _value As String

        Public Sub New(displayName As String, providerValue As String)
            _displayName = displayName
            _value = providerValue
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return _displayName
            End Get
        End Property

        Public ReadOnly Property Value As String
            Get
                Return _value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Items follow the order that Enum.GetValues returns, which is by underlying numeric value.
    ''' </summary>
    Public Shared Function GetProviderItems() As List(Of ProviderOption)
        Dim lst As List(Of ProviderOption) = New List(Of ProviderOption)()
        For Each otv As eRacunProvider In System.[Enum].GetValues(GetType(eRacunProvider))
            Dim naziv As Object = otv.GetDescription()
            lst.Add(New ProviderOption(naziv, naziv))
        Next

        Return lst
    End Function

    Public Shared ReadOnly Property DefaultValue As String
        Get
            Return eRacunProvider.NijeOdabrano.GetDescription()
        End Get
    End Property
End Class

Public Module eRacunProviderExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDescription(provider As eRacunProvider) As String
        ' Looks up the enum field whose name matches the value and reads its DescriptionAttribute;
        ' a member without one falls back to its name.
        Dim d As Object = CType(Attribute.GetCustomAttribute(provider.[GetType]().GetField(provider.ToString()), GetType(DescriptionAttribute)), DescriptionAttribute)
        Dim o As Object = If(d Is Nothing, Nothing, d.Description)
        Return If(o, provider.ToString())
    End Function
End Module
