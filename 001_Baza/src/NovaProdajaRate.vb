''' <summary>
''' Builds and keeps a sale's installment plan as a DataTable with one row per installment (number,
''' due date, amount), with its settings exposed through INotifyPropertyChanged for binding. The
''' constructor creates the table and fills it. Setting BrojRata rebuilds every row, changes to the
''' date settings rewrite only the Datum column, and changes to the increased total or its
''' percentage rewrite only Iznos. IznosProdajeUvecan and UvecanjePosto are derived from each other
''' against IznosDokument. The _mjenjam flag stops that pair from recursing and decides which
''' property raises PropertyChanged. Amounts are split into equal rounded shares with the last row
''' taking the remainder, and dates are chained from Datum one step per row.
''' </summary>
Public Class NovaProdajaRate : Implements ComponentModel.INotifyPropertyChanged, IDisposable
    Private _TablaRate As DataTable
    Private _Datum As DateTime
    Private _BrojRata As Integer = 12
    ''' <summary>
    ''' Selects how due dates advance: 0 monthly on a day of the month, 1 every _SvakihBrojDana
    ''' units, 2 on an nth weekday of each following month; the date loops leave dates unchanged for
    ''' other values.
    ''' </summary>
    Private _OpcijaRate As Integer
    Private _BoolArtikalNaziv As Boolean
    Private _UkupnoIznosRacuna As Decimal
    Private _SvakogDatumaUMjesecu As Integer
    Private _SvakihBrojDana As Integer = 30
    ''' <summary>
    ''' Unit for _SvakihBrojDana when _OpcijaRate is 1: 0 days, 1 weeks, 2 months, 3 years.
    ''' </summary>
    Private _SvakihBrojDanaValuta As Integer
    Private _SvakogDanaUMjesecuKoji As Integer
    ''' <summary>
    ''' Weekday for _OpcijaRate 2, from 0 for Monday to 4 for Friday; _SvakogDanaUMjesecuKoji is the
    ''' zero-based occurrence of that weekday within the month.
    ''' </summary>
    Private _SvakogDanaUMjesecuDan As Integer
    Private _IznosDokument As Decimal
    Private _UvecanjePosto As Decimal
    Private _IznosProdajeUvecan As Decimal
    Private _DodatniTekstArtikli As String = bOpcijeTvrtka.DodajUArtikalNazivTekst
    ''' <summary>
    ''' Re-entrancy guard set while one setter drives another, so the inner setter does not start a
    ''' second recalculation.
    ''' </summary>
    Private _mjenjam As Boolean
    Private _Sustav As Integer
    Private disposedValue As Boolean = False ' Za određivanje suvišnih poziva
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Sub New(m_datum As DateTime, decIznosDokument As Decimal, m_sustav As Integer)
        _Sustav = m_sustav
        _Datum = m_datum
        _SvakogDatumaUMjesecu = _Datum.Day
        ' The table must exist before BrojRataPromijenjen fills it, and both amount fields must be
        ' set first because the row amounts are taken from _IznosProdajeUvecan.
        InicijalizirajTablice()
        _IznosDokument = decIznosDokument
        _IznosProdajeUvecan = _IznosDokument
        BrojRataPromijenjen()
    End Sub
    Public Property Sustav As Integer
        Get
            Return _Sustav
        End Get
        Set(value As Integer)
            _Sustav = value
            NotifyPropertyChanged("Sustav")
        End Set
    End Property
    Public Property DodatniTekstArtikli As String
        Get
            Return _DodatniTekstArtikli
        End Get
        Set(value As String)
            _DodatniTekstArtikli = value
        End Set
    End Property

    Public Property IznosProdajeUvecan As Decimal
        Get
            Return _IznosProdajeUvecan
        End Get
        Set(value As Decimal)
            _IznosProdajeUvecan = value
            ' A direct set recomputes the percentage and notifies nothing itself; the notification
            ' comes only when UvecanjePosto drives this setter with _mjenjam already set.
            If Not _mjenjam Then
                If _IznosProdajeUvecan >= _IznosDokument Then
                    _mjenjam = True
                    RacunajPostoUvecanje()
                    _mjenjam = False
                End If
            Else
                NotifyPropertyChanged("IznosProdajeUvecan")
            End If
            ' Rows are re-split only when the total is at least the document amount, so a lower
            ' value is stored but leaves the percentage and the rows as they were.
            If _IznosProdajeUvecan >= _IznosDokument Then
                IznosPromijenjen()
            End If
        End Set
    End Property

    Public Property UvecanjePosto As Decimal
        Get
            Return _UvecanjePosto
        End Get
        Set(value As Decimal)
            _UvecanjePosto = value
            ' Example: IznosDokument 200 and 10 percent give 220 through RacunajIznos, which
            ' raises the IznosProdajeUvecan notification and re-splits the rows; this property's
            ' own notification fires only when set from RacunajPostoUvecanje.
            If Not _mjenjam Then
                _mjenjam = True
                RacunajIznos()
                _mjenjam = False
            Else
                NotifyPropertyChanged("UvecanjePosto")
            End If

        End Set
    End Property
    Public ReadOnly Property IznosDokument As Decimal
        Get
            Return _IznosDokument
        End Get
    End Property

    Public Property BrojRataIzabran As Boolean
        Get
            Return _BrojRata > 1
        End Get
        Set(value As Boolean)
            ' The value is ignored; assigning any value only raises the notification so bindings
            ' re-read the getter, which is true when there is more than one installment.
            NotifyPropertyChanged("BrojRataIzabran")
        End Set
    End Property
    Public Property SvakogDanaUMjesecuDan As Integer
        Get
            Return _SvakogDanaUMjesecuDan
        End Get
        Set(value As Integer)
            _SvakogDanaUMjesecuDan = value
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                _mjenjam = False
            End If
        End Set
    End Property
    Public Property SvakogDanaUMjesecuKoji As Integer
        Get
            Return _SvakogDanaUMjesecuKoji
        End Get
        Set(value As Integer)
            _SvakogDanaUMjesecuKoji = value
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                _mjenjam = False
            End If
        End Set
    End Property
    Public Property SvakihBrojDanaValuta As Integer
        Get
            Return _SvakihBrojDanaValuta
        End Get
        Set(value As Integer)
            _SvakihBrojDanaValuta = value
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                _mjenjam = False
            End If
        End Set
    End Property
    Public Property SvakihBrojDana As Integer
        Get
            Return _SvakihBrojDana
        End Get
        Set(value As Integer)
            _SvakihBrojDana = value
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                _mjenjam = False
            End If
        End Set
    End Property
    Public Property SvakogDatumaUMjesecu As Integer
        Get
            Return _SvakogDatumaUMjesecu
        End Get
        Set(value As Integer)
            _SvakogDatumaUMjesecu = value
            NotifyPropertyChanged("SvakogDatumaUMjesecu")
            ' The notification is raised before the guard check, so it fires even when the change
            ' comes from the Datum setter.
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                _mjenjam = False
            End If
        End Set
    End Property
    Public Property BoolArtikalNaziv As Boolean
        Get
            Return _BoolArtikalNaziv
        End Get
        Set(value As Boolean)
            _BoolArtikalNaziv = value
        End Set
    End Property
    Public Property OpcijaRate As Integer
        Get
            Return _OpcijaRate
        End Get
        Set(value As Integer)
            _OpcijaRate = value
            ' Values of 3 or more store the option without touching the dates.
            If Not _mjenjam And _OpcijaRate < 3 Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                _mjenjam = False
            End If
        End Set
    End Property
    Public Property BrojRata As Integer
        Get
            Return _BrojRata
        End Get
        Set(value As Integer)
            _BrojRata = value
            ' Raises the BrojRataIzabran notification before the rows are rebuilt; _BrojRata must
            ' be at least 1 because it divides the total.
            BrojRataIzabran = False
            BrojRataPromijenjen()
        End Set
    End Property
    Public Property Datum As DateTime
        Get
            Return _Datum
        End Get
        Set(value As DateTime)
            _Datum = value
            ' Assigning through the property raises its notification and, with _mjenjam clear,
            ' already reflows the dates once before the call below.
            SvakogDatumaUMjesecu = _Datum.Day
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                _mjenjam = False
            End If
        End Set
    End Property
    Public Property TablaRate As DataTable
        Get
            Return _TablaRate
        End Get
        Set(value As DataTable)
            ' The recalculation methods expect the replacement table to have the Rata, Datum and
            ' Iznos columns.
            _TablaRate = value
        End Set
    End Property

    Private Function InicijalizirajTablice() As Byte
        _TablaRate = New DataTable("Rate")
        With _TablaRate.Columns
            .Add("Rata", GetType(Integer))
            ' Rata is unique and required, so each installment number appears once.
            .Item("Rata").Unique = True
            .Item("Rata").AllowDBNull = False
            .Add("Datum", GetType(Date))
            .Item("Datum").AllowDBNull = False
            .Add("Iznos", GetType(Decimal))
            .Item("Iznos").AllowDBNull = False
        End With
    End Function
    Private Function RacunajPostoUvecanje() As Byte
        ' Requires a non-zero IznosDokument as the divisor. Example: document 200, increased total
        ' 230 gives 30 / 2 = 15 percent, rounded to six places.
        UvecanjePosto = Math.Round((_IznosProdajeUvecan - _IznosDokument) / (_IznosDokument / 100), 6)
    End Function
    Private Function RacunajIznos() As Byte
        ' Example: document 200 at 7.5 percent adds 2 × 7.5 = 15, giving 215; the addition is
        ' rounded to two places.
        IznosProdajeUvecan = _IznosDokument + Math.Round(((_IznosDokument / 100) * _UvecanjePosto), 2)
    End Function
    Private Function IznosPromijenjen() As Byte
        Try
            Dim dr As DataRow = Nothing
            ' Example: 100 over 3 installments gives a share of 33.33; the first two rows get
            ' 33.33 and the last gets 100 − 66.66 = 33.34, so the rows always sum to the total.
            Dim decPodzbrojRate As Decimal = Math.Round(_IznosProdajeUvecan / _BrojRata, 2)
            Dim decIznosCijeliteljaRate As Decimal = 0
            For rb As Integer = 0 To _TablaRate.Rows.Count - 1
                dr = _TablaRate.Rows(rb)
                ' Relies on the row count matching _BrojRata, which BrojRataPromijenjen keeps by
                ' rebuilding the rows.
                If rb + 1 < _BrojRata Then
                    dr("Iznos") = decPodzbrojRate
                    decIznosCijeliteljaRate += decPodzbrojRate
                Else
                    dr("Iznos") = _IznosProdajeUvecan - decIznosCijeliteljaRate
                End If
            Next
        Catch ex As Exception

        End Try

    End Function
    Private Function OpcijaDatumaPromijenjena() As Byte
        Try
            Dim dr As DataRow = Nothing
            Dim datZadnjiDatum As Date = _Datum
            ' Row 0 gets _Datum. Row rb gets _Datum advanced rb steps, each step taken
            ' from the previous row's date.
            For rb As Integer = 0 To _TablaRate.Rows.Count - 1
                dr = _TablaRate.Rows(rb)
                If rb + 1 > 1 Then
                    Select Case _OpcijaRate
                        Case 0
                            ' Before stepping, the previous date is moved to the chosen day,
                            ' clamped to that month's length. Example: day 15 and a previous date
                            ' of March 10 give March 15, then April 15.
                            If datZadnjiDatum.Day <> _SvakogDatumaUMjesecu Then datZadnjiDatum = New Date(datZadnjiDatum.Year, datZadnjiDatum.Month, Math.Min(_SvakogDatumaUMjesecu, Date.DaysInMonth(datZadnjiDatum.Year, datZadnjiDatum.Month)))
                            datZadnjiDatum = datZadnjiDatum.AddMonths(1)
                        Case 1
                            ' Each step is taken from the previous row's date, so month and year
                            ' steps carry any end-of-month clamping from AddMonths forward.
                            Select Case _SvakihBrojDanaValuta
                                Case 0
                                    datZadnjiDatum = datZadnjiDatum.AddDays(_SvakihBrojDana)
                                Case 1
                                    datZadnjiDatum = datZadnjiDatum.AddDays(_SvakihBrojDana * 7)
                                Case 2
                                    datZadnjiDatum = datZadnjiDatum.AddMonths(_SvakihBrojDana)
                                Case 3
                                    datZadnjiDatum = datZadnjiDatum.AddYears(_SvakihBrojDana)
                            End Select

                        Case 2
                            ' The chained date moves on to the chosen weekday occurrence in the
                            ' following month.
                            datZadnjiDatum = DajDatumDanaUMjesecu(datZadnjiDatum)
                    End Select
                End If

                dr("Datum") = datZadnjiDatum
            Next

        Catch ex As Exception

        End Try
    End Function
    Private Function BrojRataPromijenjen() As Byte
        ' Builds all rows from scratch with the same split as IznosPromijenjen; the first row is
        ' due on _Datum.
        Dim decPodzbrojRate As Decimal = Math.Round(_IznosProdajeUvecan / _BrojRata, 2)
        Dim decIznosCijeliteljaRate As Decimal = 0
        Dim dr As DataRow = Nothing
        Dim datRata As Date = _Datum
        _TablaRate.Rows.Clear()
        For rb As Integer = 1 To _BrojRata
            dr = _TablaRate.NewRow
            dr("Rata") = rb
            ' Every row except the last stores the current date and then advances it. The last row
            ' takes the date after _BrojRata − 1 steps and the rounding remainder.
            If rb < _BrojRata Then
                dr("Datum") = datRata
                dr("Iznos") = decPodzbrojRate
                Select Case _OpcijaRate
                    Case 0
                        ' Unlike OpcijaDatumaPromijenjena, monthly steps here add one month
                        ' without first snapping to _SvakogDatumaUMjesecu.
                        datRata = datRata.AddMonths(1)
                    Case 1
                        Select Case _SvakihBrojDanaValuta
                            Case 0
                                datRata = datRata.AddDays(_SvakihBrojDana)
                            Case 1
                                datRata = datRata.AddDays(_SvakihBrojDana * 7)
                            Case 2
                                datRata = datRata.AddMonths(_SvakihBrojDana)
                            Case 3
                                datRata = datRata.AddYears(_SvakihBrojDana)
                        End Select

                    Case 2
                        datRata = DajDatumDanaUMjesecu(datRata)
                End Select
                decIznosCijeliteljaRate += decPodzbrojRate
            Else
                dr("Datum") = datRata
                dr("Iznos") = _IznosProdajeUvecan - decIznosCijeliteljaRate
            End If
            _TablaRate.Rows.Add(dr)
        Next
    End Function
    Private Function DajDatumDanaUMjesecu(ByVal m_datum As Date) As Date
        ' The scan starts on the first day of the month after m_datum.
        m_datum = m_datum.AddMonths(1)
        m_datum = New Date(m_datum.Year, m_datum.Month, 1)
        Dim viTjedana As Integer = 0
        For danUMjesecu As Integer = 1 To Date.DaysInMonth(m_datum.Year, m_datum.Month)
            m_datum = New Date(m_datum.Year, m_datum.Month, danUMjesecu)
            Select Case _SvakogDanaUMjesecuDan
                Case 0
                    If m_datum.DayOfWeek = DayOfWeek.Monday Then
                        ' The counter rises with each matching weekday. Example:
                        ' _SvakogDanaUMjesecuKoji 1 with Monday stops on the second Monday.
                        If _SvakogDanaUMjesecuKoji = viTjedana Then Exit For
                        viTjedana += 1
                    End If
                Case 1
                    If m_datum.DayOfWeek = DayOfWeek.Tuesday Then
                        If _SvakogDanaUMjesecuKoji = viTjedana Then Exit For
                        viTjedana += 1
                    End If
                Case 2
                    If m_datum.DayOfWeek = DayOfWeek.Wednesday Then
                        If _SvakogDanaUMjesecuKoji = viTjedana Then Exit For
                        viTjedana += 1
                    End If
                Case 3
                    If m_datum.DayOfWeek = DayOfWeek.Thursday Then
                        If _SvakogDanaUMjesecuKoji = viTjedana Then Exit For
                        viTjedana += 1
                    End If
                Case 4
                    If m_datum.DayOfWeek = DayOfWeek.Friday Then
                        If _SvakogDanaUMjesecuKoji = viTjedana Then Exit For
                        viTjedana += 1
                    End If
            End Select
        Next

        ' If the occurrence is not found, or the weekday value is outside 0 to 4, the loop runs to
        ' the end and the last day of that month is returned.
        Return m_datum
    End Function
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The table is disposed at most once, whatever the value of disposing; errors from its
        ' Dispose are swallowed.
        If Me.disposedValue = False Then
            If _TablaRate IsNot Nothing Then
                Try
                    _TablaRate.Dispose()
                Catch ex As Exception

                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub



#Region " IDisposable Support "
    ' Ovaj kôd dodao je Visual Basic kako bi se ispravno implementirao Pattern jednokratnog objekta.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nemojte promijeniti ovaj kôd. U metodu Dispose(disposing As Boolean) stavite kôd za čišćenje iznad. 
        Dispose(True)
        ' There is no finalizer in this class, so this only keeps the standard pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
