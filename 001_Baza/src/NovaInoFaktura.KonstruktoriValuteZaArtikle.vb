' Converts each row's NabCijena between kGlavna.IDOsnovneValute and the article currency, then
' rebuilds every derived amount in that row from the new price. It also provides four constructors
' that initialise the tables, set the dates and load content through UcitajFakturu,
' UcitajFakturuIzPonude, UcitajFakturuLIKE or UcitajPeriodicni. Those constructors share one
' numbering step. When kGlavna.Fiskalizacija is off and kFiskalizacija has no business unit set,
' it builds a text key from m_Broj, the year and _Sustav and records it in
' kGlavna.IntegeriFakture. Property changes are raised through INotifyPropertyChanged.
Imports System.ComponentModel

Partial Public Class NovaInoFaktura
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Divides or multiplies each price by _Tecaj / _TecajJedinica. When the currencies differ, it
    ''' divides unless _ValutaJeManjaOdOsnovne is set. When they match, the choice is reversed.
    ''' Example: rate 7.5 over unit 1, price 150, currencies differ, flag false gives 150 / 7.5 =
    ''' 20. The converted value replaces NabCijena, so each call applies the rate again to the
    ''' already converted price.
    ''' </summary>
    Private Function PostelajIDValuteZaArtikle() As Byte
        Try
            If m_Tablica.Rows.Count > 0 Then
                Dim iRow As DataRow
                For i = 0 To m_Tablica.Rows.Count - 1
                    iRow = m_Tablica.Rows(i)
                    ' A blank or DBNull cell has an empty string form, so the row gets NabCijena 0
                    ' instead of a conversion.
                    If iRow("NabCijena").ToString.Length > 0 Then
                        If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                            If Not _ValutaJeManjaOdOsnovne Then
                                iRow("NabCijena") = CType(iRow("NabCijena"), Decimal) / (_Tecaj / _TecajJedinica)
                            Else
                                iRow("NabCijena") = CType(iRow("NabCijena"), Decimal) * (_Tecaj / _TecajJedinica)
                            End If
                        Else
                            If Not _ValutaJeManjaOdOsnovne Then
                                iRow("NabCijena") = CType(iRow("NabCijena"), Decimal) * (_Tecaj / _TecajJedinica)
                            Else
                                iRow("NabCijena") = CType(iRow("NabCijena"), Decimal) / (_Tecaj / _TecajJedinica)
                            End If
                        End If
                    Else
                        iRow("NabCijena") = 0
                    End If
                    ' A blank Kolicina counts as zero, which makes Iznos, RabatIznos and
                    ' NabavaIznos zero for the row.
                    Dim _kolicina As Decimal
                    If iRow("Kolicina").ToString.Length > 0 Then
                        _kolicina = CType(iRow("Kolicina"), Decimal)
                    Else
                        _kolicina = 0
                    End If
                    Dim _nabavnacijena As Decimal = CType(iRow("NabCijena"), Decimal)
                    Dim _porezstopa As Decimal
                    If iRow("PorezStopa").ToString.Length > 0 Then
                        _porezstopa = CType(iRow("PorezStopa"), Decimal)
                    Else
                        _porezstopa = 0
                    End If

                    ' Worked chain: price 100, RabatPosto 10, Kolicina 3, PopustPosto 5,
                    ' PorezStopa 25. That gives Rabat 10, Cijena 90, Iznos 270, Popust 13.5,
                    ' IznosMinusPopust 256.5 and PorezIznos 64.12. Decimal Math.Round takes 64.125
                    ' to the even digit. Ukupno is 320.62 and NabavaIznos is 300.
                    Dim _onepost As Decimal = _nabavnacijena / 100
                    Dim _rabatposto As Decimal
                    Dim _rabatiznos As Decimal
                    ' Here only DBNull means no percentage. The per-unit amount is rounded to two
                    ' decimals before Cijena is derived from it.
                    If Not iRow("RabatPosto").Equals(DBNull.Value) Then
                        _rabatposto = CType(iRow("RabatPosto"), Decimal)
                        _rabatiznos = Math.Round(_rabatposto * _onepost, 2)
                    Else
                        _rabatposto = 0
                        _rabatiznos = 0
                    End If
                    Dim _cijenarab As Decimal = _nabavnacijena - _rabatiznos
                    iRow("Rabat") = _rabatiznos
                    iRow("RabatPosto") = _rabatposto
                    iRow("RabatIznos") = Math.Round(_rabatiznos * _kolicina, 2)
                    iRow("Cijena") = _cijenarab
                    iRow("Iznos") = Math.Round(_cijenarab * _kolicina, 2)

                    ' PopustPosto applies to the rounded line total Iznos, not to the unit price.
                    _onepost = CType(iRow("Iznos"), Decimal) / 100

                    Dim _popustposto As Decimal
                    Dim _popustiznos As Decimal
                    If Not iRow("PopustPosto").Equals(DBNull.Value) Then
                        _popustposto = CType(iRow("PopustPosto"), Decimal)
                        _popustiznos = Math.Round(_popustposto * _onepost, 2)
                    Else
                        _popustposto = 0
                        _popustiznos = 0
                    End If
                    iRow("Popust") = _popustiznos
                    iRow("PopustPosto") = _popustposto
                    iRow("IznosMinusPopust") = CType(iRow("Iznos"), Decimal) - _popustiznos

                    ' The PorezStopa percentage is taken after both reductions. Ukupno is not
                    ' rounded again, because both of its parts already are.
                    _onepost = CType(iRow("IznosMinusPopust"), Decimal) / 100
                    Dim _porezIznos As Decimal = Math.Round(_onepost * _porezstopa, 2)
                    iRow("PorezIznos") = _porezIznos
                    iRow("Ukupno") = _porezIznos + CType(iRow("IznosMinusPopust"), Decimal)

                    ' Uses the converted NabCijena before any reduction.
                    iRow("NabavaIznos") = Math.Round(_nabavnacijena * _kolicina, 2)
                Next
            End If
        Catch ex As Exception
            ' An exception stops the loop at the failing row. Rows already processed keep their
            ' new values.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Promjena valute")
        End Try
    End Function

#Region "Konstruktori"
    ''' <summary>
    ''' Dates the invoice now, with _DatumValute and _DatumOtpreme equal to _Datum. Unlike the other
    ''' constructors, it calls InicijalizirajTablice last and never sets mjenjam.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, Sustav As Integer)
        _Datum = Date.Now
        _StariDatum = _Datum
        _Numeriranje = numer
        _NumerStart = start
        _Sustav = Sustav
        _DatumValute = _Datum
        _DatumOtpreme = _Datum
        ' NoviBroj must run before the key is built. Example: m_Broj 12 and _Sustav 3 give "12",
        ' then the year digits, then "3".
        NoviBroj()
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja
        If kGlavna.Fiskalizacija = False Then
            If kFiskalizacija Is Nothing OrElse Not kFiskalizacija.JePoslovnaJedinicaPostavljena Then
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                ' While the key is already listed, Broj is advanced, then advanced further past
                ' any number BrojPostoji reports, and the key is rebuilt. The final key is added,
                ' so later instances skip it.
                While kGlavna.IntegeriFakture.Contains(_MojID)
                    Broj += 1
                    While BrojPostoji()
                        Broj += 1
                    End While
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                kGlavna.IntegeriFakture.Add(_MojID)
            End If
        End If
        InicijalizirajTablice()
    End Sub
    ''' <summary>
    ''' mjenjam stays set for the whole load and is cleared at the end. With ponuda False, the
    ''' record is read through UcitajFakturu and its key is added without searching for a free
    ''' number.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, ID As Integer, Sustav As Integer, Optional ponuda As Boolean = False)
        mjenjam = True
        InicijalizirajTablice()
        _Numeriranje = numer
        _NumerStart = start
        _Sustav = Sustav
        If ponuda = False Then
            UcitajFakturu(ID)
            If kGlavna.Fiskalizacija = False Then
                If kFiskalizacija Is Nothing OrElse Not kFiskalizacija.JePoslovnaJedinicaPostavljena Then
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    kGlavna.IntegeriFakture.Add(_MojID)
                End If
            End If
        Else
            ' With ponuda True, a fresh number is reserved before UcitajFakturuIzPonude fills the
            ' invoice from ID. ID is then kept in m_PonudaID.
            _Datum = Date.Now
            _StariDatum = _Datum
            NoviBroj()
            If kGlavna.Fiskalizacija = False Then
                If kFiskalizacija Is Nothing OrElse Not kFiskalizacija.JePoslovnaJedinicaPostavljena Then
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    While kGlavna.IntegeriFakture.Contains(_MojID)
                        Broj += 1
                        While BrojPostoji()
                            Broj += 1
                        End While
                        _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    End While
                    kGlavna.IntegeriFakture.Add(_MojID)
                End If
            End If
            UcitajFakturuIzPonude(ID)
            _DatumOtpreme = _Datum
            m_PonudaID = ID
        End If
        ' Computed after loading, so it uses the _Datum and m_Odgoda in effect then. On the ponuda
        ' False path, m_Odgoda is not assigned in this constructor.
        _DatumValute = _Datum.AddDays(m_Odgoda)
        mjenjam = False
    End Sub
    ''' <summary>
    ''' Uses the same number reservation as the first constructor, but initialises the tables first
    ''' and loads through UcitajFakturuLIKE(IDLIKE) before setting the due date.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, Sustav As Integer, IDLIKE As Integer, nesto As Byte)
        mjenjam = True
        InicijalizirajTablice()
        _Sustav = Sustav
        _Numeriranje = numer
        _NumerStart = start
        _Datum = Date.Now
        _StariDatum = _Datum
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja
        NoviBroj()
        If kGlavna.Fiskalizacija = False Then
            If kFiskalizacija Is Nothing OrElse Not kFiskalizacija.JePoslovnaJedinicaPostavljena Then
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                While kGlavna.IntegeriFakture.Contains(_MojID)
                    Broj += 1
                    While BrojPostoji()
                        Broj += 1
                    End While
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                kGlavna.IntegeriFakture.Add(_MojID)
            End If
        End If
        UcitajFakturuLIKE(IDLIKE)
        _DatumValute = _Datum.AddDays(m_Odgoda)
        _DatumOtpreme = _Datum
        mjenjam = False
    End Sub
    ''' <summary>
    ''' Stores ID_PERIODICNOG and sets _JePeriodcni before reserving a number. UcitajPeriodicni then
    ''' runs before PostelajArtikleZaPeriodicni.
    ''' </summary>
    Public Sub New(numer As Integer, start As Integer, Sustav As Integer, ID_PERIODICNOG As Integer, nesto As Byte, jOSnesto As Byte)
        mjenjam = True
        InicijalizirajTablice()
        _IDPeriodicnog = ID_PERIODICNOG
        _JePeriodcni = True
        _Sustav = Sustav
        _Numeriranje = numer
        _NumerStart = start
        _Datum = Date.Now
        _StariDatum = _Datum
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja
        NoviBroj()
        If kGlavna.Fiskalizacija = False Then
            If kFiskalizacija Is Nothing OrElse Not kFiskalizacija.JePoslovnaJedinicaPostavljena Then
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                While kGlavna.IntegeriFakture.Contains(_MojID)
                    Broj += 1
                    While BrojPostoji()
                        Broj += 1
                    End While
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                kGlavna.IntegeriFakture.Add(_MojID)
            End If
        End If
        UcitajPeriodicni()
        PostelajArtikleZaPeriodicni()
        _DatumValute = _Datum.AddDays(m_Odgoda)
        _DatumOtpreme = _Datum
        mjenjam = False
    End Sub
#End Region

#Region "Properties"
#End Region
#Region "Additional properties"
#End Region

#Region "Methods"
#End Region
    ''' <summary>
    ''' Raises PropertyChanged with info as the property name for any listeners.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
