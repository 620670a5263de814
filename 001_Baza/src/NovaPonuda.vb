' Holds the state of an offer being entered: a DataTable of item lines, header totals, discount
' percentages and amounts, dates and the document number, raising PropertyChanged so bound
' controls follow. The header discount setters (Rabat, RabatPosto, Popust, PopustPosto) feed
' Racunaj_RabatPosto, which rewrites every row's price, amounts and tax. The row-change handler
' then runs, and the same handler is attached to the table's RowChanged and RowDeleted events.
' Datum, Odgoda and DatumValute keep each other in step through one shared guard flag. When the
' date changes outside edit mode, a new number is chosen and checked against the shared list
' kGlavna.IntegeriPonude and the local SQLite Ponude table.
Option Compare Text
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Baza.Tipovi
Partial Public Class NovaPonuda
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Item lines built by InicijalizirajTablice. Racunaj_RabatPosto rewrites their Cijena, Iznos,
    ''' Popust, PorezIznos and Ukupno in place from NabCijena, Kolicina and the header percentages.
    ''' </summary>
    Dim m_Tablica As DataTable
    Dim m_Broj As Integer
    ''' <summary>
    ''' Number last given to this offer by the Datum setter's renumbering, kept in step with _MojID.
    ''' </summary>
    Dim _StariBroj As Integer
    Dim m_IDPonude As Integer
    Dim m_Iznos, m_Rabat, m_Ukupno, m_Porez, m_SveUkupno, m_RabatPosto As Decimal
    ''' <summary>
    ''' The two mode flags select the path in the discount setters: the amount flag drives Rabat and
    ''' Popust, the percent flag drives RabatPosto and PopustPosto. The amount setters swap them
    ''' briefly so their derived percentage goes through the percent path.
    ''' </summary>
    Dim m_RucnoMjenjamRabatPosto As Boolean
    Dim m_RucnoMjenjamRabatIznos As Boolean
    Dim _Datum As Date
    ''' <summary>
    ''' True only while Racunaj_RabatPosto rewrites rows, which raises RowChanged on m_Tablica for
    ''' each write. The Finally block clears it even when a row throws.
    ''' </summary>
    Dim mjenjam As Boolean
    ''' <summary>
    ''' The Datum setter renumbers only when this is 0. BrojPostoji leaves this offer's own ID out
    ''' of the count only when it is 1.
    ''' </summary>
    Dim Uredi As Integer
    ''' <summary>
    ''' Last date seen by the Datum setter. Renumbering happens only when the calendar day differs
    ''' from it.
    ''' </summary>
    Dim _StariDatum As Date
    Dim _DatumValute As Date
    ''' <summary>
    ''' Re-entry guard shared by Datum, Odgoda and DatumValute. Whichever setter runs first sets it,
    ''' so its partner updates once without writing back.
    ''' </summary>
    Dim _MjenjamDatumValute As Boolean

    Dim _UnosProdajeRate As NovaProdajaRate
    Dim _JeProdajaRate As Boolean
    Dim _RataBroj As Integer
    Dim _IDProdajaRate As Integer
    Dim _RataIznos As Decimal
    Dim _UkupnoBrojRata As Integer
    Dim _IznosDokumentaZaRatu, _PostotakIznosaZaRate, _IznosRabataRacunaZaRatu As Decimal
    Dim _IDPeriodicnog As Integer
    Public _JePeriodcni As Boolean
    Dim m_IznosPrvi As Decimal

    ''' <summary>
    ''' When True, the RabatPosto and PopustPosto setters skip the row-change handler after
    ''' recalculating the rows.
    ''' </summary>
    Dim ChengamTablicu As Boolean
    Dim _TablicaDatoteke As DataTable
    ''' <summary>
    ''' Previous Broj, read by provjeriPozivNaBroj to tell whether PozivNaBroj still holds the text
    ''' generated from it.
    ''' </summary>
    Dim m_Broj_stari As Integer
    Dim _RUC As Decimal

    Private mjenjamInterno As Boolean
    Private _Popust As Decimal
    Private _PopustPosto As Decimal

    Dim _PartnerRabat As Decimal
    Dim _StariRabat As Decimal

    Dim IndexiRadniNalogProizvodnja As Integer()
    Dim _IndexiServisnePrimke As Integer()
    Private bArtikliNaziv As Boolean

    Public Property TablicaDatoteke As DataTable
        Get
            Return _TablicaDatoteke
        End Get
        Set(value As DataTable)
            _TablicaDatoteke = value
            NotifyPropertyChanged("TablicaDatoteke")
        End Set
    End Property
    Public Property Model As String
        Get
            Return _Model
        End Get
        Set(value As String)
            _Model = value
            NotifyPropertyChanged("Model")
        End Set
    End Property
    Public Property PozivNaBroj As String
        Get
            Return _PozivNaBroj
        End Get
        Set(value As String)
            _PozivNaBroj = value
            NotifyPropertyChanged("PozivNaBroj")
        End Set
    End Property
    Public Property Izradio As String
        Get
            Return _Izradio
        End Get
        Set(value As String)
            _Izradio = value
            NotifyPropertyChanged("Izradio")
        End Set
    End Property
    Public ReadOnly Property IDPonude As Integer
        Get
            Return m_IDPonude
        End Get
    End Property

    Public Property UkupnoBrojRata As Integer
        Get
            Return _UkupnoBrojRata
        End Get
        Set(value As Integer)
            _UkupnoBrojRata = value
        End Set
    End Property
    Public Property RataBroj As Integer
        Get
            Return _RataBroj
        End Get
        Set(value As Integer)
            _RataBroj = value
        End Set
    End Property

    ''' <summary>
    ''' Derives Odgoda as the whole days between Datum and the new date. For example, day 1 to day
    ''' 15 gives 14. The guard stops the Odgoda setter from moving DatumValute again.
    ''' </summary>
    Public Property DatumValute As Date
        Get
            Return _DatumValute
        End Get
        Set(ByVal value As Date)
            _DatumValute = value
            If _MjenjamDatumValute = False Then
                _MjenjamDatumValute = True
                Odgoda = DateDiff(DateInterval.Day, _Datum, _DatumValute)
                _MjenjamDatumValute = False
            End If

            NotifyPropertyChanged("DatumValute")
        End Set
    End Property


    ''' <summary>
    ''' Moves DatumValute to Datum plus this many days, so Odgoda 30 puts it 30 days after Datum.
    ''' The guard keeps the DatumValute setter from recomputing Odgoda.
    ''' </summary>
    Public Property Odgoda As Integer
        Get
            Return m_Odgoda
        End Get
        Set(ByVal value As Integer)
            m_Odgoda = value
            If _MjenjamDatumValute = False Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If

            NotifyPropertyChanged("Odgoda")
        End Set
    End Property

    ''' <summary>
    ''' First shifts DatumValute so the current Odgoda is kept, then renumbers the offer if the day
    ''' changed while not editing.
    ''' </summary>
    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(ByVal value As Date)
            _Datum = value
            If _MjenjamDatumValute = False Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If

            ' Both conditions are needed: the calendar day must differ from the last one seen, and
            ' Uredi must be 0. A time-only change or an existing offer keeps its number.
            If _StariDatum.Date <> _Datum.Date And Uredi = 0 Then
                NoviBroj()
                ' Key is the number followed directly by the year. Broj 12 gives "12" with the
                ' four year digits appended, the same form held in kGlavna.IntegeriPonude and
                ' _MojID.
                Dim str As String = m_Broj.ToString & _Datum.Year.ToString
                If MojID IsNot Nothing Then
                    ' While the key matches another entry in the shared list, and not this offer's
                    ' own _MojID, Broj is raised. BrojPostoji also skips numbers already stored in
                    ' the database. Each step goes through the Broj setter, so PozivNaBroj and
                    ' PropertyChanged follow.
                    Do While str <> _MojID AndAlso kGlavna.IntegeriPonude.Contains(str)
                        Broj = Broj + 1
                        Do While BrojPostoji()
                            Broj = Broj + 1
                        Loop
                        str = m_Broj.ToString & _Datum.Year.ToString
                    Loop
                End If

                ' If this offer's old key is registered, it is replaced in place by the new one.
                ' Other offers then see the number as taken, and _MojID and _StariBroj follow it.
                If kGlavna.IntegeriPonude.IndexOf(_MojID) > -1 Then
                    kGlavna.IntegeriPonude(kGlavna.IntegeriPonude.IndexOf(_MojID)) = str
                    _StariBroj = m_Broj
                    _MojID = str
                End If

            End If
            ' Recorded on every set, including when no renumbering happened, so the next
            ' comparison uses this day.
            _StariDatum = _Datum
        End Set
    End Property


    Public Property Komentar As String
        Get
            Return _Komentar
        End Get
        Set(ByVal value As String)
            _Komentar = value
        End Set
    End Property

    Public Property StariBroj As Integer
        Get
            Return _StariBroj
        End Get
        Set(ByVal value As Integer)
            _StariBroj = value
        End Set
    End Property
    Public Property BrojDodatno As String
        Get
            Return _BrojDodatno
        End Get
        Set(ByVal value As String)
            _BrojDodatno = value
        End Set
    End Property
    Public Overloads Property Tablica As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal value As DataTable)
        End Set
    End Property
    ''' <summary>
    ''' Notifies first, then looks up the partner's rebate through TraziRabat only for IDs of 0 or
    ''' more. Negative values skip the lookup.
    ''' </summary>
    Public Overloads Property Partner As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal value As Integer)
            m_Partner = value
            NotifyPropertyChanged("Partner")
            If m_Partner > -1 Then TraziRabat()
        End Set
    End Property

    ''' <summary>
    ''' provjeriPozivNaBroj compares PozivNaBroj against the text built from the previous number. So
    ''' m_Broj_stari must be updated only after that call.
    ''' </summary>
    Public Overloads Property Broj As Integer
        Get
            Return m_Broj

        End Get
        Set(ByVal value As Integer)
            m_Broj = value
            NotifyPropertyChanged("Broj")
            provjeriPozivNaBroj()
            m_Broj_stari = m_Broj


        End Set
    End Property

    ''' <summary>
    ''' Regenerates PozivNaBroj as "Broj-Year" only when it is empty or still equals the text built
    ''' from the previous number. For example, going from 11 to 12 turns "11-Y" into "12-Y", while a
    ''' hand-typed reference is kept. _PozivNaBroj must already hold a string, since its Length is
    ''' read.
    ''' </summary>
    Private Function provjeriPozivNaBroj() As Byte


        If _PozivNaBroj.Length = 0 Or _PozivNaBroj = (m_Broj_stari.ToString + "-" + _Datum.Year.ToString) Then PozivNaBroj = (m_Broj.ToString + "-" + _Datum.Year.ToString)


    End Function


    Public Overloads Property Iznos As Decimal
        Get
            Return m_Iznos
        End Get
        Set(ByVal value As Decimal)
            m_Iznos = value
            NotifyPropertyChanged("Iznos")
        End Set
    End Property
    Public Property IznosPrvi As Decimal
        Get
            Return m_IznosPrvi
        End Get
        Set(ByVal value As Decimal)
            m_IznosPrvi = value
            NotifyPropertyChanged("IznosPrvi")
        End Set
    End Property

    Public Property RUC As Decimal
        Get
            Return _RUC
        End Get
        Set(ByVal value As Decimal)
            _RUC = value
            NotifyPropertyChanged("RUC")
        End Set
    End Property

    ''' <summary>
    ''' In amount mode with a changed value, the flags are swapped so that Racunaj_RabatIznos, by
    ''' setting RabatPosto, takes the percent path and recalculates the rows. Then amount mode is
    ''' restored. An equal value, or any value outside amount mode, is only stored and notified.
    ''' </summary>
    Public Overloads Property Rabat As Decimal
        Get
            Return m_Rabat
        End Get
        Set(ByVal value As Decimal)
            If m_RucnoMjenjamRabatIznos = True Then
                If value <> m_Rabat Then
                    m_Rabat = value
                    m_RucnoMjenjamRabatIznos = False
                    m_RucnoMjenjamRabatPosto = True
                    Racunaj_RabatIznos()
                    NotifyPropertyChanged("Rabat")

                    m_RucnoMjenjamRabatIznos = True
                    m_RucnoMjenjamRabatPosto = False
                Else
                    m_Rabat = value
                    NotifyPropertyChanged("Rabat")

                End If

            Else
                m_Rabat = value
                NotifyPropertyChanged("Rabat")

            End If

        End Set
    End Property

    Public Property MjenjamRucnoRabatIznos As Boolean
        Get
            Return m_RucnoMjenjamRabatIznos
        End Get
        Set(ByVal value As Boolean)
            m_RucnoMjenjamRabatIznos = value
        End Set
    End Property
    Public Property MjenjamRucnoRabatPosto As Boolean
        Get
            Return m_RucnoMjenjamRabatPosto
        End Get
        Set(ByVal value As Boolean)
            m_RucnoMjenjamRabatPosto = value
        End Set
    End Property

    Public Overloads Property RabatPosto As Decimal
        Get
            Return m_RabatPosto
        End Get
        Set(ByVal value As Decimal)
            ' In percent mode with a changed value, every row is recalculated and the row-change
            ' handler runs unless ChengamTablicu is set. This path raises no PropertyChanged for
            ' RabatPosto itself. Other cases only store and notify.
            If m_RucnoMjenjamRabatPosto = True Then
                If value <> m_RabatPosto Then
                    m_RabatPosto = value
                    Racunaj_RabatPosto()
                    If ChengamTablicu = False Then
                        m_TablaArtikli_RowChanged(Nothing, Nothing)
                    End If

                Else
                    m_RabatPosto = value
                    NotifyPropertyChanged("RabatPosto")
                End If
            Else
                m_RabatPosto = value
                NotifyPropertyChanged("RabatPosto")
            End If

        End Set
    End Property

    ''' <summary>
    ''' For each row: rebate = RabatPosto% of NabCijena, Cijena = NabCijena − rebate, Iznos = Cijena
    ''' × Kolicina, Popust = PopustPosto% of Iznos, tax = PorezStopa% of Iznos − Popust. For
    ''' example, NabCijena 100, 10%, Kolicina 2, 5% discount and 25% tax give Cijena 90, Iznos 180,
    ''' Popust 9, IznosMinusPopust 171, PorezIznos 42.75 and Ukupno 213.75. An exception stops the
    ''' loop, so later rows keep their old values.
    ''' </summary>
    Public Function Racunaj_RabatPosto() As Byte
        Try
            mjenjam = True

            Dim Cijena, RabatPosto, RabatIznos, NabavaCijena, Kolicina, PorezStopa, PopustPosto, Popust, FaktorPorez, Porez As Decimal

            For i As Integer = 0 To m_Tablica.Rows.Count - 1
                Kolicina = m_Tablica.Rows(i).Item("Kolicina")
                ' In strict mode each intermediate value is rounded to PonudaCijenaDecimala using
                ' the ZaokruzivanjeDecimala mode, so the row totals add up from rounded parts.
                If bOpcijeTvrtka.StriktnoRacunanje Then

                    NabavaCijena = Math.Round(CDec(m_Tablica.Rows(i).Item("NabCijena")), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    PorezStopa = m_Tablica.Rows(i).Item("PorezStopa")
                    ' FaktorPorez is reused as "one percent of" the current base. Here that is the
                    ' base price, and later it is Iznos and then IznosMinusPopust.
                    FaktorPorez = NabavaCijena / 100
                    ' A zero percentage yields an exact zero instead of a multiplied value.
                    If m_RabatPosto = 0 Then
                        RabatPosto = 0
                        RabatIznos = 0
                    Else
                        RabatPosto = m_RabatPosto
                        RabatIznos = Math.Round(RabatPosto * FaktorPorez, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If

                    RabatIznos = Math.Round(RabatIznos, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    Cijena = NabavaCijena - RabatIznos
                    m_Tablica.Rows(i).Item("RabatPosto") = RabatPosto
                    m_Tablica.Rows(i).Item("Rabat") = RabatIznos
                    Cijena = Math.Round(Cijena, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    m_Tablica.Rows(i).Item("Cijena") = Cijena
                    m_Tablica.Rows(i).Item("Iznos") = Math.Round(Cijena * Kolicina, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    FaktorPorez = CDec(m_Tablica.Rows(i).Item("Iznos")) / 100

                    If _PopustPosto = 0 Then
                        Popust = 0
                        PopustPosto = 0
                    Else
                        PopustPosto = _PopustPosto
                        Popust = Math.Round(PopustPosto * FaktorPorez, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If

                    m_Tablica.Rows(i).Item("PopustPosto") = PopustPosto
                    m_Tablica.Rows(i).Item("Popust") = Popust
                    m_Tablica.Rows(i).Item("IznosMinusPopust") = Math.Round(CDec(m_Tablica.Rows(i).Item("Iznos")) - Popust, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    FaktorPorez = CDec(m_Tablica.Rows(i).Item("IznosMinusPopust")) / 100
                    Porez = Math.Round(FaktorPorez * PorezStopa, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(i).Item("PorezIznos") = Porez
                    m_Tablica.Rows(i).Item("Ukupno") = Porez + CDec(m_Tablica.Rows(i).Item("IznosMinusPopust"))

                    ' RabatIznos is the line's rebate total (per-unit rebate × quantity), unlike
                    ' Rabat, which holds the per-unit rebate. NabavaIznos is the undiscounted line
                    ' value, 200 in the example above.
                    m_Tablica.Rows(i).Item("RabatIznos") = Math.Round(RabatIznos * Kolicina, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(i).Item("NabavaIznos") = Math.Round(NabavaCijena * Kolicina, bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Else

                    ' Same formulas as the strict branch, kept at full Decimal precision with no
                    ' rounding.
                    NabavaCijena = m_Tablica.Rows(i).Item("NabCijena")
                    PorezStopa = m_Tablica.Rows(i).Item("PorezStopa")
                    FaktorPorez = NabavaCijena / 100
                    If m_RabatPosto = 0 Then
                        RabatPosto = 0
                        RabatIznos = 0
                    Else
                        RabatPosto = m_RabatPosto
                        RabatIznos = RabatPosto * FaktorPorez
                    End If

                    Cijena = NabavaCijena - RabatIznos
                    m_Tablica.Rows(i).Item("RabatPosto") = RabatPosto
                    m_Tablica.Rows(i).Item("Rabat") = RabatIznos
                    Cijena = Cijena

                    m_Tablica.Rows(i).Item("Cijena") = Cijena
                    m_Tablica.Rows(i).Item("Iznos") = Cijena * Kolicina

                    FaktorPorez = CDec(m_Tablica.Rows(i).Item("Iznos")) / 100

                    If _PopustPosto = 0 Then
                        Popust = 0
                        PopustPosto = 0
                    Else
                        PopustPosto = _PopustPosto
                        Popust = PopustPosto * FaktorPorez
                    End If

                    m_Tablica.Rows(i).Item("PopustPosto") = PopustPosto
                    m_Tablica.Rows(i).Item("Popust") = Popust
                    m_Tablica.Rows(i).Item("IznosMinusPopust") = CDec(m_Tablica.Rows(i).Item("Iznos")) - Popust

                    FaktorPorez = CDec(m_Tablica.Rows(i).Item("IznosMinusPopust")) / 100
                    Porez = FaktorPorez * PorezStopa
                    m_Tablica.Rows(i).Item("PorezIznos") = Porez
                    m_Tablica.Rows(i).Item("Ukupno") = Porez + CDec(m_Tablica.Rows(i).Item("IznosMinusPopust"))


                    m_Tablica.Rows(i).Item("RabatIznos") = RabatIznos * Kolicina
                    m_Tablica.Rows(i).Item("NabavaIznos") = NabavaCijena * Kolicina
                End If

            Next
        Catch ex As Exception
        Finally
            mjenjam = False
        End Try
    End Function

    ''' <summary>
    ''' Turns the header Rabat amount into a percentage of IznosPrvi. For example, Rabat 50 on
    ''' IznosPrvi 1000 gives RabatPosto 5. Assigning the property already recalculates the rows in
    ''' percent mode. If IznosPrvi is 0 the division throws and is swallowed, yet the Finally block
    ''' still runs the row-change handler.
    ''' </summary>
    Public Function Racunaj_RabatIznos() As Byte
        Try

            RabatPosto = Math.Round(m_Rabat / (IznosPrvi / 100), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Racunaj_RabatPosto()
        Catch ex As Exception
        Finally
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Turns the header Popust amount into a percentage of the current Iznos, not IznosPrvi. For
    ''' example, 20 on 400 gives 5%. The assignment goes through the PopustPosto setter, and the
    ''' handler runs in Finally either way.
    ''' </summary>
    Public Function Racunaj_PopustIznos() As Byte
        Try

            PopustPosto = Math.Round(_Popust / (Iznos / 100), bOpcijeTvrtka.PonudaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Racunaj_RabatPosto()
        Catch ex As Exception
        Finally
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Mirrors the Rabat setter and uses the same two mode flags, so an amount entered in amount
    ''' mode becomes PopustPosto and is spread over every row.
    ''' </summary>
    Public Overloads Property Popust As Decimal
        Get
            Return _Popust
        End Get
        Set(value As Decimal)
            If m_RucnoMjenjamRabatIznos Then
                If value <> _Popust Then
                    _Popust = value
                    m_RucnoMjenjamRabatIznos = False
                    m_RucnoMjenjamRabatPosto = True
                    Racunaj_PopustIznos()
                    NotifyPropertyChanged("Popust")
                    m_RucnoMjenjamRabatIznos = True
                    m_RucnoMjenjamRabatPosto = False
                Else
                    _Popust = value
                    NotifyPropertyChanged("Popust")
                End If

            Else
                _Popust = value
                NotifyPropertyChanged("Popust")
            End If
        End Set
    End Property

    Public Overloads Property PopustPosto As Decimal
        Get
            Return _PopustPosto
        End Get
        Set(value As Decimal)
            ' The old value is captured before the store so the change test still works.
            ' _PopustPosto is stored at once, so Racunaj_RabatPosto reads the new percentage.
            Dim stariPopustPosto As Decimal = _PopustPosto
            _PopustPosto = value
            If m_RucnoMjenjamRabatPosto = True Then
                If value <> stariPopustPosto Then
                    _PopustPosto = value
                    Racunaj_RabatPosto()
                    If ChengamTablicu = False Then
                        m_TablaArtikli_RowChanged(Nothing, Nothing)
                    End If

                Else
                    _PopustPosto = value
                    NotifyPropertyChanged("PopustPosto")
                End If
            Else
                _PopustPosto = value
                NotifyPropertyChanged("PopustPosto")
            End If
        End Set
    End Property

    Public Overloads Property Ukupno As Decimal
        Get
            Return m_Ukupno
        End Get
        Set(ByVal value As Decimal)
            m_Ukupno = value
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property
    Public Overloads Property Porez As Decimal
        Get
            Return m_Porez
        End Get
        Set(ByVal value As Decimal)
            m_Porez = value
            NotifyPropertyChanged("Porez")
        End Set
    End Property
    Public Overloads Property SveUkupno As Decimal
        Get
            Return m_SveUkupno
        End Get
        Set(ByVal value As Decimal)
            m_SveUkupno = value
            NotifyPropertyChanged("SveUkupno")
        End Set
    End Property


    ''' <summary>
    ''' Clears the installment flag and disposes the helper. Expects DajKlasuZaProdajuNaRate to have
    ''' created it first, since the field is dereferenced directly.
    ''' </summary>
    Public Function RazoriKlasuZaProdajuNaRate() As Byte
        _JeProdajaRate = False
        _UnosProdajeRate.Dispose()
        _UnosProdajeRate = Nothing
    End Function

    ''' <summary>
    ''' Creates the installment helper from the offer date and SveUkupno. The third argument is 1
    ''' when the operator option PonudeCijeneMaloprodaja is set and 0 otherwise.
    ''' </summary>
    Public Function DajKlasuZaProdajuNaRate() As NovaProdajaRate
        Dim ID As Integer
        If bOpcijeOperater.PonudeCijeneMaloprodaja Then ID = 1
        _UnosProdajeRate = New NovaProdajaRate(_Datum, m_SveUkupno, ID)
        _JeProdajaRate = True
        Return _UnosProdajeRate
    End Function
    ''' <summary>
    ''' Next row number is the highest rbr plus 1, so rows 1, 2 and 5 give 6. A missing or empty
    ''' table gives 1, and if Compute or the conversion fails, for example when MAX is DBNull, the
    ''' result also stays 1.
    ''' </summary>
    Function MaxRbrArtikli() As Integer
        Dim iReturn As Integer = 1

        If m_Tablica IsNot Nothing Then
            If m_Tablica.Rows.Count > 0 Then
                Try
                    iReturn = CInt(m_Tablica.Compute("MAX(rbr)", String.Empty)) + 1


                Catch ex As Exception

                End Try


            End If
        End If

        Return iReturn
    End Function
    ''' <summary>
    ''' Builds the item-line schema and the attachments table. Columns get defaults (Kolicina 1,
    ''' rebate and discount 0) so rows added without them still pass the AllowDBNull = False checks.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte

        m_Tablica = New DataTable
        With m_Tablica.Columns
            .Clear()
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("DodatniTekst", GetType(String))
            .Add("Mjera", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("PorezStopa", GetType(Decimal))
            .Add("Kolicina", GetType(Decimal))
            .Add("CijenaNabava", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("RabatIznos", GetType(Decimal))
            .Add("NabavaIznos", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("PopustPosto", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("IznosMinusPopust", GetType(Decimal))
            .Add("PorezIznos", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            ' rbr numbers rows from 1 in steps of 1 unless a value is supplied. MaxRbrArtikli
            ' reads it to find the next free number.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementStep = 1
            .Item("rbr").AutoIncrementSeed = 1


            .Add("artikal", GetType(Integer))
            ' Dodatno1 to Dodatno8 hold text, while Dodatno9 and Dodatno10 hold decimals.
            For i As Integer = 1 To 8
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            For i As Integer = 9 To 10
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next
            .Add("ID", GetType(Integer))

            .Item("IDArtikal").AllowDBNull = False
            .Item("Sifra").AllowDBNull = False
            .Item("Naziv").AllowDBNull = False
            .Item("Mjera").AllowDBNull = False
            .Item("TBP").AllowDBNull = False
            .Item("PorezStopa").AllowDBNull = False
            .Item("Kolicina").AllowDBNull = False
            .Item("Kolicina").DefaultValue = 1

            .Item("CijenaNabava").AllowDBNull = False
            .Item("NabCijena").AllowDBNull = False
            .Item("RabatPosto").AllowDBNull = False
            .Item("RabatPosto").DefaultValue = 0
            .Item("Rabat").AllowDBNull = False
            .Item("Rabat").DefaultValue = 0
            .Item("PopustPosto").AllowDBNull = False
            .Item("PopustPosto").DefaultValue = 0

            .Item("Popust").AllowDBNull = False
            .Item("Popust").DefaultValue = 0

            .Item("PorezIznos").AllowDBNull = False
            .Item("artikal").AllowDBNull = False
            ' Computed margin: IznosMinusPopust minus CijenaNabava × Kolicina, with a null
            ' CijenaNabava counted as 0. CijenaNabava is separate from NabCijena, the base the
            ' rebate is taken from. For example, 171 − 60 × 2 = 51.
            .Add("RUC", GetType(Decimal), "IznosMinusPopust - (ISNULL(CijenaNabava,0) * Kolicina)")

        End With

        ' Changes and deletions both go to the same handler, so the totals follow edits and
        ' removed lines.
        AddHandler m_Tablica.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf m_TablaArtikli_RowChanged
        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' Shows the file name followed by its path in parentheses. A null FilePath makes the
            ' concatenation null, and ISNULL then falls back to an empty string, so only the name
            ' is shown.
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With

    End Function


    ''' <summary>
    ''' Counts Ponude rows with this Broj inside the numbering period chosen by _Numeriranje: 0 is
    ''' the year, 1 the month, 2 the day of _Datum. Returns True only for a positive count, and
    ''' False for null or DBNull. On any exception it shows the message and returns the default,
    ''' False.
    ''' </summary>
    Public Function BrojPostoji() As Boolean
        Using KonekcijaLokalna As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                KonekcijaLokalna.Open()
                'prvo provjeri da li postoji vec taj broj
                Dim Datum1, Datum2 As Date
                Select Case _Numeriranje
                    Case 0      'GODISNJE
                        Datum1 = New Date(_Datum.Year, 1, 1, 0, 0, 0)
                        Datum2 = New Date(_Datum.Year, 12, 31, 23, 59, 59)
                    Case 1      'Mjesecno
                        Datum1 = New Date(_Datum.Year, _Datum.Month, 1, 0, 0, 0)
                        Datum2 = New Date(_Datum.Year, _Datum.Month, DateTime.DaysInMonth(_Datum.Year, _Datum.Month), 23, 59, 59)
                    Case 2      'Dnevno
                        Datum1 = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 0, 0, 0)
                        Datum2 = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)
                End Select
                Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM Ponude WHERE Datum >= " & Vratidatum(Datum1, True, False) & " AND datum < " & Vratidatum(Datum2, True, False) & " AND Broj = " & m_Broj.ToString, KonekcijaLokalna)

                If Uredi = 1 Then
                    ' While editing, the offer's own stored row is excluded so it does not count
                    ' as a duplicate of itself.
                    cmd.CommandText = cmd.CommandText & " AND ID <> " & m_IDPonude.ToString
                End If

                Dim o As Object = cmd.ExecuteScalar
                If o IsNot Nothing Then
                    If o.Equals(DBNull.Value) = False Then
                        If CInt(o) > 0 Then Return True Else Return False
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
                End Using

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                KonekcijaLokalna.Close()
            End Try
        End Using
    End Function

End Class
