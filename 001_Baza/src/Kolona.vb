' Holds one column's settings: name, position, visibility, fill weight and caption. Setting
' DisplayName, RedniBroj, Vidljiva or FillWeight raises PropertyChanged unless MjenjamRaspored is
' True, so a caller can change several values without notifications.
Imports System.ComponentModel
Public Class Kolona
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' While True, the four notifying setters store the value but raise no event. It defaults to
    ''' False.
    ''' </summary>
    Public Property MjenjamRaspored As Boolean
    Private _DisplayName As String
    Sub New(inNaziv As String, inRbr As Integer, inVisible As Boolean,
            inFillweight As Integer,
            Optional ByVal inDisplayName As String = "")
        ' Each assignment here raises PropertyChanged, but no handler can be attached before New
        ' returns, so nothing receives these events.
        Me.NazivKolone = inNaziv
        Me.RedniBroj = inRbr
        Me.Vidljiva = inVisible
        Me.FillWeight = inFillweight
        ' An empty caption falls back to the column name, e.g. ("Cijena", 2, True, 50) gives
        ' DisplayName "Cijena".
        If inDisplayName.Length = 0 Then
            Me.DisplayName = Me.NazivKolone
        Else
            Me.DisplayName = inDisplayName
        End If
    End Sub
    Public Property DisplayName As String
        Set(value As String)
            _DisplayName = value
            If Not MjenjamRaspored Then
                NotifyPropertyChanged("DisplayName")
            End If

        End Set
        Get
            Return _DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Auto-property, so changing the name never raises PropertyChanged.
    ''' </summary>
    Public Property NazivKolone As String
    Private _Redni As Integer
    Public Property RedniBroj As Integer
        Get
            Return _Redni
        End Get
        Set(value As Integer)
            _Redni = value
            If Not MjenjamRaspored Then
                NotifyPropertyChanged("RedniBroj")
            End If
        End Set
    End Property
    Private _Vidljiva As Boolean
    Public Property Vidljiva As Boolean
        Get
            Return _Vidljiva
        End Get
        Set(value As Boolean)
            _Vidljiva = value
            If Not MjenjamRaspored Then
                NotifyPropertyChanged("Vidljiva")
            End If
        End Set
    End Property
    Private _FillWeight As Integer
    Public Property FillWeight As Integer
        Get
            Return _FillWeight
        End Get
        Set(value As Integer)
            _FillWeight = value
            If Not MjenjamRaspored Then
                NotifyPropertyChanged("FillWeight")
            End If
        End Set
    End Property
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The string passed in must match the property's name exactly, or listeners bound to that
    ''' property miss the change.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
