' Keeps the header state of a foreign invoice and prices its item rows held in the DataTable
' m_Tablica. The date, due-date and delay setters keep each other in step through the
' _MjenjamDatumValute flag. Changing the date or the system can renumber the invoice and rewrite
' its ID in the shared kGlavna.IntegeriFakture list. Setting a discount amount or percent runs
' Racunaj_RabatPosto, which recomputes every row. Installment data comes from a NovaProdajaRate
' object, and UcitajRatu reads one installment and its items from SQLite. Option Compare Text
' makes string comparisons in this file case-insensitive.
Option Compare Text
Imports System.Data.SQLite
Imports System.ComponentModel

Partial Public Class NovaInoFaktura
    Implements IDisposable, INotifyPropertyChanged

#Region "Variables"


#End Region
    Public Property DatumOtpreme() As Date
        Get
            Return _DatumOtpreme
        End Get
        Set(value As Date)
            _DatumOtpreme = value
            NotifyPropertyChanged("DatumOtpreme")
        End Set
    End Property
    ''' <summary>
    ''' Setting the due date derives Odgoda as the whole days from Datum, so Datum D and due date
    ''' D+45 give Odgoda 45.
    ''' </summary>
    Public Property DatumValute() As Date
        Get
            Return _DatumValute
        End Get
        Set(value As Date)
            _DatumValute = value
            ' The flag stops the loop of Odgoda setting DatumValute setting Odgoda again; when
            ' Odgoda or Datum started the change, only the value is stored.
            If _MjenjamDatumValute = False Then
                _MjenjamDatumValute = True
                Odgoda = DateDiff(DateInterval.Day, _Datum, _DatumValute)
                _MjenjamDatumValute = False
            End If

            NotifyPropertyChanged("DatumValute")
        End Set
    End Property
    ''' <summary>
    ''' The delay in days drives the due date: with Odgoda 30, DatumValute becomes Datum plus 30
    ''' days. A negative value gives a due date before Datum.
    ''' </summary>
    Public Property Odgoda() As Integer
        Get
            Return m_Odgoda
        End Get
        Set(value As Integer)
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
    ''' A new date keeps the delay and moves the due date with it. A change of calendar day while
    ''' Uredi is 0 also renumbers the invoice and, outside fiscalization, moves its ID.
    ''' </summary>
    Public Property Datum() As Date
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
            ' Only the .Date parts are compared, so changing the time of day alone never
            ' renumbers.
            If _StariDatum.Date <> _Datum.Date And Uredi = 0 Then
                NoviBroj()
                If Not kGlavna.Fiskalizacija Then
                    If kFiskalizacija Is Nothing OrElse kFiskalizacija.JePoslovnaJedinicaPostavljena = False Then
                        ' The ID joins the number, the year digits and the system: Broj 12 and
                        ' Sustav 3 give "12", then the year, then "3".
                        Dim newMyID As String = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                        If MojID IsNot Nothing Then
                            ' Broj is raised until the built ID is not in IntegeriFakture, and it
                            ' also skips numbers that BrojPostoji reports. Every step goes through
                            ' the Broj setter, so PozivNaBroj follows each increment. This search
                            ' stops at this document's own ID.
                            Do While newMyID <> _MojID AndAlso kGlavna.IntegeriFakture.Contains(newMyID)
                                Broj += 1
                                Do While BrojPostoji()
                                    Broj += 1
                                Loop
                                newMyID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                            Loop
                        End If

                        ' The list entry is replaced in place, so its position is kept. If the old
                        ' ID is not listed, neither _MojID nor _StariBroj changes, even when Broj
                        ' was raised.
                        If kGlavna.IntegeriFakture.IndexOf(_MojID) > -1 Then
                            kGlavna.IntegeriFakture(kGlavna.IntegeriFakture.IndexOf(_MojID)) = newMyID 'ne diraj
                            _StariBroj = m_Broj
                            _MojID = newMyID
                        End If
                    End If
                End If
            End If

            ' Recorded on every set, even when Uredi is not 0, so the next set is compared with
            ' the last value and not with the first one.
            _StariDatum = _Datum
        End Set
    End Property
    Public Property Komentar() As String
        Get
            Return _Komentar
        End Get
        Set(ByVal value As String)
            _Komentar = value
        End Set
    End Property
    ''' <summary>
    ''' A change of system while Uredi is 0 renumbers the invoice and, outside fiscalization,
    ''' rebuilds its ID the same way the Datum setter does.
    ''' </summary>
    Public Property Sustav() As Integer
        Get
            Return _Sustav
        End Get
        Set(ByVal value As Integer)
            _Sustav = value
            If _StariSustav <> _Sustav And Uredi = 0 Then
                NoviBroj()
                _StariSustav = _Sustav
                If Not kGlavna.Fiskalizacija Then
                    If kFiskalizacija Is Nothing OrElse kFiskalizacija.JePoslovnaJedinicaPostavljena = False Then
                        ' The year part comes from the current Datum, so IDs for the same number
                        ' differ only by year and system.
                        Dim newMyID As String = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                        ' Unlike the Datum setter, this search does not stop at this invoice's own ID.
                        Do While kGlavna.IntegeriFakture.Contains(newMyID)
                            Broj += 1
                            Do While BrojPostoji()
                                Broj += 1
                            Loop
                            newMyID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                        Loop

                        If kGlavna.IntegeriFakture.IndexOf(_MojID) > -1 Then
                            kGlavna.IntegeriFakture(kGlavna.IntegeriFakture.IndexOf(_MojID)) = newMyID 'ne diraj
                            _StariBroj = m_Broj
                            ' _StariSustav is also recorded when renumbering starts, so a later
                            ' set to the same system is not treated as a change, whether or not
                            ' the old ID was listed.
                            _StariSustav = _Sustav
                            _MojID = newMyID
                        End If

                    End If
                End If

            End If

        End Set
    End Property
    Public Property BrojDodatno() As String
        Get
            Return _BrojDodatno
        End Get
        Set(ByVal value As String)
            _BrojDodatno = value
        End Set
    End Property
    Public Property StariBroj() As Integer
        Get
            Return _StariBroj
        End Get
        Set(ByVal value As Integer)
            _StariBroj = value
        End Set
    End Property
    Public Property PonudaID() As Integer
        Get
            Return m_PonudaID
        End Get
        Set(ByVal value As Integer)
            m_PonudaID = value
        End Set
    End Property
    ''' <summary>
    ''' The setter discards the value. Callers can read and edit the row table but cannot replace it
    ''' through this property.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal value As DataTable)
        End Set
    End Property
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal value As Integer)
            m_Partner = value
            ' The discount lookup runs only for 0 or higher, so -1 sets no partner without a
            ' lookup. The notification is raised either way.
            If m_Partner > -1 Then TraziRabat()
            NotifyPropertyChanged("Partner")
        End Set
    End Property

    ''' <summary>
    ''' Every number change goes through here so the payment reference can follow it.
    ''' </summary>
    Public Property Broj() As Integer
        Get
            Return m_Broj
        End Get
        Set(ByVal value As Integer)
            m_Broj = value


            NotifyPropertyChanged("Broj")
            ' This must run before m_Broj_stari is updated, because provjeriPozivNaBroj compares
            ' the reference with the previous number.
            provjeriPozivNaBroj()
            m_Broj_stari = m_Broj
        End Set
    End Property

    ''' <summary>
    ''' The reference is rewritten only while it is empty or still in the generated "number-year"
    ''' form of the previous number. Going from 41 to 42 turns "41-" plus the year into "42-" plus
    ''' the year, and text typed in by hand is left as it is.
    ''' </summary>
    Private Function provjeriPozivNaBroj() As Byte
        If _PozivNaBroj.Length = 0 OrElse _PozivNaBroj = m_Broj_stari.ToString & "-" & _Datum.Year.ToString() Then
            PozivNaBroj = m_Broj.ToString & "-" & _Datum.Year.ToString()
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

    Public Property RUC() As Decimal
        Get
            Return _RUC
        End Get
        Set(ByVal value As Decimal)
            _RUC = value
            NotifyPropertyChanged("RUC")
        End Set
    End Property

    Public Property IznosPrvi() As Decimal
        Get
            Return m_IznosPrvi
        End Get
        Set(ByVal value As Decimal)
            m_IznosPrvi = value
            NotifyPropertyChanged("IznosPrvi")
        End Set
    End Property

    Public Property IznosPrviValuta() As Decimal
        Get
            Return m_IznosPrviValuta
        End Get
        Set(ByVal value As Decimal)
            m_IznosPrviValuta = value
            NotifyPropertyChanged("IznosPrviValuta")
        End Set
    End Property

    ''' <summary>
    ''' With MjenjamRucnoRabatIznos on, a changed amount is turned into a percent and spread over
    ''' the rows. With it off, or for the same value, the value is only stored and announced.
    ''' </summary>
    Public Property Rabat() As Decimal
        Get
            Return m_Rabat
        End Get
        Set(ByVal value As Decimal)
            If m_RucnoMjenjamRabatIznos = True Then

                If m_Rabat <> value Then
                    m_Rabat = value
                    ' The flags are swapped so that the RabatPosto setter, reached through
                    ' Racunaj_RabatIznos, takes its recompute branch and does not feed back into
                    ' this setter.
                    m_RucnoMjenjamRabatIznos = False
                    m_RucnoMjenjamRabatPosto = True
                    Racunaj_RabatIznos()
                    NotifyPropertyChanged("Rabat")
                    ' Restores the flags to amount-entry mode once the rows are recalculated.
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

    Public Property MjenjamRucnoRabatIznos() As Boolean
        Get
            Return m_RucnoMjenjamRabatIznos
        End Get
        Set(ByVal value As Boolean)
            m_RucnoMjenjamRabatIznos = value
        End Set
    End Property

    Public Property MjenjamRucnoRabatPosto() As Boolean
        Get
            Return m_RucnoMjenjamRabatPosto
        End Get
        Set(ByVal value As Boolean)
            m_RucnoMjenjamRabatPosto = value

        End Set
    End Property

    ''' <summary>
    ''' In percent-entry mode a new value recalculates all rows and then refreshes the totals
    ''' through m_TablaArtikli_RowChanged, unless ChengamTablicu is set. This branch raises no
    ''' RabatPosto notification of its own.
    ''' </summary>
    Public Property RabatPosto() As Decimal
        Get
            Return m_RabatPosto
        End Get
        Set(ByVal value As Decimal)

            If m_RucnoMjenjamRabatPosto = True Then
                If value <> m_RabatPosto Then
                    m_RabatPosto = value
                    Racunaj_RabatPosto()
                    If ChengamTablicu = False Then m_TablaArtikli_RowChanged(Nothing, Nothing)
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
    ''' Works like Rabat: in amount-entry mode a changed invoice discount is turned into a percent
    ''' by Racunaj_PopustIznos before the flags are restored.
    ''' </summary>
    Public Property Popust() As Decimal
        Get
            Return _Popust
        End Get
        Set(ByVal value As Decimal)


            If m_RucnoMjenjamRabatIznos = True Then
                If _Popust <> value Then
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
    ''' <summary>
    ''' Same switch as RabatPosto. Racunaj_RabatPosto reads _PopustPosto as well, so one pass
    ''' applies both percentages.
    ''' </summary>
    Public Property PopustPosto() As Decimal
        Get
            Return _PopustPosto
        End Get
        Set(ByVal value As Decimal)


            If m_RucnoMjenjamRabatPosto = True Then
                If value <> _PopustPosto Then
                    _PopustPosto = value
                    Racunaj_RabatPosto()
                    If ChengamTablicu = False Then m_TablaArtikli_RowChanged(Nothing, Nothing)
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
    Public Function Racunaj_PopustIznos() As Byte
        Try
            ' Turns the amount into a percent of Iznos: Popust 50 with Iznos 1000 gives 50 / 10 =
            ' 5. If Iznos is 0 the division throws, the empty Catch swallows it, and PopustPosto
            ' keeps its old value.
            PopustPosto = Math.Round(_Popust / (Iznos / 100), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Racunaj_RabatPosto()
        Catch ex As Exception
        Finally

            ' Runs even when the percent could not be computed, so the totals are always refreshed
            ' after a discount entry.
            m_TablaArtikli_RowChanged(Nothing, Nothing)

        End Try
    End Function

    ''' <summary>
    ''' Reprices every row from its NabCijena using the invoice-wide RabatPosto and PopustPosto, and
    ''' overwrites each row's own percentages. With StriktnoRacunanje every step is rounded to
    ''' FakturaCijenaDecimala; otherwise full Decimal precision is kept.
    ''' </summary>
    Public Function Racunaj_RabatPosto() As Byte
        Try
            ' mjenjam stays True for the whole pass and is cleared in Finally, even when a row
            ' fails.
            mjenjam = True

            Dim kolicina As Decimal
            Dim rCijena As Decimal

            Dim popust As Decimal
            Dim iznosPopusta As Decimal
            Dim iznosArtikla As Decimal
            Dim Porez As Decimal

            Dim mjeraPorez As Decimal

            Dim cijenaRabat As Decimal
            Dim nCijena As Decimal


            For rdx As Integer = 0 To m_Tablica.Rows.Count - 1
                kolicina = CDec(m_Tablica.Rows(rdx)("Kolicina"))

                If bOpcijeTvrtka.StriktnoRacunanje Then

                    nCijena = Math.Round(CDec(m_Tablica.Rows(rdx)("NabCijena")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    mjeraPorez = CDec(m_Tablica.Rows(rdx)("PorezStopa"))
                    iznosArtikla = nCijena / 100
                    Dim postoModificator As Decimal
                    ' A zero percent is handled apart so the row discount is exactly 0, not a
                    ' rounded product.
                    If m_RabatPosto = 0 Then
                        postoModificator = 0
                        rCijena = 0
                    Else
                        postoModificator = m_RabatPosto
                        rCijena = Math.Round(postoModificator * iznosArtikla, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                    rCijena = Math.Round(rCijena, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    ' Example: NabCijena 200 at 10 percent gives Rabat 20 and Cijena 180. With
                    ' Kolicina 3, Iznos is 540.
                    cijenaRabat = nCijena - rCijena
                    m_Tablica.Rows(rdx)("RabatPosto") = postoModificator
                    m_Tablica.Rows(rdx)("Rabat") = rCijena
                    cijenaRabat = Math.Round(cijenaRabat, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    m_Tablica.Rows(rdx)("Cijena") = cijenaRabat


                    m_Tablica.Rows(rdx)("Iznos") = Math.Round(cijenaRabat * kolicina, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    ' The invoice discount is a percent of the row amount after the item discount:
                    ' 5 percent of 540 gives Popust 27 and IznosMinusPopust 513.
                    iznosArtikla = CDec(m_Tablica.Rows(rdx)("Iznos")) / 100
                    If _PopustPosto = 0 Then
                        popust = 0
                        iznosPopusta = 0
                    Else
                        popust = _PopustPosto
                        iznosPopusta = Math.Round(popust * iznosArtikla, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                    m_Tablica.Rows(rdx)("PopustPosto") = popust
                    m_Tablica.Rows(rdx)("Popust") = iznosPopusta
                    m_Tablica.Rows(rdx)("IznosMinusPopust") = Math.Round(CDec(m_Tablica.Rows(rdx)("Iznos")) - iznosPopusta, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)


                    ' Tax is charged on the amount after both discounts: at PorezStopa 25, 513
                    ' gives PorezIznos 128.25 and Ukupno 641.25.
                    iznosArtikla = CDec(m_Tablica.Rows(rdx)("IznosMinusPopust")) / 100
                    Porez = Math.Round(iznosArtikla * mjeraPorez, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(rdx)("PorezIznos") = Porez
                    m_Tablica.Rows(rdx)("Ukupno") = Porez + CDec(m_Tablica.Rows(rdx)("IznosMinusPopust"))

                    ' Totals per line for the item discount and the base price, here 20 × 3 = 60
                    ' and 200 × 3 = 600.
                    m_Tablica.Rows(rdx)("RabatIznos") = Math.Round(rCijena * kolicina, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(rdx)("NabavaIznos") = Math.Round(nCijena * kolicina, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Else


                    ' Same steps as the strict branch but without rounding, so cents add up only
                    ' when the totals are rounded later.
                    nCijena = CDec(m_Tablica.Rows(rdx)("NabCijena"))
                    mjeraPorez = CDec(m_Tablica.Rows(rdx)("PorezStopa"))
                    iznosArtikla = nCijena / 100
                    Dim postoModificator As Decimal
                    If m_RabatPosto = 0 Then
                        postoModificator = 0
                        rCijena = 0
                    Else
                        postoModificator = m_RabatPosto
                        rCijena = postoModificator * iznosArtikla
                    End If

                    cijenaRabat = nCijena - rCijena
                    m_Tablica.Rows(rdx)("RabatPosto") = postoModificator
                    m_Tablica.Rows(rdx)("Rabat") = rCijena

                    m_Tablica.Rows(rdx)("Cijena") = cijenaRabat

                    m_Tablica.Rows(rdx)("Iznos") = cijenaRabat * kolicina

                    iznosArtikla = CDec(m_Tablica.Rows(rdx)("Iznos")) / 100
                    If _PopustPosto = 0 Then
                        popust = 0
                        iznosPopusta = 0
                    Else
                        popust = _PopustPosto
                        iznosPopusta = popust * iznosArtikla
                    End If

                    m_Tablica.Rows(rdx)("PopustPosto") = popust
                    m_Tablica.Rows(rdx)("Popust") = iznosPopusta

                    m_Tablica.Rows(rdx)("IznosMinusPopust") = CDec(m_Tablica.Rows(rdx)("Iznos")) - iznosPopusta


                    iznosArtikla = CDec(m_Tablica.Rows(rdx)("IznosMinusPopust")) / 100
                    Porez = iznosArtikla * mjeraPorez
                    m_Tablica.Rows(rdx)("PorezIznos") = Porez
                    m_Tablica.Rows(rdx)("Ukupno") = Porez + CDec(m_Tablica.Rows(rdx)("IznosMinusPopust"))

                    m_Tablica.Rows(rdx)("RabatIznos") = rCijena * kolicina
                    m_Tablica.Rows(rdx)("NabavaIznos") = nCijena * kolicina

                End If


            Next

        Catch ex As Exception

        Finally
            mjenjam = False
        End Try
    End Function

    ''' <summary>
    ''' Turns the discount amount into a percent of Iznos: Rabat 50 with Iznos 1000 gives 5. The
    ''' RabatPosto setter may already recalculate the rows, and the explicit call afterwards repeats
    ''' that pass. When Iznos is 0 both steps are skipped by the empty Catch.
    ''' </summary>
    Public Function Racunaj_RabatIznos() As Byte
        Try

            RabatPosto = Math.Round(m_Rabat / (Iznos / 100), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Racunaj_RabatPosto()
        Catch ex As Exception

        End Try

    End Function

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
    ''' Clears the installment mode and releases the NovaProdajaRate object. It needs an object from
    ''' DajKlasuZaProdajuNaRate, since Dispose on Nothing would throw.
    ''' </summary>
    Public Function RazoriKlasuZaProdajuNaRate() As Byte
        _JeProdajaRate = False
        _UnosProdajeRate.Dispose()
        _UnosProdajeRate = Nothing
    End Function

    ''' <summary>
    ''' Builds the installment helper from the date, the grand total and the system as they are at
    ''' call time, and switches on installment mode. The caller gets the same instance the invoice
    ''' keeps.
    ''' </summary>
    Public Function DajKlasuZaProdajuNaRate() As NovaProdajaRate
        _UnosProdajeRate = New NovaProdajaRate(_Datum, m_SveUkupno, _Sustav)
        _JeProdajaRate = True

        Return _UnosProdajeRate
    End Function

    ''' <summary>
    ''' Gives the next row number: with rbr values 1, 2 and 5 it returns 6. An absent or empty
    ''' table, or a MAX that cannot be converted (for example when every rbr is null), gives 1.
    ''' </summary>
    Public Function MaxRbrArtikli() As Integer
        Dim lastRbr As Integer = 1
        If Not m_Tablica Is Nothing Then
            If m_Tablica.Rows.Count > 0 Then
                Try
                    lastRbr = CInt(m_Tablica.Compute("MAX(rbr)", String.Empty)) + 1
                Catch ex As Exception

                End Try
            End If
        End If
        Return lastRbr
    End Function

    Public Property NacinPlacanja() As Integer
        Get
            Return _NacinPlacanja
        End Get
        Set(ByVal value As Integer)
            _NacinPlacanja = value

        End Set
    End Property

    Public Property RataBroj() As Integer
        Get
            Return _RataBroj
        End Get
        Set(ByVal value As Integer)
            _RataBroj = value

        End Set
    End Property

    Public Property JeProdajaRate() As Boolean
        Get
            Return _JeProdajaRate
        End Get
        Set(ByVal value As Boolean)
            _JeProdajaRate = value

        End Set
    End Property

    ''' <summary>
    ''' Loads one installment: first the header row for _IDProdajaRate and _RataBroj, then the items
    ''' of the linked base record, which are appended to m_Tablica. It returns True only when both
    ''' reads succeed; on error it shows a message box and returns False.
    ''' </summary>
    Private Function UcitajRatu() As Boolean
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()

                Using cm As New SQLiteCommand("SELECT BoolArtikliTekst, DodatniTekstArtikli, ProdajaRate.VrstaDokumenta, Rate.Iznos, IDPartner, Odgoda, RateOsnovni.Sveukupno, RateOsnovni.ID, BrojRata FROM ProdajaRate INNER JOIN  Rate ON ProdajaRate.ID = Rate.IDProdajaRate INNER JOIN RateOsnovni ON ProdajaRate.ID = RateOsnovni.IDProdajaRate WHERE ProdajaRate.ID = @IDProdajaRate AND Rata = @Rata", cn)

                With cm.Parameters
                    .Clear()
                    .AddWithValue("@IDProdajaRate", _IDProdajaRate)
                    .AddWithValue("@Rata", _RataBroj)
                End With

                Dim idRate As Integer
                ' SingleRow reads only the first match, so further rows for the same installment
                ' are ignored.
                Using rdr As SQLiteDataReader = cm.ExecuteReader(CommandBehavior.SingleRow)
                If rdr.Read Then
                    ' A positive numeric flag in column 0 switches on custom item text taken from
                    ' column 1. Otherwise the existing strArtikliNaziv settings stay untouched.
                    If rdr.IsDBNull(0) = False Then
                        If IsNumeric(rdr(0)) Then
                            If CInt(rdr(0)) > 0 Then
                                bArtikliNaziv = True
                                If Not rdr.IsDBNull(1) Then strArtikliNaziv = rdr(1).ToString
                            End If
                        End If
                    End If
                    ' Fields are set directly and not through the properties. Partner and delay
                    ' therefore trigger no discount lookup, no due-date update and no change
                    ' notification.
                    _RataIznos = CDec(rdr(3))
                    m_Partner = CInt(rdr(4))
                    m_Odgoda = CInt(rdr(5))
                    _IznosDokumentaZaRatu = CDec(rdr(6))
                    idRate = CInt(rdr(7))
                    _UkupnoBrojRata = CInt(rdr(8))
                Else
                    ' A missing installment is reported through the same Catch as database errors.
                    Throw New Exception("Učitavanje parametara rate nije uspjelo !!!")

                End If
                rdr.Close()
                End Using

                ' The artikal column selects the source table: 0 for services, 1 for articles, 2
                ' for norms. For norms the unit comes from IDMjera. Items come back ordered by
                ' rbr.
                cm.CommandText = "SELECT IDArtikal, CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END, CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END, CASE artikal WHEN 0 THEN (SELECT Mjera FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Mjera FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDMjera FROM NormativPravi WHERE ID = IDArtikal) END, TBP, PorezPosto, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, Kolicina, rbr, artikal, PorezIznos, DodatniTekst FROM RateOsnovniArtikli WHERE IDRateOsnovni = @IDRateOsnovni ORDER BY rbr"
                cm.Parameters.Clear()
                cm.Parameters.AddWithValue("@IDRateOsnovni", idRate)

                Dim Artikal As DataRow = Nothing
                Dim rBr As Integer = 1
                ' CloseConnection closes cn when this reader closes. The Finally block closes it
                ' again, which does no harm.
                Dim rdr1 As SQLiteDataReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
                Do While rdr1.Read

                    Artikal = m_Tablica.NewRow

                    Artikal("IDArtikal") = rdr1("IDArtikal")
                    Artikal("Sifra") = rdr1(1)
                    Artikal("Naziv") = rdr1(2)
                    Artikal("DodatniTekst") = rdr1("DodatniTekst")
                    Artikal("Mjera") = rdr1(3)

                    Artikal("TBP") = rdr1("TBP")
                    Artikal("PorezStopa") = rdr1("PorezPosto")
                    Artikal("CijenaNabava") = rdr1("CijenaNabava")
                    Artikal("Kolicina") = rdr1("Kolicina")
                    Artikal("NabCijena") = rdr1("NabCijena")

                    Artikal("Rabat") = rdr1("Rabat")
                    Artikal("RabatPosto") = rdr1("RabatPosto")
                    Artikal("Cijena") = rdr1("Cijena")


                    Artikal("PorezIznos") = rdr1("PorezIznos")

                    ' Iznos is recomputed from the stored Cijena and Kolicina, with the same
                    ' rounding rule as Racunaj_RabatPosto.
                    If bOpcijeTvrtka.StriktnoRacunanje Then
                        Artikal("Iznos") = Math.Round(CDec(Artikal("Cijena")) * CDec(Artikal("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        Artikal("Iznos") = CDec(Artikal("Cijena")) * CDec(Artikal("Kolicina"))
                    End If

                    ' Ukupno uses the stored PorezIznos and is not recalculated from PorezStopa.
                    Artikal("Ukupno") = CDec(Artikal("PorezIznos")) + CDec(Artikal("Iznos"))
                    Artikal("rbr") = rdr1("rbr")
                    Artikal("artikal") = rdr1("artikal")

                    If bOpcijeTvrtka.StriktnoRacunanje Then
                        Artikal("RabatIznos") = Math.Round(CDec(Artikal("Rabat")) * CDec(Artikal("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Artikal("NabavaIznos") = Math.Round(CDec(Artikal("NabCijena")) * CDec(Artikal("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        Artikal("RabatIznos") = CDec(Artikal("Rabat")) * CDec(Artikal("Kolicina"))
                        Artikal("NabavaIznos") = CDec(Artikal("NabCijena")) * CDec(Artikal("Kolicina"))
                    End If

                    ' The stored rbr is replaced by a sequence starting at 1 in query order,
                    ' whatever rows m_Tablica already held.
                    Artikal("rbr") = rBr
                    rBr += 1
                    m_Tablica.Rows.Add(Artikal)

                Loop
                rdr1.Close()
                rdr1 = Nothing
                End Using
                Return True

            Catch ex As Exception
                ' The message, in the program's language, reports the error text. The function
                ' then falls through and returns False.
                MsgBox("Greška kod učitavanja rate !!!" & vbNewLine &
                        "Opis greške : " & ex.Message)

            Finally
                cn.Close()
            End Try
        End Using
    End Function
End Class
