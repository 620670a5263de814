' Recalculates the offer's header totals whenever a row of the article table changes. Each amount
' column of m_Tablica is summed with DataTable.Compute, and every total is kept both in the
' article currency and in the base currency by scaling with _Tecaj / _TecajJedinica. Two switches
' pick one of four paths: the strict-rounding option in bOpcijeTvrtka, and whether
' _IDValuteZaArtikle differs from kGlavna.IDOsnovneValute. The second switch decides which side is
' summed and which side is converted. The handler skips all work while mjenjam is set, holds
' ChengamTablicu True while the totals are written, and ends by raising change notifications.
Partial Public Class NovaInoPonuda

    ''' <summary>
    ''' Every block below follows one pattern: sum a column, fall back to 0 if the sum fails, then
    ''' derive the other currency from it, with discount and rebate percentages computed from the
    ''' results. Amounts are written partly through properties (Iznos, Ukupno, Porez and most Valuta
    ''' values) and partly straight into backing fields (_RUC, m_IznosPrvi, _Popust), so which
    ''' setters run differs from value to value.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        ' While mjenjam is set, the handler returns before touching anything. Row changes made in
        ' that window leave all totals and both flags as they were, and the totals catch up only
        ' on a later row change.
        If mjenjam Then
            Return
        End If

        ' Raised for the whole recalculation and lowered only at the end of the method, so code
        ' that checks ChengamTablicu can tell the totals are mid-update.
        ChengamTablicu = True
        ' In strict mode every table sum and every conversion is rounded to
        ' bOpcijeTvrtka.PonudaCijenaDecimala places, using the midpoint mode in
        ' bOpcijeTvrtka.ZaokruzivanjeDecimala. The non-strict branch further down leaves sums
        ' unrounded and rounds conversions to a fixed 2 places.
        If bOpcijeTvrtka.StriktnoRacunanje Then
            ' When the articles are priced in another currency, the table columns hold
            ' article-currency amounts. The sums land in the Valuta values, and the base-currency
            ' values are derived from them.
            If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                ' Žele gledati kao da su u domaćoj valuti. Sve vrijednosti se preračunaju u domaću valutu te se onda prikazuju
                Try
                    ' Compute returns DBNull when no row has a non-null RUC, for example on an
                    ' empty table; the cast to Decimal then throws and the catch sets 0. RUC is
                    ' summed but never converted, in any branch.
                    _RUC = Math.Round(CType(m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    _RUC = 0
                End Try
                ' prvi
                Try
                    ' The purchase sum is stored in article currency in m_IznosPrviValuta, and the
                    ' base value is derived from it next.
                    m_IznosPrviValuta = Math.Round(CType(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    m_IznosPrviValuta = 0
                End Try
                Try
                    ' Converts the purchase total to base currency: it is multiplied by _Tecaj /
                    ' _TecajJedinica by default, and divided when _ValutaJeManjaOdOsnovne. With
                    ' _Tecaj 750, _TecajJedinica 100 and a sum of 100, the ratio is 7.5 and
                    ' m_IznosPrvi becomes 750. An exception here leaves only the base value at 0.
                    If Not _ValutaJeManjaOdOsnovne Then
                        m_IznosPrvi = Math.Round(m_IznosPrviValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        m_IznosPrvi = Math.Round(m_IznosPrviValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    m_IznosPrvi = 0
                End Try
                ' rabat
                Try
                    ' Assigned through the RabatValuta property, yet the conversion below reads
                    ' the field m_RabatValuta, so the result depends on that setter storing the
                    ' sum in the field.
                    RabatValuta = Math.Round(CType(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    RabatValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        m_Rabat = Math.Round(m_RabatValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        m_Rabat = Math.Round(m_RabatValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    m_Rabat = 0D
                End Try
                ' The rebate percentage is taken against the purchase total, both in base currency
                ' after conversion: a rebate of 75 on an IznosPrvi of 750 gives 75 / 7.5 = 10.
                ' Only the rebate is tested for zero, and the percentage itself is not rounded.
                If m_Rabat = 0 Then
                    m_RabatPosto = 0
                Else
                    m_RabatPosto = m_Rabat / (m_IznosPrvi / 100)
                End If

                ' iznos
                Try
                    ' Same pattern for the sales amount; the conversion reads m_IznosValuta, the
                    ' field behind the IznosValuta property.
                    IznosValuta = Math.Round(CType(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    IznosValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        Iznos = Math.Round(m_IznosValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        Iznos = Math.Round(m_IznosValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    Iznos = 0D
                End Try

                ' Popust
                Try
                    ' The discount sum is written straight to the field m_PopustValuta, so no
                    ' PopustValuta setter runs; the notification at the end covers it.
                    m_PopustValuta = Math.Round(CType(m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    m_PopustValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        _Popust = Math.Round(m_PopustValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        _Popust = Math.Round(m_PopustValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    _Popust = 0D
                End Try

                ' A zero discount gives 0 percent without reading Iznos at all.
                If _Popust = 0 Then
                    _PopustPosto = 0D
                Else
                    ' The discount percentage is measured against Iznos, the base-currency sales
                    ' amount converted just above: a discount of 30 on an Iznos of 600 gives 30 /
                    ' 6 = 5.
                    _PopustPosto = _Popust / (Iznos / 100)
                End If


                ' iznos minus popust
                Try
                    ' IznosMinusPopust is summed from the table rather than computed from the two
                    ' totals above, so Ukupno follows whatever the rows hold in that column.
                    UkupnoValuta = Math.Round(CType(m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    UkupnoValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        Ukupno = Math.Round(m_UkupnoValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        Ukupno = Math.Round(m_UkupnoValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    Ukupno = 0D
                End Try

                ' porez
                Try
                    PorezValuta = Math.Round(CType(m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    PorezValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Tax is converted from m_PorezValuta, the field behind the PorezValuta
                        ' property, in the same direction as the other amounts.
                        Porez = Math.Round(m_PorezValuta * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        Porez = Math.Round(m_PorezValuta / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    Porez = 0D
                End Try

                ' sve ukupno
                Try
                    ' Each side's grand total is built separately. The article-currency total
                    ' comes from the two rounded article-currency totals, and SveUkupno is the sum
                    ' of the two already converted base totals rather than a conversion of
                    ' SveUkupnoValuta, so each side carries the rounding of its own terms.
                    SveUkupnoValuta = Math.Round(UkupnoValuta + PorezValuta, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    SveUkupnoValuta = 0D
                End Try
                Try
                    SveUkupno = Math.Round(Ukupno + Porez, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    SveUkupno = 0D
                End Try
            Else
                ' Valuta artikla je osnovna,
                Try
                    ' In this branch every sum is rounded, as in the other strict branch.
                    _RUC = Math.Round(CType(m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    _RUC = 0D
                End Try
                ' prvi
                Try
                    ' With articles in the base currency the roles swap: the table sums are base
                    ' amounts, and the currency values come from the inverse operation. That means
                    ' dividing by _Tecaj / _TecajJedinica unless _ValutaJeManjaOdOsnovne, so a
                    ' base sum of 750 at a ratio of 7.5 gives 100.
                    m_IznosPrvi = Math.Round(CType(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    m_IznosPrvi = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        m_IznosPrviValuta = Math.Round(m_IznosPrvi / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        m_IznosPrviValuta = Math.Round(m_IznosPrvi * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    m_IznosPrviValuta = 0
                End Try
                ' rabat
                Try
                    Rabat = Math.Round(CType(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    Rabat = 0D
                End Try
                ' Here the percentage is computed before the currency conversion, from the Rabat
                ' and IznosPrvi properties, so it needs those properties to already return the
                ' sums assigned just above.
                If Rabat = 0 Then
                    RabatPosto = 0D
                Else
                    RabatPosto = Rabat / (IznosPrvi / 100)
                End If
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Reads m_Rabat, relying on the Rabat setter above having stored the sum
                        ' in that field.
                        RabatValuta = Math.Round(m_Rabat / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        RabatValuta = Math.Round(m_Rabat * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    RabatValuta = 0D
                End Try
                ' iznos
                Try
                    Iznos = Math.Round(CType(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    Iznos = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Converts from m_Iznos, the field behind the Iznos property assigned just
                        ' above.
                        IznosValuta = Math.Round(m_Iznos / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        IznosValuta = Math.Round(m_Iznos * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    IznosValuta = 0D
                End Try
                ' Popust
                Try
                    _Popust = Math.Round(CType(m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    _Popust = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' The discount is summed into the field _Popust and converted from it. The
                        ' percentage after it uses the base-currency Iznos, as in the
                        ' foreign-currency branch.
                        m_PopustValuta = Math.Round(_Popust / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        m_PopustValuta = Math.Round(_Popust * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    m_PopustValuta = 0D
                End Try
                If _Popust = 0 Then
                    _PopustPosto = 0D
                Else
                    _PopustPosto = _Popust / (Iznos / 100)
                End If


                ' iznos minus popust
                Try
                    Ukupno = Math.Round(CType(m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    Ukupno = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Reads m_Ukupno, so it depends on the Ukupno setter having stored the
                        ' IznosMinusPopust sum.
                        UkupnoValuta = Math.Round(m_Ukupno / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        UkupnoValuta = Math.Round(m_Ukupno * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    UkupnoValuta = 0D
                End Try

                ' porez
                Try
                    Porez = Math.Round(CType(m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL"), Decimal), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    Porez = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Tax in article currency is derived from m_Porez, the base sum assigned
                        ' through Porez above.
                        PorezValuta = Math.Round(m_Porez / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        PorezValuta = Math.Round(m_Porez * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    PorezValuta = 0D
                End Try

                ' sve ukupno
                Try
                    ' Unlike the foreign-currency branch, only the base grand total is added up.
                    ' SveUkupnoValuta is converted from m_SveUkupno, so it reflects the rounding
                    ' of that one sum, not of UkupnoValuta plus PorezValuta.
                    SveUkupno = Math.Round(Ukupno + Porez, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    SveUkupno = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        SveUkupnoValuta = Math.Round(m_SveUkupno / (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        SveUkupnoValuta = Math.Round(m_SveUkupno * (_Tecaj / _TecajJedinica), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                Catch ex As Exception
                    SveUkupnoValuta = 0D
                End Try
            End If
        Else
            ' In non-strict mode, table sums are kept as Compute returns them, with no rounding.
            ' Only derived values are rounded, to a fixed 2 places with the default Math.Round,
            ' which rounds midpoints to even: 2.345 becomes 2.34 and 2.355 becomes 2.36.
            If kGlavna.IDOsnovneValute <> _IDValuteZaArtikle Then
                ' Žele gledati kao da su u domaćoj valuti. Sve vrijednosti se preračunaju u domaću valutu te se onda prikazuju
                Try
                    _RUC = CType(m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL"), Decimal)
                Catch ex As Exception
                    _RUC = 0D
                End Try
                ' prvi
                Try
                    ' The article-currency purchase sum stays at full precision here; only its
                    ' base-currency counterpart is rounded.
                    m_IznosPrviValuta = CType(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    m_IznosPrviValuta = 0
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Example: a sum of 100.333 at a ratio of 7.5 gives 752.4975, stored as
                        ' 752.50.
                        m_IznosPrvi = Math.Round(m_IznosPrviValuta * (_Tecaj / _TecajJedinica), 2)
                    Else
                        m_IznosPrvi = Math.Round(m_IznosPrviValuta / (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    m_IznosPrvi = 0
                End Try
                ' rabat
                Try
                    RabatValuta = CType(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    RabatValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        m_Rabat = Math.Round(m_RabatValuta * (_Tecaj / _TecajJedinica), 2)
                    Else
                        m_Rabat = Math.Round(m_RabatValuta / (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    m_Rabat = 0D
                End Try
                If m_Rabat = 0 Then
                    m_RabatPosto = 0D
                Else
                    ' Computed from the 2-place base values and left unrounded: a rebate of 75.00
                    ' on 750.00 gives 10.
                    m_RabatPosto = m_Rabat / (m_IznosPrvi / 100)
                End If

                ' iznos
                Try
                    IznosValuta = CType(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    IznosValuta = 0D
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
                ' Popust
                Try
                    m_PopustValuta = CType(m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL"), Decimal)
                Catch ex As Exception
                    m_PopustValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' The discount converts into the field _Popust, so the Popust notification
                        ' at the end is what tells bound views about it.
                        _Popust = Math.Round(m_PopustValuta * (_Tecaj / _TecajJedinica), 2)
                    Else
                        _Popust = Math.Round(m_PopustValuta / (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    _Popust = 0D
                End Try
                If _Popust = 0 Then
                    _PopustPosto = 0D
                Else
                    ' ne znam zasto se racuna Popust/(Iznos/100), jer to nije tocno
                    ' Popust se u artiklima na stranici 3 treba racunati kao postotak u odnosu na iznos na toj stranici
                    _PopustPosto = _Popust / (Iznos / 100)
                End If


                ' iznos minus popust
                Try
                    UkupnoValuta = CType(m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL"), Decimal)
                Catch ex As Exception
                    UkupnoValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Ukupno is converted from the unrounded article-currency sum and rounded
                        ' once to 2 places.
                        Ukupno = Math.Round(m_UkupnoValuta * (_Tecaj / _TecajJedinica), 2)
                    Else
                        Ukupno = Math.Round(m_UkupnoValuta / (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    Ukupno = 0
                End Try

                ' porez
                Try
                    PorezValuta = CType(m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    PorezValuta = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        Porez = Math.Round(m_PorezValuta * (_Tecaj / _TecajJedinica), 2)
                    Else
                        Porez = Math.Round(m_PorezValuta / (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    Porez = 0D
                End Try

                ' sve ukupno
                Try
                    ' The article-currency grand total adds the unrounded sums and rounds once.
                    ' SveUkupno adds the two converted values, each already rounded to 2 places.
                    SveUkupnoValuta = Math.Round(UkupnoValuta + PorezValuta, 2)
                Catch ex As Exception
                    SveUkupnoValuta = 0D
                End Try
                Try
                    SveUkupno = Math.Round(Ukupno + Porez, 2)
                Catch ex As Exception
                    SveUkupno = 0D
                End Try
            Else
                ' Valuta artikla je osnovna,
                Try
                    ' Non-strict branch for base-currency articles: base sums are kept unrounded,
                    ' and the article-currency values come from dividing by the rate ratio, or
                    ' multiplying when _ValutaJeManjaOdOsnovne, then rounding to 2 places.
                    _RUC = CType(m_Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL"), Decimal)
                Catch ex As Exception
                    _RUC = 0D
                End Try
                ' prvi
                Try
                    m_IznosPrvi = CType(m_Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    m_IznosPrvi = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        m_IznosPrviValuta = Math.Round(m_IznosPrvi / (_Tecaj / _TecajJedinica), 2)
                    Else
                        m_IznosPrviValuta = Math.Round(m_IznosPrvi * (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    m_IznosPrviValuta = 0
                End Try
                ' rabat
                Try
                    Rabat = CType(m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    Rabat = 0D
                End Try
                ' As in the strict branch, the percentage comes from the base sums before
                ' RabatValuta is derived, here without any rounding of either operand.
                If Rabat = 0 Then
                    RabatPosto = 0D
                Else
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
                ' iznos
                Try
                    Iznos = CType(m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    Iznos = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        ' Converts the unrounded base sales sum read back through m_Iznos.
                        IznosValuta = Math.Round(m_Iznos / (_Tecaj / _TecajJedinica), 2)
                    Else
                        IznosValuta = Math.Round(m_Iznos * (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    IznosValuta = 0
                End Try
                ' Popust
                Try
                    _Popust = CType(m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL"), Decimal)
                Catch ex As Exception
                    _Popust = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        m_PopustValuta = Math.Round(_Popust / (_Tecaj / _TecajJedinica), 2)
                    Else
                        m_PopustValuta = Math.Round(_Popust * (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    m_PopustValuta = 0D
                End Try
                If _Popust = 0 Then
                    _PopustPosto = 0D
                Else
                    ' The discount percentage is taken against the unrounded base Iznos summed
                    ' above.
                    _PopustPosto = _Popust / (Iznos / 100)
                End If


                ' iznos minus popust
                Try
                    ' Ukupno keeps the raw IznosMinusPopust sum; UkupnoValuta below reads it
                    ' through m_Ukupno.
                    Ukupno = CType(m_Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL"), Decimal)
                Catch ex As Exception
                    Ukupno = 0D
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

                ' porez
                Try
                    Porez = CType(m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL"), Decimal)
                Catch ex As Exception
                    Porez = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        PorezValuta = Math.Round(m_Porez / (_Tecaj / _TecajJedinica), 2)
                    Else
                        PorezValuta = Math.Round(m_Porez * (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    PorezValuta = 0D
                End Try

                ' sve ukupno
                Try
                    ' SveUkupno is the unrounded Ukupno plus Porez rounded to 2 places, and
                    ' SveUkupnoValuta is then converted from it through m_SveUkupno.
                    SveUkupno = Math.Round(Ukupno + Porez, 2)
                Catch ex As Exception
                    SveUkupno = 0D
                End Try
                Try
                    If Not _ValutaJeManjaOdOsnovne Then
                        SveUkupnoValuta = Math.Round(m_SveUkupno / (_Tecaj / _TecajJedinica), 2)
                    Else
                        SveUkupnoValuta = Math.Round(m_SveUkupno * (_Tecaj / _TecajJedinica), 2)
                    End If
                Catch ex As Exception
                    SveUkupnoValuta = 0D
                End Try
            End If
        End If
        ' A write to a field runs no property setter, so these eight names are raised explicitly.
        ' RUC, IznosPrvi, Popust, PopustValuta and PopustPosto are only ever written through their
        ' fields above. Rabat and RabatPosto are written through fields in the foreign-currency
        ' branches, and RabatValuta, always set through its property, is raised here as well.
        NotifyPropertyChanged("RUC")
        NotifyPropertyChanged("IznosPrvi")
        NotifyPropertyChanged("Rabat")
        NotifyPropertyChanged("RabatValuta")
        NotifyPropertyChanged("RabatPosto")
        NotifyPropertyChanged("Popust")
        NotifyPropertyChanged("PopustValuta")
        NotifyPropertyChanged("PopustPosto")
        ' Cleared only after the notifications, so handlers reacting to them still see
        ' ChengamTablicu as True.
        ChengamTablicu = False
    End Sub

End Class
