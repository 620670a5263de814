' Holds the import switches of SinkronizacijaBaze as Boolean properties, along with the cleanup of
' its database connections. Each setter stores the value in its backing field. It then raises
' PropertyChanged and, after that, OpcijaPromijenjena, passing the property name as a string and,
' for the second event, the new value. Data binding and option listeners therefore both hear of
' every assignment, in that order. The Category, DisplayName and Description attributes only shape
' how a property editor such as a PropertyGrid groups and labels the switches. Dispose closes and
' releases both SQLite connections and then _MojSet.
Imports System.Data.SQLite
Imports System.ComponentModel


Partial Public Class SinkronizacijaBaze
    Implements IDisposable, INotifyPropertyChanged


#Region "DATAFIELDS"

#End Region
#Region "OPCIJE"

    ''' <summary>
    ''' A PropertyGrid sorts categories alphabetically, so the leading number in each Category
    ''' string sets the group order: "2. Prodaja", then "3. Osnovni podatci", then "4. Alati". The
    ''' setter does not compare against the old value, so assigning True twice raises both events
    ''' twice.
    ''' </summary>
    <Category("2. Prodaja")> _
    <DisplayName("Maloprodaja")> _
    Public Property UvozProdajaMaloprodaja() As Boolean
        Get
            Return _UvozProdajaMaloprodaja
        End Get
        Set(ByVal value As Boolean)
            _UvozProdajaMaloprodaja = value
            ' The name string must match the property name exactly, because binding clients look
            ' the property up by this text. A mismatch would leave bound controls showing a stale
            ' value.
            NotifyPropertyChanged("UvozProdajaMaloprodaja")
            NotifyOpcijaPromijenjena("UvozProdajaMaloprodaja", value)
        End Set
    End Property

    ''' <summary>
    ''' Three properties share the label "Maloprodaja" and differ only in Description. In the grid
    ''' they look alike except for the help text shown for the selected row.
    ''' </summary>
    <DisplayName("Maloprodaja")> _
    <Category("2. Prodaja")> _
    <Description("Otpremnice")> _
    Public Property UvozProdajaMaloprodajaOtpremnice() As Boolean
        Get
            Return _UvozProdajaMaloprodajaOtpremnice
        End Get
        Set(ByVal value As Boolean)
            _UvozProdajaMaloprodajaOtpremnice = value
            NotifyPropertyChanged("UvozProdajaMaloprodajaOtpremnice")
            NotifyOpcijaPromijenjena("UvozProdajaMaloprodajaOtpremnice", value)
        End Set
    End Property

    <Description("Računi")> _
    <DisplayName("Maloprodaja")> _
    <Category("2. Prodaja")> _
    Public Property UvozProdajaMaloprodajaRacuni() As Boolean
        Get
            Return _UvozProdajaMaloprodajaRacuni
        End Get
        Set(ByVal value As Boolean)
            _UvozProdajaMaloprodajaRacuni = value
            NotifyPropertyChanged("UvozProdajaMaloprodajaRacuni")
            NotifyOpcijaPromijenjena("UvozProdajaMaloprodajaRacuni", value)
        End Set
    End Property

    <Category("2. Prodaja")> _
    <DisplayName("Veleproadaja")> _
    Public Property UvozProdajaVeleprodaja() As Boolean
        Get
            Return _UvozProdajaVeleprodaja
        End Get
        Set(ByVal value As Boolean)
            _UvozProdajaVeleprodaja = value
            NotifyPropertyChanged("UvozProdajaVeleprodaja")
            NotifyOpcijaPromijenjena("UvozProdajaVeleprodaja", value)
        End Set
    End Property

    <DisplayName("Veleproadaja")> _
    <Category("2. Prodaja")> _
    <Description("Otpremnice")> _
    Public Property UvozProdajaVeleprodajaOtpremnice() As Boolean
        Get
            Return _UvozProdajaVeleprodajaOtpremnice
        End Get
        Set(ByVal value As Boolean)
            _UvozProdajaVeleprodajaOtpremnice = value
            NotifyPropertyChanged("UvozProdajaVeleprodajaOtpremnice")
            NotifyOpcijaPromijenjena("UvozProdajaVeleprodajaOtpremnice", value)
        End Set
    End Property

    <Category("2. Prodaja")> _
    <DisplayName("Veleproadaja")> _
    <Description("Računi")> _
    Public Property UvozProdajaVeleprodajaRacuni() As Boolean
        Get
            Return _UvozProdajaVeleprodajaRacuni
        End Get
        Set(ByVal value As Boolean)
            _UvozProdajaVeleprodajaRacuni = value
            NotifyPropertyChanged("UvozProdajaVeleprodajaRacuni")
            NotifyOpcijaPromijenjena("UvozProdajaVeleprodajaRacuni", value)
        End Set
    End Property

    ''' <summary>
    ''' This property carries no attributes, so a PropertyGrid lists it under its own name in the
    ''' default Misc category rather than in the "3. Osnovni podatci" group.
    ''' </summary>
    Public Property UvozOsnovni() As Boolean
        Get
            Return _UvozOsnovni
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovni = value
            NotifyPropertyChanged("UvozOsnovni")
            NotifyOpcijaPromijenjena("UvozOsnovni", value)
        End Set
    End Property

    <DisplayName("Porezi")> _
    <Category("3. Osnovni podatci")> _
    Public Property UvozOsnovniPorezi() As Boolean
        Get
            Return _UvozOsnovniPorezi
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniPorezi = value
            NotifyPropertyChanged("UvozOsnovniPorezi")
            NotifyOpcijaPromijenjena("UvozOsnovniPorezi", value)
        End Set
    End Property

    <DisplayName("Artikli")> _
    <Category("3. Osnovni podatci")> _
    Public Property UvozOsnovniArtikli() As Boolean
        Get
            Return _UvozOsnovniArtikli
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniArtikli = value
            NotifyPropertyChanged("UvozOsnovniArtikli")
            NotifyOpcijaPromijenjena("UvozOsnovniArtikli", value)
        End Set
    End Property

    <Category("3. Osnovni podatci")> _
    <DisplayName("Usluge")> _
    Public Property UvozOsnovniUsluge() As Boolean
        Get
            Return _UvozOsnovniUsluge
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniUsluge = value
            NotifyPropertyChanged("UvozOsnovniUsluge")
            NotifyOpcijaPromijenjena("UvozOsnovniUsluge", value)
        End Set
    End Property

    <Category("3. Osnovni podatci")> _
    <DisplayName("Dobavljači i kupci")> _
    Public Property UvozOsnovniPartneri() As Boolean
        Get
            Return _UvozOsnovniPartneri
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniPartneri = value
            NotifyPropertyChanged("UvozOsnovniPartneri")
            NotifyOpcijaPromijenjena("UvozOsnovniPartneri", value)
        End Set
    End Property

    <Category("3. Osnovni podatci")> _
    <DisplayName("Normativi i grupe artikala")> _
    Public Property UvozOsnovniNormativiGrupe() As Boolean
        Get
            Return _UvozOsnovniNormativiGrupe
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniNormativiGrupe = value
            NotifyPropertyChanged("UvozOsnovniNormativiGrupe")
            NotifyOpcijaPromijenjena("UvozOsnovniNormativiGrupe", value)
        End Set
    End Property

    <DisplayName("Normativi i grupe artikala")> _
    <Description("Normativi")> _
    <Category("3. Osnovni podatci")> _
    Public Property UvozOsnovniNormativiGrupeNormativi() As Boolean
        Get
            Return _UvozOsnovniNormativiGrupeNormativi
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniNormativiGrupeNormativi = value
            NotifyPropertyChanged("UvozOsnovniNormativiGrupeNormativi")
            NotifyOpcijaPromijenjena("UvozOsnovniNormativiGrupeNormativi", value)
        End Set
    End Property

    ''' <summary>
    ''' Listing attributes in one bracket, separated by commas, is equivalent to the separate
    ''' brackets used elsewhere. Attribute order has no effect on how the grid shows the property.
    ''' </summary>
    <Category("3. Osnovni podatci"), _
    Description("Grupe artikala"), _
    DisplayName("Normativi i grupe artikala")> _
    Public Property UvozOsnovniNormativiGrupeGrupe() As Boolean
        Get
            Return _UvozOsnovniNormativiGrupeGrupe
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniNormativiGrupeGrupe = value
            NotifyPropertyChanged("UvozOsnovniNormativiGrupeGrupe")
            NotifyOpcijaPromijenjena("UvozOsnovniNormativiGrupeGrupe", value)
        End Set
    End Property

    <DisplayName("Žiro računi")> _
    <Category("3. Osnovni podatci")> _
    Public Property UvozOsnovniZiroRacuni() As Boolean
        Get
            Return _UvozOsnovniZiroRacuni
        End Get
        Set(ByVal value As Boolean)
            _UvozOsnovniZiroRacuni = value
            NotifyPropertyChanged("UvozOsnovniZiroRacuni")
            NotifyOpcijaPromijenjena("UvozOsnovniZiroRacuni", value)
        End Set
    End Property


    ''' <summary>
    ''' With a Category but no DisplayName, this switch appears in the "4. Alati" group under its
    ''' property name.
    ''' </summary>
    <Category("4. Alati")> _
    Public Property UvozAlati() As Boolean
        Get
            Return _UvozAlati
        End Get
        Set(ByVal value As Boolean)
            _UvozAlati = value
            NotifyPropertyChanged("UvozAlati")
            NotifyOpcijaPromijenjena("UvozAlati", value)
        End Set
    End Property

    <Category("4. Alati")> _
    <DisplayName("Planer")> _
    Public Property UvozAlatiPlaner() As Boolean
        Get
            Return _UvozAlatiPlaner
        End Get
        Set(ByVal value As Boolean)
            _UvozAlatiPlaner = value
            NotifyPropertyChanged("UvozAlatiPlaner")
            NotifyOpcijaPromijenjena("UvozAlatiPlaner", value)
        End Set
    End Property

    <DisplayName("Fondovi")> _
    <Category("4. Alati")> _
    Public Property UvozAlatiFondovi() As Boolean
        Get
            Return _UvozAlatiFondovi
        End Get
        Set(ByVal value As Boolean)
            _UvozAlatiFondovi = value
            NotifyPropertyChanged("UvozAlatiFondovi")
            NotifyOpcijaPromijenjena("UvozAlatiFondovi", value)
        End Set
    End Property

    <Category("4. Alati")> _
    <DisplayName("Tečajna lista")> _
    Public Property UvozAlatiTecajna() As Boolean
        Get
            Return _UvozAlatiTecajna
        End Get
        Set(ByVal value As Boolean)
            _UvozAlatiTecajna = value
            NotifyPropertyChanged("UvozAlatiTecajna")
            NotifyOpcijaPromijenjena("UvozAlatiTecajna", value)
        End Set
    End Property

    <DisplayName("Podsjetnik")> _
    <Category("4. Alati")> _
    Public Property UvozAlatiPodsjetnik() As Boolean
        Get
            Return _UvozAlatiPodsjetnik
        End Get
        Set(ByVal value As Boolean)
            _UvozAlatiPodsjetnik = value
            NotifyPropertyChanged("UvozAlatiPodsjetnik")
            NotifyOpcijaPromijenjena("UvozAlatiPodsjetnik", value)
        End Set
    End Property
#End Region

#Region "EVENTS"

    ''' <summary>
    ''' Delegate signatures for progress reporting: two pass an Integer count, one passes a table
    ''' name, and one passes nothing.
    ''' </summary>
    Public Delegate Sub UvozTablicaUkupnoEventHandler(ByVal _UkupnoTablica As Integer)
    Public Delegate Sub UvozTablicaNapredEventHandler(ByVal _ImeTablice As String)
    Public Delegate Sub UvozPodatakaUkupnoEventHandler(ByVal _UkupnoPodataka As Integer)
    Public Delegate Sub UvozPodatakNapredEventHandler()

    ''' <summary>
    ''' Raised only through NotifyPropertyChanged, once per assignment to any option property.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "DISPOSE"

    ''' <summary>
    ''' Follows the standard dispose pattern. disposing is True when called from Dispose() and False
    ''' on a finalizer path, where managed objects such as the connections must not be touched
    ''' because they may already have been finalized.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                If KonekcijaBaza IsNot Nothing Then
                    ' Each connection has its own Try, so an exception from the first does not
                    ' stop the second connection or _MojSet from being released. If Close throws,
                    ' the Dispose call and the reset to Nothing for that connection are skipped,
                    ' and the exception is swallowed.
                    Try
                        KonekcijaBaza.Close()
                        KonekcijaBaza.Dispose()
                        ' Resetting to Nothing makes the IsNot Nothing check fail on any later
                        ' pass, so the connection is not closed twice.
                        KonekcijaBaza = Nothing
                    Catch ex As Exception
                    End Try
                End If
                If KonekcijaBazaBackup IsNot Nothing Then
                    Try
                        KonekcijaBazaBackup.Close()
                        KonekcijaBazaBackup.Dispose()
                        KonekcijaBazaBackup = Nothing
                    Catch ex As Exception
                    End Try
                End If

                ' Released last, after both connections are closed.
                _MojSet.Dispose()
            End If
        End If

        ' Set outside the disposing branch, so after either path a second call to Dispose skips
        ' all cleanup.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, because its
        ' resources were already released by Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "NOTIFY"

    Private Sub NotifyOpcijaPromijenjena(ByVal naziv_opcija As String, ByVal opcija_value As Boolean)
        ' VB's RaiseEvent does nothing when no handler is attached, so setters can be called
        ' before anyone subscribes.
        RaiseEvent OpcijaPromijenjena(naziv_opcija, opcija_value)
    End Sub

    Private Sub NotifyPropertyChanged(ByVal info As String)
        ' Me is the sender, so a handler listening to several objects can tell which instance
        ' changed. The argument carries only the name, not the new value.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region

#Region "EVENTS"

    ''' <summary>
    ''' Matches the two arguments NotifyOpcijaPromijenjena passes: the option's property name and
    ''' its new Boolean value. For example, setting UvozAlatiPlaner to True delivers
    ''' ("UvozAlatiPlaner", True).
    ''' </summary>
    Public Delegate Sub OpcijaPromijenjenaEventHandler(ByVal naziv_opcije As String, ByVal opcija_value As Boolean)
    Public Delegate Sub ProgresNapredEventHandler()
    Public Delegate Sub ProgresOpisEventHandler(ByVal message As String)

#End Region

End Class
