''' <summary>
''' The rest of OpcijeOperater (the operator's screen and print settings, kept in config.xml):
''' its constructor and the settings the program reads that the other parts do not hold.
''' </summary>
Partial Public Class OpcijeOperater

    Private _DostavniceKomentarZbirno As Byte
    Private _InozemniPitajValutaNacin As Byte
    Private _InozemniValutaZadano As Byte

    ''' <summary>
    ''' appPath is the folder of config.xml (company 0; company N uses appPath\N\config.xml). Without
    ''' it, the local settings' DatabaseDirectory is used, else the program's folder.
    ''' </summary>
    Public Sub New(Optional ByVal appPath As String = Nothing)
        If String.IsNullOrEmpty(appPath) Then
            If bOpcijeLokalno IsNot Nothing Then appPath = bOpcijeLokalno.DatabaseDirectory Else appPath = AppDomain.CurrentDomain.BaseDirectory
        End If
        mAppPath = appPath.TrimEnd("\"c, "/"c)
        ' Every text setting starts empty, not Nothing: SpremiSettings writes each with ToString.
        For Each polje As Reflection.FieldInfo In GetType(OpcijeOperater).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If polje.FieldType Is GetType(String) AndAlso polje.GetValue(Me) Is Nothing Then polje.SetValue(Me, String.Empty)
        Next
        ' The report fonts until config.xml sets them, UcitajFont's fallback: every report reads them.
        _IzvjestaFontM = New Font("Tahoma", 9, FontStyle.Regular)
        _IzvjestajFontV = New Font("Tahoma", 8, FontStyle.Regular)
        bOpcijeOperater = Me
    End Sub

    ''' <summary>
    ''' Delivery notes print quantities only: no price and discount columns.
    ''' </summary>
    Public Property DostavnicaIspisSamoKolicina() As Boolean
        Get
            If _DostavnicaIspisSamoKolicina = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _DostavnicaIspisSamoKolicina = 1 Else _DostavnicaIspisSamoKolicina = 0
            NotifyPropertyChanged("DostavnicaIspisSamoKolicina")
        End Set
    End Property

    ''' <summary>
    ''' Offers use retail prices (with tax) instead of wholesale ones.
    ''' </summary>
    Public Property PonudeCijeneMaloprodaja() As Boolean
        Get
            If _PonudeCijeneMaloprodaja = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _PonudeCijeneMaloprodaja = 1 Else _PonudeCijeneMaloprodaja = 0
            NotifyPropertyChanged("PonudeCijeneMaloprodaja")
        End Set
    End Property

    ''' <summary>
    ''' The comments of several delivery notes taken into one document are joined.
    ''' </summary>
    Public Property DostavniceKomentarZbirno() As Boolean
        Get
            If _DostavniceKomentarZbirno = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _DostavniceKomentarZbirno = 1 Else _DostavniceKomentarZbirno = 0
            NotifyPropertyChanged("DostavniceKomentarZbirno")
        End Set
    End Property

    ''' <summary>
    ''' How a foreign customer's document asks for the currency; 3 prints the amounts in the
    ''' document's currency as well.
    ''' </summary>
    Public Property InozemniPitajValutaNacin() As Byte
        Get
            Return _InozemniPitajValutaNacin
        End Get
        Set(ByVal Value As Byte)
            _InozemniPitajValutaNacin = Value
            NotifyPropertyChanged("InozemniPitajValutaNacin")
        End Set
    End Property

    ''' <summary>
    ''' With InozemniPitajValutaNacin 3, the totals in the base currency are printed too.
    ''' </summary>
    Public Property InozemniValutaZadano() As Boolean
        Get
            If _InozemniValutaZadano = 0 Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then _InozemniValutaZadano = 1 Else _InozemniValutaZadano = 0
            NotifyPropertyChanged("InozemniValutaZadano")
        End Set
    End Property

End Class
