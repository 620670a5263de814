' Recomputes the summary figures of NovaInoFaktura from the article table m_Tablica each time one
' of its rows changes. Each figure is kept twice, as a plain value and as a …Valuta counterpart,
' and the two are linked by the rate _Tecaj / _TecajJedinica. The handler takes one of four paths.
' bOpcijeTvrtka.StriktnoRacunanje chooses strict or loose rounding. Comparing _IDValuteZaArtikle
' with kGlavna.IDOsnovneValute decides whether the column sums are stored as the …Valuta figures
' or as the plain ones. Each path sums columns, converts them, derives the discount percentages
' and grand totals, and raises PropertyChanged; the flags mjenjam and ChengamTablicu bracket that
' work.
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.Rendering
Imports MigraDoc.RtfRendering
Imports MigraDoc.DocumentObjectModel.Styles
Imports Jezici.Jezik
Imports System.ComponentModel

Partial Public Class NovaInoFaktura
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Konstruktori"
#Region "New"
#End Region 'New
#Region "New(ByVal _ID As Integer)"
#End Region 'New(ByVal _ID As Integer)
#Region "New(IDDokument as decimal)"
#End Region
#End Region 'Konstruktori
#Region "Properties"
#End Region 'Properties
#Region "Destruktor"
#End Region 'Destruktor
#Region "Metode"
#Region "Functions"
#Region "Sub Funkcije Artikla"
    ''' <summary>
    ''' Handles a row change in m_Tablica by summing its RUC, NabavaIznos, RabatIznos, Iznos,
    ''' Popust, IznosMinusPopust and PorezIznos columns into the header figures. Every step has its
    ''' own Try, so a failure zeroes only that figure and the later steps still run. With no rows to
    ''' sum, DataTable.Compute returns DBNull, the conversion to Decimal throws, and each sum ends
    ''' as 0. The steps are ordered so that each percentage and grand total reads amounts set
    ''' earlier in the same call.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs)
        ' While mjenjam is True, every row change is ignored and the header figures keep their
        ' previous values.
        If mjenjam = False Then
            ' ChengamTablicu stays True for the whole recalculation and is cleared only after the
            ' notifications at the end, so PropertyChanged handlers still see it set.
            ChengamTablicu = True
            ' Strict mode rounds every column sum and every conversion to
            ' bOpcijeTvrtka.FakturaCijenaDecimala places, using the rounding mode in
            ' ZaokruzivanjeDecimala. The loose Else branch keeps the raw sums and rounds only the
            ' converted values and the grand totals, always to 2 places.
            If bOpcijeTvrtka.StriktnoRacunanje Then
                ' When _IDValuteZaArtikle differs from kGlavna.IDOsnovneValute, the column sums
                ' are stored as the …Valuta figures and each plain figure is derived from them;
                ' the Else branch does the opposite.
                If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then

                    Try
                        ' CDec fails on the DBNull that Compute returns when no row has a non-null
                        ' RUC, and the Catch turns that into 0. The filter only skips null cells
                        ' and leaves the sum of the remaining cells unchanged.
                        _RUC = Math.Round(CDec(m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        _RUC = 0
                    End Try
                    Try
                        ' m_IznosPrvi is derived from this sum below and becomes the divisor of
                        ' m_RabatPosto, so this step must run before the rabat percentage.
                        m_IznosPrviValuta = Math.Round(CDec(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        m_IznosPrviValuta = 0
                    End Try
                    Try
                        ' Conversion from a …Valuta figure multiplies by _Tecaj / _TecajJedinica,
                        ' or divides when _ValutaJeManjaOdOsnovne is True. Example: with _Tecaj
                        ' 750, _TecajJedinica 100 and m_IznosPrviValuta 200, the result is 200 *
                        ' 7.5 = 1500. With the flag set it is 200 / 7.5 = 26.666…, before rounding
                        ' to FakturaCijenaDecimala places. Any exception raised by the conversion
                        ' leaves m_IznosPrvi at 0.
                        If Not _ValutaJeManjaOdOsnovne Then
                            m_IznosPrvi = Math.Round(m_IznosPrviValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            m_IznosPrvi = Math.Round(m_IznosPrviValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        m_IznosPrvi = 0
                    End Try
                    Try
                        ' RabatValuta is assigned through its property, while the conversion below
                        ' reads the field m_RabatValuta; IznosValuta, UkupnoValuta and PorezValuta
                        ' follow the same pattern in this branch.
                        RabatValuta = Math.Round(CDec(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        RabatValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            m_Rabat = Math.Round(m_RabatValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            m_Rabat = Math.Round(m_RabatValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        m_Rabat = 0
                    End Try
                    ' A zero rabat sets the percentage to 0 without dividing. Otherwise the
                    ' percentage is the converted rabat relative to m_IznosPrvi: m_Rabat 150 and
                    ' m_IznosPrvi 1500 give 150 / 15 = 10, and that result is not rounded.
                    If m_Rabat = 0 Then
                        m_RabatPosto = 0
                    Else
                        m_RabatPosto = m_Rabat / (m_IznosPrvi / 100)
                    End If
                    Try
                        IznosValuta = Math.Round(CDec(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        IznosValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            Iznos = Math.Round(m_IznosValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            Iznos = Math.Round(m_IznosValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        Iznos = 0
                    End Try
                    Try
                        ' The popust figures (m_PopustValuta, _Popust, _PopustPosto) are written
                        ' straight to fields. The closing NotifyPropertyChanged calls name Popust,
                        ' PopustValuta and PopustPosto explicitly.
                        m_PopustValuta = Math.Round(CDec(m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        m_PopustValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            _Popust = Math.Round(m_PopustValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            _Popust = Math.Round(m_PopustValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        _Popust = 0
                    End Try
                    If _Popust = 0 Then
                        _PopustPosto = 0
                    Else
                        ' The popust percentage is measured against Iznos, not against m_IznosPrvi
                        ' as the rabat percentage is. For example, _Popust 30 with Iznos 600 gives
                        ' 30 / 6 = 5. Iznos must therefore be assigned earlier in this branch.
                        _PopustPosto = _Popust / (Iznos / 100)
                    End If
                    Try
                        ' IznosMinusPopust is summed as its own column instead of being computed
                        ' here as Iznos minus _Popust, so the total follows the per-row values
                        ' stored in the table.
                        UkupnoValuta = Math.Round(CDec(m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        UkupnoValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            Ukupno = Math.Round(m_UkupnoValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            Ukupno = Math.Round(m_UkupnoValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        Ukupno = 0
                    End Try
                    Try
                        PorezValuta = Math.Round(CDec(m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        PorezValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            Porez = Math.Round(m_PorezValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            Porez = Math.Round(m_PorezValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        Porez = 0
                    End Try
                    Try
                        ' Both grand totals are sums of parts that are already rounded. The
                        ' …Valuta total adds the two column sums, and the plain total at the next
                        ' step adds the two converted figures, so neither total is converted from
                        ' the other and each one equals its own parts.
                        SveUkupnoValuta = Math.Round(UkupnoValuta + PorezValuta, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        SveUkupnoValuta = 0
                    End Try
                    Try
                        SveUkupno = Math.Round((Ukupno + Porez), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        SveUkupno = 0
                    End Try
                Else
                    ' In this branch every sum is rounded, as in the other strict branch.
                    Try
                        ' Here the column sums are stored as the plain figures, and each …Valuta
                        ' figure is derived from them by the inverse of the conversion used in the
                        ' branch above.
                        _RUC = Math.Round(CDec(m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        _RUC = 0
                    End Try
                    Try
                        m_IznosPrvi = Math.Round(CDec(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        m_IznosPrvi = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            ' This is the inverse conversion: divide by _Tecaj / _TecajJedinica,
                            ' or multiply when _ValutaJeManjaOdOsnovne is True. For example,
                            ' m_IznosPrvi 1500 with _Tecaj 750 and _TecajJedinica 100 gives 1500 /
                            ' 7.5 = 200.
                            m_IznosPrviValuta = Math.Round(m_IznosPrvi / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            m_IznosPrviValuta = Math.Round(m_IznosPrvi * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                    Catch ex As Exception
                        m_IznosPrviValuta = 0
                    End Try
                    Try
                        Rabat = Math.Round(CDec(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Catch ex As Exception
                        Rabat = 0
                    End Try
                    ' The percentage comes from the plain Rabat and IznosPrvi values before
                    ' RabatValuta is derived, because in this branch the column sum already is the
                    ' plain amount. A zero Rabat short-circuits the percentage to 0.
                    If Rabat = 0 Then
                        RabatPosto = 0
                    Else
                        RabatPosto = Rabat / (IznosPrvi / 100)
                    End If
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            ' The conversion reads the field m_Rabat, not the Rabat property
                            ' assigned above.
                            RabatValuta = Math.Round(m_Rabat / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            RabatValuta = Math.Round(m_Rabat * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                    Catch ex As Exception
                        RabatValuta = 0
                    End Try
                    Try
                        Iznos = Math.Round(CDec(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Catch ex As Exception
                        Iznos = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            IznosValuta = Math.Round(m_Iznos / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            IznosValuta = Math.Round(m_Iznos * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        IznosValuta = 0
                    End Try
                    Try
                        ' _Popust is taken straight from the column in this branch, and the
                        ' percentage below uses it without conversion.
                        _Popust = Math.Round(CDec(m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Catch ex As Exception
                        _Popust = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            m_PopustValuta = Math.Round(_Popust / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            m_PopustValuta = Math.Round(_Popust * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                    Catch ex As Exception
                        m_PopustValuta = 0
                    End Try
                    If _Popust = 0 Then
                        _PopustPosto = 0
                    Else
                        ' The same rule applies as in the branch above: the percentage is relative
                        ' to Iznos, which was set earlier in this branch.
                        _PopustPosto = _Popust / (Iznos / 100)
                    End If
                    Try
                        Ukupno = Math.Round(CDec(m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Catch ex As Exception
                        Ukupno = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            UkupnoValuta = Math.Round(m_Ukupno / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            UkupnoValuta = Math.Round(m_Ukupno * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        UkupnoValuta = 0
                    End Try
                    Try
                        Porez = Math.Round(CDec(m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Catch ex As Exception
                        Porez = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            PorezValuta = Math.Round(m_Porez / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            PorezValuta = Math.Round(m_Porez * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If
                    Catch ex As Exception
                        PorezValuta = 0
                    End Try

                    Try
                        SveUkupno = Math.Round((Ukupno + Porez), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Catch ex As Exception
                        SveUkupno = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            ' The …Valuta grand total is converted from m_SveUkupno rather than
                            ' added up from its parts. With Ukupno 100, Porez 25 and a rate of 3,
                            ' UkupnoValuta 33.33 plus PorezValuta 8.33 gives 41.66, while 125 / 3
                            ' rounds to 41.67.
                            SveUkupnoValuta = Math.Round(m_SveUkupno / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            SveUkupnoValuta = Math.Round(m_SveUkupno * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        End If

                    Catch ex As Exception
                        SveUkupnoValuta = 0
                    End Try
                End If
            Else
                ' In loose mode, Compute results are assigned without CDec and the sums are not
                ' rounded. Converted values and grand totals are rounded to a fixed 2 places with
                ' Math.Round's default midpoint-to-even rule, and the bOpcijeTvrtka decimal
                ' settings are not used.
                If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then

                    Try
                        ' Assigning the Object returned by Compute relies on VB's implicit
                        ' conversion; a DBNull from an empty sum fails that conversion and the
                        ' Catch stores 0.
                        _RUC = m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL")
                    Catch ex As Exception
                        _RUC = 0
                    End Try
                    Try
                        m_IznosPrviValuta = m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL")
                    Catch ex As Exception
                        m_IznosPrviValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            ' The direction rule matches the strict foreign branch, but the result
                            ' is rounded to 2 places: m_IznosPrviValuta 200.125 at a rate of 7.5
                            ' gives 1500.9375, which is stored as 1500.94.
                            m_IznosPrvi = Math.Round(m_IznosPrviValuta * (_Tecaj / _TecajJedinica), 2)
                        Else
                            m_IznosPrvi = Math.Round(m_IznosPrviValuta / (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        m_IznosPrvi = 0
                    End Try
                    Try
                        RabatValuta = m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")
                    Catch ex As Exception
                        RabatValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            m_Rabat = Math.Round(m_RabatValuta * (_Tecaj / _TecajJedinica), 2)
                        Else
                            m_Rabat = Math.Round(m_RabatValuta / (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        m_Rabat = 0
                    End Try
                    If m_Rabat = 0 Then
                        m_RabatPosto = 0
                    Else
                        ' The percentage is built from m_Rabat and m_IznosPrvi, which are rounded
                        ' to 2 places; the percentage itself is not rounded.
                        m_RabatPosto = m_Rabat / (m_IznosPrvi / 100)
                    End If
                    Try
                        IznosValuta = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")
                    Catch ex As Exception
                        IznosValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            Iznos = Math.Round(m_IznosValuta * (_Tecaj / _TecajJedinica), 2)
                        Else
                            Iznos = Math.Round(m_IznosValuta / (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        Iznos = 0
                    End Try
                    Try
                        m_PopustValuta = m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL")
                    Catch ex As Exception
                        m_PopustValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            _Popust = Math.Round(m_PopustValuta * (_Tecaj / _TecajJedinica), 2)
                        Else
                            _Popust = Math.Round(m_PopustValuta / (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        _Popust = 0
                    End Try
                    If _Popust = 0 Then
                        _PopustPosto = 0
                    Else
                        ' As in strict mode, the popust percentage is measured against Iznos,
                        ' which comes from the conversion just above.
                        _PopustPosto = _Popust / (Iznos / 100)
                    End If
                    Try
                        UkupnoValuta = m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL")
                    Catch ex As Exception
                        UkupnoValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            Ukupno = Math.Round(m_UkupnoValuta * (_Tecaj / _TecajJedinica), 2)
                        Else
                            Ukupno = Math.Round(m_UkupnoValuta / (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        Ukupno = 0
                    End Try
                    Try
                        PorezValuta = m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL")
                    Catch ex As Exception
                        PorezValuta = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            Porez = Math.Round(m_PorezValuta * (_Tecaj / _TecajJedinica), 2)
                        Else
                            Porez = Math.Round(m_PorezValuta / (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        Porez = 0
                    End Try
                    Try
                        ' The …Valuta grand total adds the unrounded column sums and rounds only
                        ' afterwards, while SveUkupno on the next step adds the converted parts,
                        ' which are already rounded.
                        SveUkupnoValuta = Math.Round(UkupnoValuta + PorezValuta, 2)
                    Catch ex As Exception
                        SveUkupnoValuta = 0
                    End Try
                    Try
                        SveUkupno = Math.Round(Ukupno + Porez, 2)
                    Catch ex As Exception
                        SveUkupno = 0
                    End Try
                Else

                    ' In loose mode with the column sums stored as plain figures, the raw sums are
                    ' kept and each …Valuta figure is the rounded inverse conversion.
                    Try
                        _RUC = m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL")

                    Catch ex As Exception
                        _RUC = 0
                    End Try
                    Try
                        m_IznosPrvi = m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL")
                    Catch ex As Exception
                        m_IznosPrvi = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            ' Example: m_IznosPrvi 1000 with _Tecaj 7.5 and _TecajJedinica 1 gives
                            ' 133.333…, which is stored as 133.33. With _ValutaJeManjaOdOsnovne
                            ' set, the result is 7500.
                            m_IznosPrviValuta = Math.Round(m_IznosPrvi / (_Tecaj / _TecajJedinica), 2)
                        Else
                            m_IznosPrviValuta = Math.Round(m_IznosPrvi * (_Tecaj / _TecajJedinica), 2)
                        End If
                    Catch ex As Exception
                        m_IznosPrviValuta = 0
                    End Try
                    Try
                        Rabat = m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")
                    Catch ex As Exception
                        Rabat = 0
                    End Try
                    If Rabat = 0 Then
                        RabatPosto = 0
                    Else
                        ' The percentage uses the raw, unrounded sums Rabat and IznosPrvi: a Rabat
                        ' of 25 over an IznosPrvi of 500 gives 5.
                        RabatPosto = Rabat / (IznosPrvi / 100)
                    End If
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            RabatValuta = Math.Round(m_Rabat / (_Tecaj / _TecajJedinica), 2)
                        Else
                            RabatValuta = Math.Round(m_Rabat * (_Tecaj / _TecajJedinica), 2)
                        End If
                    Catch ex As Exception
                        RabatValuta = 0
                    End Try
                    Try
                        Iznos = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")
                    Catch ex As Exception
                        Iznos = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            IznosValuta = Math.Round(m_Iznos / (_Tecaj / _TecajJedinica), 2)
                        Else
                            IznosValuta = Math.Round(m_Iznos * (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        IznosValuta = 0
                    End Try

                    Try
                        _Popust = m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL")
                    Catch ex As Exception
                        _Popust = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            m_PopustValuta = Math.Round(_Popust / (_Tecaj / _TecajJedinica), 2)
                        Else
                            m_PopustValuta = Math.Round(_Popust * (_Tecaj / _TecajJedinica), 2)
                        End If
                    Catch ex As Exception
                        m_PopustValuta = 0
                    End Try
                    If _Popust = 0 Then
                        _PopustPosto = 0
                    Else
                        _PopustPosto = _Popust / (Iznos / 100)
                    End If
                    Try
                        ' The raw IznosMinusPopust sum is kept here, and UkupnoValuta below is its
                        ' rounded inverse conversion.
                        Ukupno = m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL")
                    Catch ex As Exception
                        Ukupno = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            UkupnoValuta = Math.Round(m_Ukupno / (_Tecaj / _TecajJedinica), 2)
                        Else
                            UkupnoValuta = Math.Round(m_Ukupno * (_Tecaj / _TecajJedinica), 2)
                        End If

                    Catch ex As Exception
                        UkupnoValuta = 0
                    End Try

                    Try
                        Porez = m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL")
                    Catch ex As Exception
                        Porez = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            PorezValuta = Math.Round(m_Porez / (_Tecaj / _TecajJedinica), 2)
                        Else
                            PorezValuta = Math.Round(m_Porez * (_Tecaj / _TecajJedinica), 2)
                        End If
                    Catch ex As Exception
                        PorezValuta = 0
                    End Try

                    Try
                        ' Only the grand total is rounded in this step, because Ukupno and Porez
                        ' are raw sums in this branch.
                        SveUkupno = Math.Round(Ukupno + Porez, 2)
                    Catch ex As Exception
                        SveUkupno = 0
                    End Try
                    Try
                        If Not _ValutaJeManjaOdOsnovne Then
                            ' This total is converted from the rounded SveUkupno, so, as in the
                            ' strict branch with plain sums, it need not equal UkupnoValuta plus
                            ' PorezValuta.
                            SveUkupnoValuta = Math.Round(m_SveUkupno / (_Tecaj / _TecajJedinica), 2)
                        Else
                            SveUkupnoValuta = Math.Round(m_SveUkupno * (_Tecaj / _TecajJedinica), 2)
                        End If
                    Catch ex As Exception
                        SveUkupnoValuta = 0
                    End Try
                End If
            End If
            ' Nine property names are raised. They cover every figure this handler writes straight
            ' to a field (_RUC, m_IznosPrvi, m_Rabat, m_RabatPosto, _Popust, m_PopustValuta,
            ' _PopustPosto and the like), plus RabatValuta. Iznos, Ukupno, Porez, SveUkupno and
            ' their …Valuta forms are not in this list.
            NotifyPropertyChanged("RUC")
            NotifyPropertyChanged("IznosPrvi")
            NotifyPropertyChanged("IznosPrviValuta")
            NotifyPropertyChanged("Rabat")
            NotifyPropertyChanged("RabatValuta")
            NotifyPropertyChanged("RabatPosto")
            NotifyPropertyChanged("Popust")
            NotifyPropertyChanged("PopustValuta")
            NotifyPropertyChanged("PopustPosto")
            ' The flag is cleared last so that the notifications above run while ChengamTablicu is
            ' still True.
            ChengamTablicu = False

        End If
    End Sub
#End Region 'Sub Funkcije Artikla
#End Region 'Subovi
#End Region 'Methods
#Region "Events"
#Region "Property Changed"
#End Region 'Property Changed
#End Region 'Events
#Region "Reportovi"
#End Region 'Reports


End Class
