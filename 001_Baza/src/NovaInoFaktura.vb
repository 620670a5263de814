' Holds the working state of a new invoice as a bindable object: base-currency and
' foreign-currency totals, numbering, dates, currency and e-invoice extension data, with most
' setters raising PropertyChanged. Choosing a currency looks up its rate and rebuilds the small
' table of currencies offered for article entry. Changing either rate part or the article currency
' re-runs the article-table row-change handler. The constructor assigns a number and, when
' fiscalisation is off, reserves a combined number, year and system key in a shared list so that
' two open invoices cannot take the same key. For an instalment sale it loads the instalment and
' scales every article row so that the document total equals the instalment amount.
Imports System.ComponentModel
Imports System.Data.SQLite

Partial Public Class NovaInoFaktura : Implements IDisposable, INotifyPropertyChanged

    Private m_Tablica As DataTable

    ''' <summary>
    ''' -1 marks no partner chosen yet.
    ''' </summary>
    Private m_Partner As Integer = -1
    Private m_StariPartner As Integer = -1
    Private m_StariSveUkupno As Decimal
    Private m_Broj As Integer
    Private _StariBroj As Integer
    Private _BrojDodatno As String = String.Empty
    Private m_Odgoda As Integer = 0
    Private m_IDFakture As Integer
    Private m_Iznos As Decimal
    Private m_Rabat As Decimal
    Private m_Ukupno As Decimal
    Private m_Porez As Decimal
    Private m_SveUkupno As Decimal
    Private m_IznosValuta As Decimal
    Private m_RabatValuta As Decimal
    Private m_UkupnoValuta As Decimal
    Private m_PorezValuta As Decimal
    Private m_SveUkupnoValuta As Decimal
    Private m_RabatPosto As Decimal
    Private m_RucnoMjenjamRabatPosto As Boolean
    Private m_RucnoMjenjamRabatIznos As Boolean
    Private _Datum As Date
    ''' <summary>
    ''' The constructor holds this True while it sets number, dates and payment terms, and clears it
    ''' before any instalment rows are repriced.
    ''' </summary>
    Private mjenjam As Boolean
    Private Uredi As Integer
    Private m_PonudaID As Integer = -1
    Private _Numeriranje As Integer = 0
    Private _NumerStart As Integer = 1
    Private _Sustav As Integer = 0
    Private _Komentar As String = String.Empty
    Private _DatumValute As DateTime
    Private _DatumOtpreme As DateTime
    Private _MjenjamDatumValute As Boolean
    Private _UnosProdajeRate As NovaProdajaRate
    Private _JeProdajaRate As Boolean
    Private _RataBroj As Integer
    Private _IDProdajaRate As Integer
    Private _RataIznos As Decimal
    Private _UkupnoBrojRata As Integer
    Private _IznosDokumentaZaRatu As Decimal ' ukupan iznos cijelog dokumenta koji se drukcije štampa od ostalih sumarnih 
    Private _PostotakIznosaZaRate As Decimal
    Private _IznosRabataRacunaZaRatu As Decimal
    Private _IDPeriodicnog As Integer
    Public _JePeriodcni As Boolean

    ''' <summary>
    ''' -1 marks no choice. The IDValuta setter skips the rate lookup and the currency-list rebuild
    ''' when given -1.
    ''' </summary>
    Private _NacinPlacanja As Integer = -1
    Private _IDValuta As Integer = -1
    ''' <summary>
    ''' Both rate parts start at 1. Their setters turn a 0 into 1, so a zero rate is never stored.
    ''' </summary>
    Private _Tecaj As Decimal = 1
    Private _TecajJedinica As Decimal = 1
    Private _IspisJezik As Integer = -1
    Private _TablicaZaUnosArtikala As DataTable
    Private _IDValuteZaArtikle As Integer = -1
    Private _NazivKuna As String
    Private _NazivValuta As String
    Private _Model As String = "00"

    Private m_IznosPrvi As Decimal
    Private m_IznosPrviValuta As Decimal
    Private ChengamTablicu As Boolean
    Private m_PopustValuta As Decimal
    Private _TablicaDatoteke As DataTable
    Private _JE_FISKALIZIRAN As Boolean

    Private m_TablicaPorezi As DataTable

    Private _PozivNaBroj As String = String.Empty
    Private _Izradio As String = String.Empty

    Private _ValutaJeManjaOdOsnovne As Boolean

    Private _IDOperater As Integer = -1

    Private bArtikliNaziv As Boolean
    Private strArtikliNaziv As String = String.Empty

    Private _StariDatum As Date
    Private _StariSustav As Integer

    Private m_Broj_stari As Integer

    Private _RUC As Decimal
    Private _Popust As Decimal
    Private _PopustPosto As Decimal

    Private mjenjamInterno As Boolean

    Private _StariPartner As Integer = -1
    Private _PartnerRabat As Decimal

    Private _StariRabat As Decimal

#Region "ERAČUN dodatno"
    Private _ERacunDodatno As New ERacunEkstenzijaModel
    Public Property ERacunDodatno As ERacunEkstenzijaModel
        Get
            Return _ERacunDodatno
        End Get
        Set(value As ERacunEkstenzijaModel)
            _ERacunDodatno = value
        End Set
    End Property
    ''' <summary>
    ''' An explicit type wins. Otherwise _Sustav 0 maps to type 1 and any other system value maps to
    ''' 2, so the same document ID is stored under a different type per system.
    ''' </summary>
    Private Function DajVrstuDokumentaERacun(Optional ByVal vrstaDokumenta As Integer? = Nothing) As Integer
        If vrstaDokumenta Is Nothing Then
            If _Sustav = 0 Then
                Return 1
            Else
                Return 2
            End If
        Else
            Return vrstaDokumenta.Value
        End If
    End Function
    ''' <summary>
    ''' A Nothing model is replaced with an empty one before saving, so the helper always receives
    ''' an instance.
    ''' </summary>
    Public Sub SpremiERacunDodatno(ByVal dbKomanda As SQLiteCommand, ByVal idDokument As Integer, Optional ByVal vrstaDokumenta As Integer? = Nothing)
        If _ERacunDodatno Is Nothing Then _ERacunDodatno = New ERacunEkstenzijaModel
        ERacunDodatnoHelper.SpremiERacunDodatno(dbKomanda, _ERacunDodatno, idDokument, DajVrstuDokumentaERacun(vrstaDokumenta))
    End Sub
    ''' <summary>
    ''' Whatever the helper returns replaces the current model. A later save turns a Nothing result
    ''' into an empty model.
    ''' </summary>
    Public Sub UcitajERacunDodatno(ByVal dbKomanda As SQLiteCommand, ByVal idDokument As Integer, Optional ByVal vrstaDokumenta As Integer? = Nothing)
        _ERacunDodatno = ERacunDodatnoHelper.UcitajERacunDodatno(dbKomanda, idDokument, DajVrstuDokumentaERacun(vrstaDokumenta))
    End Sub
#End Region

    Public Property JE_FISKALIZIRAN As Boolean
        Get
            Return _JE_FISKALIZIRAN
        End Get
        Set(value As Boolean)
            _JE_FISKALIZIRAN = value
            NotifyPropertyChanged("JE_FISKALIZIRAN")
        End Set
    End Property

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

    Public Property NazivValuta As String
        Get
            Return _NazivValuta
        End Get
        Set(value As String)
            _NazivValuta = value
            NotifyPropertyChanged("NazivValuta")
        End Set
    End Property

    Public Property NazivKuna As String
        Get
            Return _NazivKuna
        End Get
        Set(value As String)
            _NazivKuna = value
            NotifyPropertyChanged("NazivKuna")
        End Set
    End Property

    ''' <summary>
    ''' The setter raises no PropertyChanged for IDValuta itself. Only the rate properties it
    ''' assigns, and NazivValuta, notify.
    ''' </summary>
    Public Property IDValuta As Integer
        Get
            Return _IDValuta
        End Get
        Set(value As Integer)
            _IDValuta = value
            If _IDValuta <> -1 Then
                ' The rate is looked up for the invoice date held at this moment. Setting the
                ' currency before the date means the rate belongs to the earlier date.
                kGlavna.TraziTecaj(_IDValuta, _Datum, Tecaj, TecajJedinica)

                _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_IDValuta)

                RedoviValuteZaArtikle()
            End If
        End Set
    End Property

    Public Property ValutaJeManjaOdOsnovne As Boolean
        Get
            Return _ValutaJeManjaOdOsnovne
        End Get
        Set(value As Boolean)
            _ValutaJeManjaOdOsnovne = value
        End Set
    End Property

    Public Property IDValuteZaArtikle As Integer
        Get
            Return _IDValuteZaArtikle
        End Get
        Set(value As Integer)
            ' The notification fires first. The article currency is then applied, and the totals
            ' handler runs with no sender or event args, the same entry point a row edit uses.
            _IDValuteZaArtikle = value
            NotifyPropertyChanged("IDValuteZaArtikle")
            PostelajIDValuteZaArtikle()
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Set
    End Property

    Public Property TablicaZaUnosArtikala As DataTable
        Get
            Return _TablicaZaUnosArtikala
        End Get
        Set(value As DataTable)

        End Set
    End Property

    Public Property TecajJedinica As Decimal
        Get
            Return _TecajJedinica
        End Get
        Set(value As Decimal)
            ' Guards against a zero unit. A value of 0 is stored as 1, and the row handler then
            ' recalculates with it.
            If value = 0 Then value = 1
            _TecajJedinica = value
            NotifyPropertyChanged("TecajJedinica")
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Set
    End Property

    Public Property Tecaj As Decimal
        Get
            Return _Tecaj
        End Get
        Set(value As Decimal)
            If value = 0 Then value = 1
            _Tecaj = value
            NotifyPropertyChanged("Tecaj")
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Set
    End Property

    Public Property IspisJezik As Integer
        Get
            Return _IspisJezik
        End Get
        Set(value As Integer)
            _IspisJezik = value
        End Set
    End Property

    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            _IDOperater = value
            NotifyPropertyChanged("IDOperater")
        End Set
    End Property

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

    Public Property PopustValuta As Decimal
        Get
            Return m_PopustValuta
        End Get
        Set(value As Decimal)
            m_PopustValuta = value
            NotifyPropertyChanged("PopustValuta")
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
    ''' Leaves the article-currency table holding any rows for the base currency plus exactly one
    ''' row for _IDValuta. For example, with base ID 1, rows 1, 3 and 5, and _IDValuta 5, row 3 is
    ''' removed and row 5 is kept without a duplicate. With _IDValuta equal to the base ID, every
    ''' non-base row goes. The return value is never assigned.
    ''' </summary>
    Private Function RedoviValuteZaArtikle() As Byte
        Try
            Dim idOsnovneValute As Integer = kGlavna.IDOsnovneValute
            ' Select returns a snapshot array, so removing rows inside the loop does not disturb
            ' the iteration.
            Dim osnovna As DataRow() = _TablicaZaUnosArtikala.Select("ID <> " & idOsnovneValute.ToString)
            If osnovna.Length > 0 Then
                For i As Integer = 0 To osnovna.Length - 1 Step +1
                    Dim test As Integer = CInt(osnovna(i).Item("ID"))
                    If test <> _IDValuta Then
                        _TablicaZaUnosArtikala.Rows.Remove(osnovna(i))
                    End If
                Next
            End If
            ' dr(0) assumes the currency exists in kGlavna.TablicaValute. If it does not, the
            ' exception is swallowed after the removals above have already happened, and no row is
            ' added.
            Dim dr = kGlavna.TablicaValute.Select("ID = " + _IDValuta.ToString)
            Dim strNazivValute As String = dr(0)("Naziv").ToString
            NazivValuta = dr(0)("Oznaka").ToString

            osnovna = _TablicaZaUnosArtikala.Select("ID = " & _IDValuta.ToString)
            If osnovna.Length = 0 Then
                ' The new row carries only ID and name, in the table's first two column positions.
                _TablicaZaUnosArtikala.Rows.Add(New Object() {IDValuta, strNazivValute})
            End If

        Catch ex As Exception

        End Try

    End Function

    Public ReadOnly Property IDFakture As Integer
        Get
            Return m_IDFakture
        End Get
    End Property


    ''' <summary>
    ''' The steps run in a fixed order. The tables and numbering options must exist before NoviBroj,
    ''' and the number must exist before the reservation key is built. The instalment is loaded only
    ''' after numbering, and the due date is computed last from the final date and payment delay.
    ''' </summary>
    Public Sub New(ByVal prodajaRate As Boolean, ByVal id_prodaja_rate As Integer, ByVal rata_broj As Integer)
        mjenjam = True

        _JeProdajaRate = prodajaRate
        _IDProdajaRate = id_prodaja_rate
        _RataBroj = rata_broj

        InicijalizirajTablice()
        _Numeriranje = bOpcijeTvrtka.NumeriranjeRacuna
        _NumerStart = bOpcijeTvrtka.NumeriranjeStart

        _Datum = Date.Now
        _DatumOtpreme = _Datum
        _StariDatum = _Datum
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja
        NoviBroj()
        ' The reservation runs only when fiscalisation is off and no fiscal business unit is set
        ' up.
        If kGlavna.Fiskalizacija = False Then
            If kFiskalizacija Is Nothing OrElse kFiskalizacija.JePoslovnaJedinicaPostavljena = False Then
                ' The key is the number, year and system written one after another. Number 12 in
                ' system 0 gives "12", the year digits, then "0".
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                ' Each clash with a key held by another open invoice advances the number through
                ' the Broj property. Numbers that BrojPostoji reports are skipped, and the key is
                ' rebuilt until it is free.
                While kGlavna.IntegeriFakture.Contains(_MojID)
                    Broj += 1
                    While BrojPostoji()
                        Broj += 1
                    End While
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                ' Adding the key reserves it in the shared list, so the next invoice constructed
                ' will step past this number.
                kGlavna.IntegeriFakture.Add(_MojID)
            End If
        End If
        mjenjam = False
        If _JeProdajaRate Then
            ' A failed load stops construction, so no instalment invoice exists without its
            ' instalment data.
            If Not UcitajRatu() Then Throw New Exception("Greška kod učitavanja rate !!!")
            PostelajArtikleZaProdajuNaRate()
        End If
        _DatumValute = _Datum.AddDays(m_Odgoda) ' odgoda placanja
    End Sub

    Private disposedValue As Boolean = False

    Private _IndexiDostavnice() As Integer
    Private _SustavDostavnica As Integer = -1
    Private _JeDostavnica As Boolean

    Private _MojID As String = String.Empty


    Private Function PostelajArtikleZaProdajuNaRate() As Byte
        ' This is the percentage of the whole document that the instalment represents. An
        ' instalment of 250 on a document of 1000 gives 25, so each price becomes price / 100 *
        ' 25. Decimal.Divide throws DivideByZeroException when _IznosDokumentaZaRatu is zero. The
        ' constructor calls this method only for instalment sales.
        Dim dMultiply As Decimal = Decimal.Divide(_RataIznos, Decimal.Divide(_IznosDokumentaZaRatu, 100D))

        Dim dr As DataRow = Nothing
        ' Rows are changed in place. Each assignment to a row column can raise the table's row
        ' events while the loop runs.
        For i As Integer = 0 To m_Tablica.Rows.Count - 1 Step +1
            dr = m_Tablica.Rows(i)

            ' The naming template is appended to every row name. With " rata <RATA>/<RATA_UKUPNO>"
            ' for instalment 2 of 6, each name gains " rata 2/6". Replacing <RATA> first is safe
            ' because <RATA_UKUPNO> does not contain that exact token.
            If bArtikliNaziv And strArtikliNaziv.Length > 0 Then
                Dim analiziraniTekst As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString)
                dr("Naziv") = dr("Naziv").ToString + analiziraniTekst
            End If
            ' The gross price is scaled first, because the discount below is taken from the scaled
            ' value.
            dr("NabCijena") = CDec(dr("NabCijena")) / 100D * dMultiply

            ' The strict path rounds each price and amount to the configured decimals. The else
            ' path repeats the same steps unrounded.
            If bOpcijeTvrtka.StriktnoRacunanje Then
                ' Example with NabCijena 100, RabatPosto 10 and a share of 25: NabCijena becomes
                ' 25, Rabat becomes 2.50, a Cijena of 90 becomes 22.50, and the rebuilt NabCijena
                ' is 25. Rows with no percent keep their existing Rabat.
                If CDec(dr("RabatPosto")) > 0 Then dr("Rabat") = Math.Round((CDec(dr("NabCijena")) / 100D * CDec(dr("RabatPosto"))), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                dr("Cijena") = Math.Round(CDec(dr("Cijena")) / 100D * dMultiply, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                ' Rebuilding gross as net plus discount keeps the invariant NabCijena = Cijena +
                ' Rabat after rounding. The percent is then recomputed from the rounded values.
                dr("NabCijena") = CDec(dr("Cijena")) + CDec(dr("Rabat"))
                If CDec(dr("RabatPosto")) > 0 Then dr("RabatPosto") = CDec(dr("Rabat")) / (CDec(dr("NabCijena")) / 100D)
                ' PorezStopa is a percent. For a net price of 22.50 and quantity 2, this gives
                ' 0.45, so at 25 the tax is 11.25 and Ukupno is 56.25.
                Dim iznos As Decimal = Math.Round(CDec(dr("Cijena")) * CDec(dr("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) / 100D
                dr("PorezIznos") = iznos * CDec(dr("PorezStopa"))
                dr("RabatIznos") = Math.Round(CDec(dr("Rabat")) * CDec(dr("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                dr("NabavaIznos") = Math.Round(CDec(dr("NabCijena")) * CDec(dr("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                dr("Iznos") = Math.Round(CDec(dr("Cijena")) * CDec(dr("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                dr("Ukupno") = CDec(dr("Iznos")) + CDec(dr("PorezIznos"))

                If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _RataIznos Then ' razliku donosimo u zadnjem artiklu
                    ' The gap is m_SveUkupno as it stands when the last row is reached. It is
                    ' added to that row's gross line total, and net and tax are then split back
                    ' out.
                    Dim novi_ukupno As Decimal = CDec(dr("Ukupno")) + (_RataIznos - m_SveUkupno)
                    ' This is the tax share of a gross amount. At 25 it is 25 * 100 / 125 / 100 =
                    ' 0.2, so a gross of 125 splits into tax 25 and net 100.
                    Dim clanPoreza As Decimal = ((CDec(dr("PorezStopa")) * 100D) / (CDec(dr("PorezStopa")) + 100D)) / 100D
                    dr("PorezIznos") = novi_ukupno * clanPoreza
                    dr("Iznos") = Math.Round(novi_ukupno - CDec(dr("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    ' The unit price is derived from the adjusted net, so a last row with Kolicina
                    ' 0 throws here. The discount percent below is recomputed without the > 0
                    ' check the other rows use.
                    dr("Cijena") = Math.Round((CDec(dr("Iznos")) / CDec(dr("Kolicina"))), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    dr("NabCijena") = CDec(dr("Cijena")) + CDec(dr("Rabat"))
                    dr("RabatPosto") = CDec(dr("Rabat")) / (CDec(dr("NabCijena")) / 100D)
                    dr("RabatIznos") = Math.Round(CDec(dr("Rabat")) * CDec(dr("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    dr("NabavaIznos") = Math.Round(CDec(dr("NabCijena")) * CDec(dr("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    dr("Ukupno") = novi_ukupno

                End If

            Else
                ' Same order as the strict path, with no rounding, so fractional prices such as
                ' 22.4999 are kept as they are.
                If CDec(dr("RabatPosto")) > 0 Then dr("Rabat") = (CDec(dr("NabCijena")) / 100D * CDec(dr("RabatPosto")))
                dr("Cijena") = CDec(dr("Cijena")) / 100D * dMultiply

                dr("NabCijena") = CDec(dr("Cijena")) + CDec(dr("Rabat"))
                If CDec(dr("RabatPosto")) > 0 Then dr("RabatPosto") = CDec(dr("Rabat")) / (CDec(dr("NabCijena")) / 100D)
                Dim iznos As Decimal = ((CDec(dr("Cijena")) * CDec(dr("Kolicina"))) / 100D)
                dr("PorezIznos") = iznos * CDec(dr("PorezStopa"))
                dr("RabatIznos") = CDec(dr("Rabat")) * CDec(dr("Kolicina"))
                dr("NabavaIznos") = CDec(dr("NabCijena")) * CDec(dr("Kolicina"))
                dr("Iznos") = CDec(dr("Cijena")) * CDec(dr("Kolicina"))
                dr("Ukupno") = CDec(dr("Iznos")) + CDec(dr("PorezIznos"))

                If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _RataIznos Then ' razliku donosimo u zadnjem artiklu
                    Dim novi_ukupno As Decimal = CDec(dr("Ukupno")) + (_RataIznos - m_SveUkupno)
                    Dim clanPoreza As Decimal = ((CDec(dr("PorezStopa")) * 100D) / (CDec(dr("PorezStopa")) + 100D)) / 100D
                    dr("PorezIznos") = novi_ukupno * clanPoreza
                    dr("Iznos") = novi_ukupno - CDec(dr("PorezIznos"))
                    dr("Cijena") = CDec(dr("Iznos")) / CDec(dr("Kolicina"))
                    dr("NabCijena") = CDec(dr("Cijena")) + CDec(dr("Rabat"))
                    dr("RabatPosto") = CDec(dr("Rabat")) / (CDec(dr("NabCijena")) / 100D)
                    dr("RabatIznos") = CDec(dr("Rabat")) * CDec(dr("Kolicina"))
                    dr("NabavaIznos") = CDec(dr("NabCijena")) * CDec(dr("Kolicina"))

                    dr("Ukupno") = novi_ukupno
                End If

            End If
        Next
        ' Marks every repriced row as unchanged, so the scaled prices become the rows' current
        ' state rather than pending edits.
        m_Tablica.AcceptChanges()


        ' m_SveUkupno is not assigned in this method, so the check depends on the total being kept
        ' current while rows change. Any remaining difference makes the constructor fail.
        If m_SveUkupno <> _RataIznos Then
            Throw New Exception("Promijene potrebne za prodaju na rate nisu uspjele !!!")
        End If

    End Function


End Class
