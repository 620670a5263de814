''' <summary>
''' Holds one product line as bindable data: each property keeps its value in a private field with a
''' default, and every setter except RbrArtikal raises PropertyChanged with the property's own name
''' so bound controls refresh. Integer keys start at -1, text starts as an empty string and Kolicina
''' starts at the Decimal default of 0. IsEditMode drives the derived IsNotEditMode, and Clean puts
''' every field back to those starting values through the setters, so listeners hear each reset.
''' </summary>
Public Class RadniNalogProizvod
    Implements ComponentModel.INotifyPropertyChanged

    Private _RbrArtikal As Integer = -1

    Public Property RbrArtikal As Integer
        Get
            Return _RbrArtikal
        End Get
        Set(value As Integer)
            ' Unlike the other setters, this one raises no PropertyChanged, so a bound view picks
            ' up a new value only when it reads the property again.
            _RbrArtikal = value
        End Set
    End Property
    Private _Sifra As String = String.Empty

    Public Property Sifra As String
        Get
            Return _Sifra
        End Get
        Set(value As String)
            _Sifra = value
            ' The string passed must match the property name exactly; if the property is renamed
            ' and this string is not, bound controls stay on the old value.
            NotifyPropertyChanged("Sifra")
        End Set
    End Property
    Private _Naziv As String = String.Empty

    Public Property Naziv As String
        Get
            Return _Naziv
        End Get
        Set(value As String)
            _Naziv = value
            NotifyPropertyChanged("Naziv")
        End Set
    End Property
    Private _Kolicina As Decimal

    Public Property Kolicina As Decimal
        Get
            Return _Kolicina
        End Get
        Set(value As Decimal)
            _Kolicina = value
            NotifyPropertyChanged("Kolicina")
        End Set
    End Property
    ''' <summary>
    ''' Starts at -1, the same value Clean writes back, so a fresh object and a cleaned one look
    ''' alike to callers.
    ''' </summary>
    Private _IDMjera As Integer = -1

    Public Property IDMjera As Integer
        Get
            Return _IDMjera
        End Get
        Set(value As Integer)
            _IDMjera = value
            NotifyPropertyChanged("IDMjera")
        End Set
    End Property
    Private _IDPorez As Integer = -1

    Public Property IDPorez As Integer
        Get
            Return _IDPorez
        End Get
        Set(value As Integer)
            _IDPorez = value
            NotifyPropertyChanged("IDPorez")
        End Set
    End Property
    Private _Komentar As String = String.Empty

    Public Property Komentar As String
        Get
            Return _Komentar
        End Get
        Set(value As String)
            _Komentar = value
            NotifyPropertyChanged("Komentar")
        End Set
    End Property
    Private _Napomena As String = String.Empty

    Public Property Napomena As String
        Get
            Return _Napomena
        End Get
        Set(value As String)
            _Napomena = value
            NotifyPropertyChanged("Napomena")
        End Set
    End Property
    Private _Dodatno1 As String = String.Empty

    Public Property Dodatno1 As String
        Get
            Return _Dodatno1
        End Get
        Set(value As String)
            _Dodatno1 = value
            NotifyPropertyChanged("Dodatno1")
        End Set
    End Property
    Private _Dodatno2 As String = String.Empty

    Public Property Dodatno2 As String
        Get
            Return _Dodatno2
        End Get
        Set(value As String)
            _Dodatno2 = value
            NotifyPropertyChanged("Dodatno2")
        End Set
    End Property
    Private _Dodatno3 As String = String.Empty

    Public Property Dodatno3 As String
        Get
            Return _Dodatno3
        End Get
        Set(value As String)
            _Dodatno3 = value
            NotifyPropertyChanged("Dodatno3")
        End Set
    End Property
    Private _Dodatno4 As String = String.Empty

    Public Property Dodatno4 As String
        Get
            Return _Dodatno4
        End Get
        Set(value As String)
            _Dodatno4 = value
            NotifyPropertyChanged("Dodatno4")
        End Set
    End Property
    Private _Dodatno5 As String = String.Empty

    Public Property Dodatno5 As String
        Get
            Return _Dodatno5
        End Get
        Set(value As String)
            _Dodatno5 = value
            NotifyPropertyChanged("Dodatno5")
        End Set
    End Property
    Private _Dodatno6 As String = String.Empty

    Public Property Dodatno6 As String
        Get
            Return _Dodatno6
        End Get
        Set(value As String)
            _Dodatno6 = value
            NotifyPropertyChanged("Dodatno6")
        End Set
    End Property

    Private _IsEditMode As Boolean

    Public Property IsEditMode As Boolean
        Get
            Return _IsEditMode
        End Get
        Set(value As Boolean)
            _IsEditMode = value
            NotifyPropertyChanged("IsEditMode")
            ' IsNotEditMode has no setter or field of its own, so this setter must announce it
            ' too; without this second call, controls bound to IsNotEditMode would keep the old
            ' value when edit mode flips.
            NotifyPropertyChanged("IsNotEditMode")
        End Set
    End Property

    Public ReadOnly Property IsNotEditMode As Boolean
        Get
            ' Computed on every read from _IsEditMode, so it can never disagree with IsEditMode.
            Return Not _IsEditMode
        End Get
    End Property

    ''' <summary>
    ''' Resets through the properties rather than the fields so each reset raises its notification,
    ''' except for RbrArtikal. A PropertyChanged handler running during this call may see a mix of
    ''' values: when Kolicina's event fires, Kolicina is already 0 while Sifra still holds its old
    ''' text.
    ''' </summary>
    Public Sub Clean()
        Me.RbrArtikal = -1
        Me.IDMjera = -1
        Me.IDPorez = -1
        Me.Kolicina = 0
        Me.Sifra = String.Empty
        Me.Naziv = String.Empty
        Me.Komentar = String.Empty
        Me.Napomena = String.Empty
        Me.Dodatno1 = String.Empty
        Me.Dodatno2 = String.Empty
        Me.Dodatno3 = String.Empty
        Me.Dodatno4 = String.Empty
        Me.Dodatno5 = String.Empty
        Me.Dodatno6 = String.Empty

        ' The final step leaves edit mode, which also raises the event for IsNotEditMode.
        Me.IsEditMode = False

    End Sub

    ''' <summary>
    ''' RaiseEvent with no subscribers does nothing, so setters can run before any binding exists;
    ''' being public, it also lets outside code force a refresh of any named property.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
