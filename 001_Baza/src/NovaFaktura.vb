Imports System.ComponentModel
Imports System.Data.SQLite


Partial Public Class NovaFaktura
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Created eagerly, so ERacunDodatno holds an object until a caller assigns Nothing.
    ''' SpremiERacunDodatno guards against that case.
    ''' </summary>
    Private _ERacunDodatno As ERacunEkstenzijaModel = New ERacunEkstenzijaModel()
    Public Property ERacunDodatno() As ERacunEkstenzijaModel
        Get
            Return _ERacunDodatno
        End Get
        Set(ByVal value As ERacunEkstenzijaModel)
            _ERacunDodatno = value
        End Set
    End Property

    ''' <summary>
    ''' An explicit vrstaDokumenta always wins. Otherwise sustav 0 maps to 1 and any other sustav
    ''' maps to 2. Example: sustav 3 with no type gives 2, and sustav 3 with type 5 gives 5.
    ''' </summary>
    Private Function DajVrstuDokumentaERacun(ByVal sustav As Integer, Optional ByVal vrstaDokumenta As Integer? = Nothing) As Integer

        If vrstaDokumenta IsNot Nothing Then
            Return vrstaDokumenta.Value
        End If

        Return If(sustav = 0, 1, 2)

    End Function

    ''' <summary>
    ''' Replaces a Nothing model with an empty one before saving, so the helper always receives an
    ''' object, even if it only holds defaults. The type passed on comes from
    ''' DajVrstuDokumentaERacun.
    ''' </summary>
    Public Sub SpremiERacunDodatno(dbKomanda As SQLiteCommand, idDokument As Integer, sustav As Integer, Optional ByVal vrstaDokumenta As Integer? = Nothing)
        If Me.ERacunDodatno Is Nothing Then Me.ERacunDodatno = New ERacunEkstenzijaModel()
        ERacunDodatnoHelper.SpremiERacunDodatno(dbKomanda, Me.ERacunDodatno, idDokument, DajVrstuDokumentaERacun(sustav, vrstaDokumenta))
    End Sub
    ''' <summary>
    ''' Saves against whatever m_IDFakture and _Sustav hold at the moment of the call. Calling it
    ''' before the document ID is assigned passes the Integer default of 0.
    ''' </summary>
    Private Sub SpremiERacunDodatno(dbKomanda As SQLiteCommand)
        Me.SpremiERacunDodatno(dbKomanda, Me.m_IDFakture, Me._Sustav)
    End Sub

    ''' <summary>
    ''' Replaces the whole ERacunDodatno object with the helper's result. Unlike the save path, the
    ''' type is derived from this document's _Sustav rather than from a sustav argument.
    ''' </summary>
    Public Sub UcitajERacunDodatno(dbKomanda As SQLiteCommand, idDokument As Integer, Optional ByVal vrstaDokumenta As Integer? = Nothing)
        Me.ERacunDodatno = ERacunDodatnoHelper.UcitajERacunDodatno(dbKomanda, idDokument, DajVrstuDokumentaERacun(Me._Sustav, vrstaDokumenta))
    End Sub
    ''' <summary>
    ''' Passes Nothing for the type, so DajVrstuDokumentaERacun falls back to the mapping based on
    ''' _Sustav.
    ''' </summary>
    Private Sub UcitajERacunDodatno(dbKomanda As SQLiteCommand, idDokument As Integer)
        UcitajERacunDodatno(dbKomanda, idDokument, Nothing)
    End Sub

#Region "VARIJABLE"
    Private m_Tablica As DataTable
    Private m_TablicaPorezi As New DataTable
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
    Private m_RabatPosto As Decimal
    Private m_RucnoMjenjamRabatPosto As Boolean
    Private m_RucnoMjenjamRabatIznos As Boolean
    Private _Datum As Date
    ''' <summary>
    ''' Set True in the constructor while the number is being chosen, and cleared before any
    ''' instalment work begins.
    ''' </summary>
    Dim mjenjam As Boolean

    Dim Uredi As Integer

    Private m_PonudaID As Integer = -1


    ''' <summary>
    ''' _Numeriranje and _NumerStart are copied from bOpcijeTvrtka when the object is constructed.
    ''' </summary>
    Private _Numeriranje As Integer = 0
    Private _NumerStart As Integer = 1
    Private _Sustav As Integer = 0
    Private _Komentar As String = String.Empty

    Dim _DatumValute As Date
    Dim _DatumOtpreme As Date

    Private _MjenjamDatumValute As Boolean

    Dim _UnosProdajeRate As NovaProdajaRate

    Private _JeProdajaRate As Boolean
    Private _RataBroj As Integer
    Private _IDProdajaRate As Integer
    Private _RataIznos As Decimal
    Private _UkupnoBrojRata As Integer
    Private _IznosDokumentaZaRatu As Decimal
    Private _PostotakIznosaZaRate As Decimal
    Private _IznosRabataRacunaZaRatu As Decimal
    Private _IDPeriodicnog As Integer
    Public _JePeriodcni As Boolean
    Private _NacinPlacanja As Integer = -1

    Private _TablicaAvansi As DataTable

    Private _StrBrojPonude As String = String.Empty

    Private _JE_FISKALIZIRAN As Boolean

    Private _IDOperater As Integer = -1


    Private m_IznosPrvi As Decimal
    Private _TablicaDatoteke As DataTable
    Private _Model As String = "00"
    Private _PozivNaBroj As String = String.Empty

    Private _Izradio As String = String.Empty
    Dim bArtikliNaziv As Boolean
    Dim strArtikliNaziv As String = String.Empty

    Dim _JeStorniran_Avans As Boolean

    ''' <summary>
    ''' _StariDatum and _StariSustav snapshot the date and sustav as they were at construction, next
    ''' to the live _Datum and _Sustav.
    ''' </summary>
    Private _StariDatum As DateTime
    Private _StariSustav As Integer

    Private m_Broj_stari As Integer
    Dim _RUC As Decimal
    Dim mjenjamInterno As Boolean

    Private _Popust, _PopustPosto As Decimal

    Dim _StariPartner As Integer = -1
    Private _PartnerRabat As Decimal
    Private _StariRabat As Decimal
    Dim ChengamTablicu As Boolean

    Private disposedValue As Boolean = False
    Private _IndexiDostavnice As Integer()
    Private _SustavDostavnica As Integer = -1
    Private _JeDostavnica As Boolean
    Private _IndexiServisnePrimke As Integer() = Nothing
    Private IndexiRadniNalogProizvodnja As Integer() = Nothing
    ''' <summary>
    ''' Key formed by concatenating m_Broj, the year of _Datum and _Sustav without separators. It is
    ''' registered in kGlavna.IntegeriFakture so that other documents built in the same run skip it.
    ''' </summary>
    Private _MojID As String = String.Empty



#End Region

    Public Property StrBrojPonude As String
        Get
            Return _StrBrojPonude
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property JE_FISKALIZIRAN As Boolean
        Get
            Return _JE_FISKALIZIRAN
        End Get
        Set(value As Boolean)
            _JE_FISKALIZIRAN = value
            NotifyPropertyChanged("JE_FISKALIZIRAN")
        End Set
    End Property

    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            _IDOperater = value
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

    Public Property UkupnoBrojRata As Integer
        Get
            Return _UkupnoBrojRata
        End Get
        Set(value As Integer)
            _UkupnoBrojRata = value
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

    Public ReadOnly Property IDFakture As Integer
        Get
            Return m_IDFakture
        End Get
    End Property

    ''' <summary>
    ''' Order matters here. Tables are initialised before numbering, NoviBroj runs before _MojID
    ''' reads m_Broj, and the payment terms are read before _DatumValute is derived at the end.
    ''' jos_nesto is not read here.
    ''' </summary>
    Public Sub New(prodajaRate As Boolean, id_prodaja_rate As Integer, rata_broj As Integer, mSustav As Integer, jos_nesto As Integer)

        mjenjam = True


        _JeProdajaRate = prodajaRate
        _IDProdajaRate = id_prodaja_rate
        _RataBroj = rata_broj

        InicijalizirajTablice()
        _Sustav = mSustav
        _StariSustav = _Sustav

        ' Company numbering options are captured once per document, not re-read later.
        _Numeriranje = bOpcijeTvrtka.NumeriranjeRacuna
        _NumerStart = bOpcijeTvrtka.NumeriranjeStart

        _Datum = Now
        _DatumOtpreme = _Datum
        _StariDatum = _Datum
        ' m_Odgoda feeds _DatumValute at the end of the constructor, so a later change to
        ' bOpcijeTvrtka does not move this document's due date.
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja
        NoviBroj()
        ' A reservation key is built only when fiscalisation is off and there is no fiscal object
        ' with a business unit set. Otherwise no key is reserved.
        If kGlavna.Fiskalizacija = False Then
            If kFiskalizacija Is Nothing OrElse kFiskalizacija.JePoslovnaJedinicaPostavljena = False Then
                _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                ' While the key is already reserved, the number is bumped and any number
                ' BrojPostoji reports as taken is skipped. The key is rebuilt from m_Broj, so the
                ' loop only ends if incrementing Broj changes m_Broj.
                Do Until kGlavna.IntegeriFakture.Contains(_MojID) = False
                    Broj += 1
                    Do Until BrojPostoji() = False
                        Broj += 1
                    Loop
                    _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                Loop
                ' Added only after a free key is found, so the list never gets a duplicate from
                ' this constructor.
                kGlavna.IntegeriFakture.Add(_MojID)
            End If
        End If


        mjenjam = False

        ' UcitajRatu runs before the price scaling. The scaling reads _RataIznos,
        ' _IznosDokumentaZaRatu and _UkupnoBrojRata. Both run only for an instalment sale.
        If _JeProdajaRate Then
            ' A failed instalment load aborts construction with an exception, so no half-built
            ' instalment document is returned.
            If Not UcitajRatu() Then Throw New Exception("Greška kod učitavanja rate !!!")
            PostelajArtikleZaProdajuNaRate()
        End If

        ' The due date is the document date plus m_Odgoda days. For example, an m_Odgoda of 15
        ' puts it 15 days after _Datum.
        _DatumValute = _Datum.AddDays(m_Odgoda)
    End Sub
#Region "BINDING"
    Public Property StringArtikliNaziv As String
        Get
            Return strArtikliNaziv
        End Get
        Set(value As String)
            strArtikliNaziv = value
        End Set
    End Property
    Public Property ArtikliNaziv As Boolean
        Get
            Return bArtikliNaziv
        End Get
        Set(value As Boolean)
            bArtikliNaziv = value
        End Set
    End Property

    Public Property JeStorniran_Avans As Boolean
        Get
            Return _JeStorniran_Avans
        End Get
        Set(value As Boolean)
            _JeStorniran_Avans = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Rescales every row of m_Tablica so the document represents one instalment instead of the
    ''' whole sale. The last row absorbs any remaining difference from _RataIznos. The method throws
    ''' if m_SveUkupno still differs from _RataIznos afterwards.
    ''' </summary>
    Private Function PostelajArtikleZaProdajuNaRate() As Byte

        ' The instalment as a percentage of the full document amount. For example, a _RataIznos of
        ' 250 against an _IznosDokumentaZaRatu of 1000 gives 250 / 10 = 25.
        Dim rata_iznos_posto As Decimal = _RataIznos / (_IznosDokumentaZaRatu / 100)
        Dim rn As DataRow = Nothing
        For i As Integer = 0 To m_Tablica.Rows.Count - 1

            rn = m_Tablica.Rows(i)

            ' The suffix gets the instalment number and the total count substituted in. For
            ' example, " rata <RATA>/<RATA_UKUPNO>" for instalment 2 of 4 becomes " rata 2/4".
            ' "<RATA>" cannot match inside "<RATA_UKUPNO>" because of the closing bracket.
            If bArtikliNaziv = True And strArtikliNaziv.Length > 0 Then
                Dim strArtikli_Naziv As String = strArtikliNaziv.Replace("<RATA>", _RataBroj.ToString).Replace("<RATA_UKUPNO>", _UkupnoBrojRata.ToString)
                rn.Item("Naziv") = rn.Item("Naziv").ToString & strArtikli_Naziv
            End If

            ' NabCijena is scaled first in both branches, because Rabat is derived from the scaled
            ' value. Rows with a RabatPosto of 0 keep their stored Rabat.
            rn.Item("NabCijena") = (CDec(rn.Item("NabCijena")) / 100) * rata_iznos_posto

            ' With StriktnoRacunanje, every intermediate amount is rounded to
            ' FakturaCijenaDecimala using the ZaokruzivanjeDecimala mode. The other branch does
            ' the same steps without rounding.
            If bOpcijeTvrtka.StriktnoRacunanje Then

#Region "Novi Obračun Računa"
                If CDec(rn.Item("RabatPosto")) > 0 Then
                    rn.Item("Rabat") = Math.Round((CDec(rn.Item("NabCijena")) / 100) * CDec(rn.Item("RabatPosto")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                End If

                ' For example, a Cijena of 100 at 25 percent becomes 25.
                rn.Item("Cijena") = Math.Round((CDec(rn.Item("Cijena")) / 100) * rata_iznos_posto, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                ' The gross price is rebuilt as net price plus discount, and the discount percent
                ' is recomputed from that. For example, Cijena 25 and Rabat 3 give NabCijena 28
                ' and RabatPosto 3 / 0.28 ≈ 10.71.
                rn.Item("NabCijena") = CDec(rn.Item("Cijena")) + CDec(rn.Item("Rabat"))
                If CDec(rn.Item("RabatPosto")) > 0 Then
                    rn.Item("RabatPosto") = CDec(rn.Item("Rabat")) / (CDec(rn.Item("NabCijena")) / 100)
                End If
                ' Line totals are per-unit values multiplied by Kolicina, so they follow the
                ' scaled unit prices.
                rn.Item("RabatIznos") = Math.Round(CDec(rn.Item("Rabat")) * CDec(rn.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                rn.Item("NabavaIznos") = Math.Round(CDec(rn.Item("NabCijena")) * CDec(rn.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                rn.Item("Iznos") = Math.Round(CDec(rn.Item("Cijena")) * CDec(rn.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                ' Popust is a percentage of the line Iznos. It is zeroed when there is no percent,
                ' so a stale value cannot carry over.
                If CDec(rn.Item("PopustPosto")) > 0 Then
                    rn.Item("Popust") = Math.Round((CDec(rn.Item("Iznos")) / 100) * CDec(rn.Item("PopustPosto")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Else
                    rn.Item("Popust") = 0
                End If
                rn.Item("IznosMinusPopust") = Math.Round(CDec(rn.Item("Iznos")) - CDec(rn.Item("Popust")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                ' Tax is the net amount divided by 100 times PorezStopa. For example, a net of 25
                ' at a PorezStopa of 25 gives 6.25, making Ukupno 31.25.
                Dim p As Decimal = Math.Round(CDec(rn.Item("IznosMinusPopust")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala) / 100
                rn.Item("PorezIznos") = p * CDec(rn.Item("PorezStopa"))
                rn.Item("Ukupno") = Math.Round(CDec(rn.Item("IznosMinusPopust")) + CDec(rn.Item("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                ' Only the last row is corrected, by the gap between m_SveUkupno and _RataIznos.
                ' m_SveUkupno is read here, not recalculated in this loop.
                If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _RataIznos Then
                    ' For example, a row Ukupno of 31.25 with a _RataIznos of 250 and an
                    ' m_SveUkupno of 249.99 gives an n_Ukupno of 31.26.
                    Dim n_Ukupno As Decimal = Math.Round(CDec(rn.Item("Ukupno")) + (_RataIznos - m_SveUkupno), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    ' The tax share of a gross amount. A PorezStopa of 25 gives (2500 / 125) / 100
                    ' = 0.2, so 31.26 splits into 6.25 tax (rounded) and 25.01 net.
                    Dim p_posto As Decimal = ((CDec(rn.Item("PorezStopa")) * 100) / (CDec(rn.Item("PorezStopa")) + 100)) / 100
                    rn.Item("PorezIznos") = Math.Round(n_Ukupno * p_posto, bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    rn.Item("IznosMinusPopust") = Math.Round(n_Ukupno - CDec(rn.Item("PorezIznos")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    ' This works backwards from the net amount to Iznos and the unit price. A
                    ' Kolicina of zero on the last row makes this division throw.
                    rn.Item("Iznos") = Math.Round(CDec(rn.Item("IznosMinusPopust")) + CDec(rn.Item("Popust")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    rn.Item("Cijena") = Math.Round(CDec(rn.Item("Iznos")) / CDec(rn.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    rn.Item("NabCijena") = CDec(rn.Item("Cijena")) + CDec(rn.Item("Rabat"))
                    rn.Item("RabatPosto") = CDec(rn.Item("Rabat")) / (CDec(rn.Item("NabCijena")) / 100)

                    rn.Item("RabatIznos") = Math.Round(CDec(rn.Item("Rabat")) * CDec(rn.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)


                    rn.Item("NabavaIznos") = Math.Round(CDec(rn.Item("NabCijena")) * CDec(rn.Item("Kolicina")), bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    ' Ukupno is set to the target itself rather than net plus tax, so the row hits
                    ' n_Ukupno even when the rounded parts differ by a cent.
                    rn.Item("Ukupno") = n_Ukupno


                End If
#End Region

            Else
#Region "Staro Obračunavanje Računa"

                ' The same sequence as the strict branch, with no rounding, so amounts keep full
                ' decimal precision.
                If CDec(rn.Item("RabatPosto")) > 0 Then
                    rn.Item("Rabat") = (CDec(rn.Item("NabCijena")) / 100) * CDec(rn.Item("RabatPosto"))

                End If

                rn.Item("Cijena") = (CDec(rn.Item("Cijena")) / 100) * rata_iznos_posto

                rn.Item("NabCijena") = CDec(rn.Item("Cijena")) + CDec(rn.Item("Rabat"))
                If CDec(rn.Item("RabatPosto")) > 0 Then
                    rn.Item("RabatPosto") = CDec(rn.Item("Rabat")) / (CDec(rn.Item("NabCijena")) / 100)

                End If
                rn.Item("RabatIznos") = CDec(rn.Item("Rabat")) * CDec(rn.Item("Kolicina"))
                rn.Item("NabavaIznos") = CDec(rn.Item("NabCijena")) * CDec(rn.Item("Kolicina"))

                rn.Item("Iznos") = CDec(rn.Item("Cijena")) * CDec(rn.Item("Kolicina"))
                If CDec(rn.Item("PopustPosto")) > 0 Then
                    rn.Item("Popust") = (CDec(rn.Item("Iznos")) / 100) * CDec(rn.Item("PopustPosto"))
                Else
                    rn.Item("Popust") = 0
                End If

                rn.Item("IznosMinusPopust") = CDec(rn.Item("Iznos")) - CDec(rn.Item("Popust"))


                Dim p As Decimal = CDec(rn.Item("IznosMinusPopust")) / 100

                rn.Item("PorezIznos") = p * CDec(rn.Item("PorezStopa"))


                rn.Item("Ukupno") = CDec(rn.Item("IznosMinusPopust")) + CDec(rn.Item("PorezIznos"))

                If i = m_Tablica.Rows.Count - 1 AndAlso m_SveUkupno <> _RataIznos Then
                    ' The same last-row correction as the strict branch, using unrounded values.
                    Dim n_Ukupno As Decimal = CDec(rn.Item("Ukupno")) + (_RataIznos - m_SveUkupno)

                    Dim p_posto As Decimal = ((CDec(rn.Item("PorezStopa")) * 100) / (CDec(rn.Item("PorezStopa")) + 100)) / 100
                    rn.Item("PorezIznos") = n_Ukupno * p_posto
                    rn.Item("IznosMinusPopust") = n_Ukupno - CDec(rn.Item("PorezIznos"))
                    rn.Item("Iznos") = CDec(rn.Item("IznosMinusPopust")) + CDec(rn.Item("Popust"))
                    rn.Item("Cijena") = CDec(rn.Item("Iznos")) / CDec(rn.Item("Kolicina"))

                    rn.Item("NabCijena") = CDec(rn.Item("Cijena")) + CDec(rn.Item("Rabat"))
                    rn.Item("RabatPosto") = CDec(rn.Item("Rabat")) / (CDec(rn.Item("NabCijena")) / 100)
                    rn.Item("RabatIznos") = CDec(rn.Item("Rabat")) * CDec(rn.Item("Kolicina"))
                    rn.Item("NabavaIznos") = CDec(rn.Item("NabCijena")) * CDec(rn.Item("Kolicina"))
                    rn.Item("Ukupno") = n_Ukupno


                End If
            End If
#End Region

        Next
        ' Commits all the edits so the rescaled rows show as unchanged, not as modified.
        m_Tablica.AcceptChanges()

#Region "TESTNI DIO"
        ' Throws when the total still misses the instalment. The constructor then fails instead of
        ' returning a document whose total differs from _RataIznos.
        If m_SveUkupno <> _RataIznos Then
            Throw New Exception("Promijene potrebne za prodaju na rate nisu uspjele !!!")
        End If

#End Region

    End Function


End Class
