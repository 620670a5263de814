''' <summary>
''' The fields and members of NovaInoPonuda for the totals in the home currency and in the offer's
''' currency, the partner, delay and number, following their twins in NovaInoFaktura and NovaPonuda.
''' </summary>
Partial Public Class NovaInoPonuda

    Private m_IznosPrvi As Decimal
    Private m_IznosPrviValuta As Decimal
    Private m_IznosValuta As Decimal
    Private m_RabatValuta As Decimal
    Private m_PopustValuta As Decimal
    Private m_UkupnoValuta As Decimal
    Private m_PorezValuta As Decimal
    Private m_SveUkupnoValuta As Decimal
    Private m_RabatPosto As Decimal
    Private _RUC As Decimal
    Private _PopustPosto As Decimal
    Private ChengamTablicu As Boolean
    ''' <summary>
    ''' Holds the number from the previous Broj assignment, so provjeriPozivNaBroj can tell whether
    ''' the reference was still generated from it. It starts at 0.
    ''' </summary>
    Private m_Broj_stari As Integer

    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal value As Integer)
            m_Partner = value
            ' Negative partner values skip the rebate lookup.
            If m_Partner > -1 Then TraziRabat()
            NotifyPropertyChanged("Partner")
        End Set
    End Property

    Public Property Odgoda() As Integer
        Get
            Return m_Odgoda
        End Get
        Set(value As Integer)
            m_Odgoda = value
            ' The due date is fixed from _Datum at the moment the delay is set. A later change of
            ' _Datum does not move it until Odgoda is set again: a delay of 15 from the 1st gives
            ' the 16th.
            _DatumValute = _Datum.AddDays(m_Odgoda)
            NotifyPropertyChanged("Odgoda")
        End Set
    End Property

    Public Property Broj() As Integer
        Get
            Return m_Broj
        End Get
        Set(ByVal value As Integer)
            m_Broj = value
            NotifyPropertyChanged("Broj")
            ' Must run before m_Broj_stari is updated, because the check compares the reference
            ' against the old number. With old number 14 and reference "14-" & year, setting 15
            ' gives "15-" & year.
            provjeriPozivNaBroj()
            m_Broj_stari = m_Broj
        End Set
    End Property

    ''' <summary>
    ''' An empty reference, or one still in the automatic "number-year" form of the old number,
    ''' follows the new number.
    ''' </summary>
    Private Function provjeriPozivNaBroj() As Byte
        ' A reference edited by hand matches neither case and is left alone. The comparison uses
        ' the current _Datum.Year, so a reference built for another year is also kept.
        If _PozivNaBroj.Length = 0 OrElse _PozivNaBroj = m_Broj_stari.ToString & "-" & _Datum.Year.ToString() Then
            _PozivNaBroj = m_Broj.ToString & "-" & _Datum.Year.ToString()
            NotifyPropertyChanged("PozivNaBroj")
        End If
    End Function

    Public Property Iznos() As Decimal
        Get
            Return m_Iznos
        End Get
        Set(ByVal value As Decimal)
            m_Iznos = value
            NotifyPropertyChanged("Iznos")
        End Set
    End Property

    Public ReadOnly Property IznosPrvi() As Decimal
        Get
            Return m_IznosPrvi
        End Get
    End Property

    Public Property Rabat() As Decimal
        Get
            Return m_Rabat
        End Get
        Set(ByVal value As Decimal)
            m_Rabat = value
            NotifyPropertyChanged("Rabat")
        End Set
    End Property

    Public Property RabatPosto() As Decimal
        Get
            Return m_RabatPosto
        End Get
        Set(ByVal value As Decimal)
            m_RabatPosto = value
            NotifyPropertyChanged("RabatPosto")
        End Set
    End Property

    Public Property Ukupno() As Decimal
        Get
            Return m_Ukupno
        End Get
        Set(ByVal value As Decimal)
            m_Ukupno = value
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property

    Public Property Porez() As Decimal
        Get
            Return m_Porez
        End Get
        Set(ByVal value As Decimal)
            m_Porez = value
            NotifyPropertyChanged("Porez")
        End Set
    End Property

    Public Property SveUkupno() As Decimal
        Get
            Return m_SveUkupno
        End Get
        Set(ByVal value As Decimal)
            m_SveUkupno = value
            NotifyPropertyChanged("SveUkupno")
        End Set
    End Property

    ''' <summary>
    ''' Like the home-currency totals, these setters only store the value and notify. Nothing here
    ''' recomputes one total from another or converts between currencies.
    ''' </summary>
    Public Property IznosValuta As Decimal
        Get
            Return m_IznosValuta
        End Get
        Set(value As Decimal)
            m_IznosValuta = value
            NotifyPropertyChanged("IznosValuta")
        End Set
    End Property

    Public Property RabatValuta As Decimal
        Get
            Return m_RabatValuta
        End Get
        Set(value As Decimal)
            m_RabatValuta = value
            NotifyPropertyChanged("RabatValuta")
        End Set
    End Property

    Public Property UkupnoValuta As Decimal
        Get
            Return m_UkupnoValuta
        End Get
        Set(value As Decimal)
            m_UkupnoValuta = value
            NotifyPropertyChanged("UkupnoValuta")
        End Set
    End Property

    Public Property PorezValuta As Decimal
        Get
            Return m_PorezValuta
        End Get
        Set(value As Decimal)
            m_PorezValuta = value
            NotifyPropertyChanged("PorezValuta")
        End Set
    End Property

    Public Property SveUkupnoValuta As Decimal
        Get
            Return m_SveUkupnoValuta
        End Get
        Set(value As Decimal)
            m_SveUkupnoValuta = value
            NotifyPropertyChanged("SveUkupnoValuta")
        End Set
    End Property

    ''' <summary>
    ''' Keeps only the base currency and the offer's currency in the currencies that line prices
    ''' may be entered in.
    ''' </summary>
    Private Function RedoviValuteZaArtikle() As Byte
        Try
            ' The rows to remove are gathered into an array first, so removing them from the table
            ' inside the loop does not shift the loop's indexes.
            Dim ostale As DataRow() = _TablicaZaUnosArtikala.Select("ID <> " & kGlavna.IDOsnovneValute.ToString)
            For i As Integer = 0 To ostale.Length - 1
                ' For example, with base currency 1 and offer currency 3, a table holding 1, 2 and
                ' 3 keeps 1 and 3.
                If CInt(ostale(i).Item("ID")) <> _IDValuta Then _TablicaZaUnosArtikala.Rows.Remove(ostale(i))
            Next
            ' If no currency row has _IDValuta, dr is empty and dr(0) throws. The empty Catch then
            ' ends the method with the removals already made.
            Dim dr = kGlavna.TablicaValute.Select("ID = " + _IDValuta.ToString)
            ' A row is added only when the offer currency is missing, so it never appears twice.
            ' With offer currency 4 in the example above, the table keeps 1 and gains 4 with its
            ' name. The new row's values are given in column order: ID, then name.
            If _TablicaZaUnosArtikala.Select("ID = " & _IDValuta.ToString).Length = 0 Then
                _TablicaZaUnosArtikala.Rows.Add(New Object() {_IDValuta, dr(0)("Naziv").ToString})
            End If
        Catch ex As Exception
        End Try
    End Function

End Class
