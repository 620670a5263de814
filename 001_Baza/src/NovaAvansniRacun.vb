Option Compare Text
Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Forms
Imports Baza.Fiskalizacija
Imports Baza.ERacun
Imports Raverus.Fiskalizacija
Imports System.Data
Imports System.ComponentModel

''' <summary>
''' Models one advance invoice raised against an offer and keeps it in step with a SQLite database.
''' Both constructors set defaults and build the working DataTables, then load the offer; the
''' editing constructor first loads the stored invoice. Loading fills the item, earlier-payment and
''' tax tables, then works out how much is already paid and how the gross payment splits into tax
''' and base. The mjenjam flag stops the setters for the payment, foreign amount and rate from
''' recalculating while another recalculation or a load is running. SpremiRacun writes the header,
''' tax rows, e-invoice extension and attachments in one transaction, while the numbering members
''' keep a number-plus-year key unique in the shared list kGlavna.IntegeriAvansniRacuni.
''' </summary>
Public Class NovaAvansniRacun
    Implements IDisposable
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Both constructors create this with InvoiceTypeCode node_386, so a new invoice carries that
    ''' code unless a later load replaces the object.
    ''' </summary>
    Public Property ERacunDodatno As ERacunEkstenzijaModel
    ''' <summary>
    ''' Returns the passed document type, or 3 when the caller gives none. The optional nullable
    ''' parameter defaults to Nothing, so HasValue is False. Saving and loading both go through
    ''' here, so they use the same key.
    ''' </summary>
    Private Function DajVrstuDokumentaERacun(Optional vrstaDokumenta? As Integer = Nothing) As Integer
        If (vrstaDokumenta.HasValue) Then
            Return vrstaDokumenta.Value
        Else
            Return 3
        End If
    End Function
    ''' <summary>
    ''' Takes the caller's command, so inside SpremiRacun it runs on the same connection and
    ''' transaction as the invoice rows. A Nothing model is swapped for an empty one, so the helper
    ''' always receives an object.
    ''' </summary>
    Public Sub SpremiERacunDodatno(dbKomanda As SQLiteCommand, idDokument As Integer, Optional vrstaDokumenta? As Integer = Nothing)
        If (ERacunDodatno Is Nothing) Then
            ERacunDodatno = New ERacunEkstenzijaModel()
        End If
        ERacunDodatnoHelper.SpremiERacunDodatno(dbKomanda, ERacunDodatno, idDokument, DajVrstuDokumentaERacun(vrstaDokumenta))
    End Sub
    ''' <summary>
    ''' Overwrites ERacunDodatno with whatever the helper returns. UcitajFakturu calls this without
    ''' a type, so the default 3 applies, which matches the explicit 3 used when saving.
    ''' </summary>
    Public Sub UcitajERacunDodatno(dbKomanda As SQLiteCommand, idDokument As Integer, Optional vrstaDokumenta? As Integer = Nothing)
        ERacunDodatno = ERacunDodatnoHelper.UcitajERacunDodatno(dbKomanda, idDokument, DajVrstuDokumentaERacun(vrstaDokumenta))
    End Sub
#Region "Enkapsulacija"
    Private m_Tablica As DataTable
    Private m_Broj As Integer
    ''' <summary>
    ''' The number that was in force when this instance's key in kGlavna.IntegeriAvansniRacuni was
    ''' last rewritten by the Datum setter.
    ''' </summary>
    Private _StariBroj As Integer
    Private _IDAvansRacun As Integer
    Private _Uplata As Decimal
    Private _Datum As Date
    ''' <summary>
    ''' Re-entry guard. While it is True, the setters of Uplata, UplataIznosValuta, Tecaj,
    ''' TecajJedinica and IDValute skip recalculation. The constructors set it before loading, and
    ''' the Finally blocks of the load methods reset it, so field writes made during a load never
    ''' trigger conversions.
    ''' </summary>
    Private mjenjam As Boolean
    ''' <summary>
    ''' Stays 0 for a new invoice and is 1 only through the editing constructor. It chooses INSERT
    ''' or UPDATE, excludes the invoice's own row from duplicate checks and from the earlier-payment
    ''' list, and blocks renumbering when the date changes.
    ''' </summary>
    Private Uredi As Integer
    ''' <summary>
    ''' The date as of the last Datum assignment. Renumbering runs only when the calendar day
    ''' differs from it, so changing only the time keeps the number.
    ''' </summary>
    Private _StariDatum As Date

    Private _Komentar As String
    Private _TablicaPorezi As DataTable
    Private _NacinPlacanja As Integer
    Private _PrenosPorez As Boolean

    Private _IDValute As Integer
    ''' <summary>
    ''' Decides whether RacunajTecaj divides or multiplies by the effective rate Tecaj /
    ''' TecajJedinica.
    ''' </summary>
    Private _ValutaJeManjaOdOsnovne As Boolean
    ''' <summary>
    ''' Tecaj and TecajJedinica both start at 1, so until a rate is loaded every conversion leaves
    ''' the amount unchanged.
    ''' </summary>
    Private _Tecaj As Decimal
    Private _TecajJedinica As Decimal

    Private _PonudaJeIno As Boolean

    Public Property TablicaPorezi() As DataTable
        Get

            Return _TablicaPorezi

        End Get
        Set(ByVal Value As DataTable)
            _TablicaPorezi = Value
            NotifyPropertyChanged("TablicaPorezi")
        End Set
    End Property
    ''' <summary>
    ''' A value of -1 means no currency is chosen, so the flag lookup is skipped. The foreign amount
    ''' is then recomputed from Uplata, unless a recalculation is already running.
    ''' </summary>
    Property IDValute() As Integer
        Set(value As Integer)
            _IDValute = value

            If _IDValute <> -1 Then
                _ValutaJeManjaOdOsnovne = kGlavna.ValutaJeManjaOdOSnovne(_IDValute)
            End If

            If mjenjam = False Then
                mjenjam = True
                RacunajTecaj(0)
                mjenjam = False
            End If
            NotifyPropertyChanged("IDValute")
        End Set
        Get
            Return _IDValute
        End Get
    End Property
    Property ValutaJeManjaOdOsnovne() As Boolean
        Set(value As Boolean)
            _ValutaJeManjaOdOsnovne = value
        End Set
        Get
            Return _ValutaJeManjaOdOsnovne
        End Get
    End Property

    ''' <summary>
    ''' Changing the rate keeps Uplata fixed and recomputes UplataIznosValuta in direction 0.
    ''' </summary>
    Property Tecaj() As Decimal
        Set(value As Decimal)
            _Tecaj = value

            If mjenjam = False Then
                mjenjam = True
                RacunajTecaj(0)
                mjenjam = False
            End If
            NotifyPropertyChanged("Tecaj")

        End Set
        Get
            Return _Tecaj
        End Get
    End Property
    Property TecajJedinica() As Decimal
        Set(value As Decimal)
            _TecajJedinica = value

            If mjenjam = False Then
                mjenjam = True
                RacunajTecaj(0)
                mjenjam = False
            End If
            NotifyPropertyChanged("TecajJedinica")
        End Set
        Get
            Return _TecajJedinica
        End Get
    End Property
    ''' <summary>
    ''' Set during loading by comparing the currency id with the base-currency id for the invoice
    ''' date. It decides whether a rate is fetched and converted after loading and whether the rate
    ''' is checked after saving.
    ''' </summary>
    Public Property PonudaJeIno() As Boolean
        Get
            Return _PonudaJeIno
        End Get
        Set(ByVal Value As Boolean)
            _PonudaJeIno = Value
            NotifyPropertyChanged("JePonudaIno")
        End Set
    End Property
    Public Property PrenosPorez() As Boolean
        Get
            Return _PrenosPorez
        End Get
        Set(ByVal Value As Boolean)
            _PrenosPorez = Value
            NotifyPropertyChanged("PrenosPorez")
        End Set
    End Property
    Private _IDPartner As Integer
    ''' <summary>
    ''' Filled only from the offer's partner column in UcitajPonudu. Otherwise it keeps the
    ''' constructor value -1.
    ''' </summary>
    Public ReadOnly Property IDPartner() As Integer
        Get
            Return _IDPartner
        End Get

    End Property
    Private _IDPonuda As Integer
    Public Property IDPonuda() As Integer
        Get
            Return _IDPonuda
        End Get
        Set(ByVal Value As Integer)
            _IDPonuda = Value
            NotifyPropertyChanged("IDPonuda")
        End Set
    End Property
    Private _DatumPonuda As Date
    Public Property DatumPonuda() As Date
        Get
            Return _DatumPonuda
        End Get
        Set(ByVal Value As Date)
            _DatumPonuda = Value
            NotifyPropertyChanged("DatumPonuda")
        End Set
    End Property
    Private _PartnerNaziv As String
    Public Property PartnerNaziv() As String
        Get
            Return _PartnerNaziv
        End Get
        Set(ByVal Value As String)
            _PartnerNaziv = Value
            NotifyPropertyChanged("PartnerNaziv")
        End Set
    End Property
    Private _PonudaUkupno As Decimal
    Public Property PonudaUkupno() As Decimal
        Get
            Return _PonudaUkupno
        End Get
        Set(ByVal Value As Decimal)
            _PonudaUkupno = Value
            NotifyPropertyChanged("PonudaUkupno")
        End Set
    End Property
    Private _PonudaPorez As Decimal
    Public Property PonudaPorez() As Decimal
        Get
            Return _PonudaPorez
        End Get
        Set(ByVal Value As Decimal)
            _PonudaPorez = Value
            NotifyPropertyChanged("PonudaPorez")
        End Set
    End Property
    Private _PonudaSveukupno As Decimal
    Public Property PonudaSveukupno() As Decimal
        Get
            Return _PonudaSveukupno
        End Get
        Set(ByVal Value As Decimal)
            _PonudaSveukupno = Value
            NotifyPropertyChanged("PonudaSveukupno")
        End Set
    End Property
    ''' <summary>
    ''' True unless the offer's Prolazna column reads exactly "0". When True, items and tax groups
    ''' are read from PonudaArtikliProlazni instead of PonudaArtikli.
    ''' </summary>
    Private _PonudaJeProlazna As Boolean
    Public Property PonudaJeProlazna() As Boolean
        Get
            Return _PonudaJeProlazna
        End Get
        Set(ByVal Value As Boolean)
            _PonudaJeProlazna = Value
            NotifyPropertyChanged("PonudaJeProlazna")
        End Set
    End Property
    Private _TablicaPopisRacunaUplata As DataTable
    Public Property TablicaPopisRacunaUplata() As DataTable
        Get
            Return _TablicaPopisRacunaUplata
        End Get
        Set(ByVal Value As DataTable)
            _TablicaPopisRacunaUplata = Value
            NotifyPropertyChanged("TablicaPopisRacunaUplata")
        End Set
    End Property
    Private _BrojPonude As String
    Public Property BrojPonude() As String
        Get
            Return _BrojPonude
        End Get
        Set(ByVal Value As String)

            _BrojPonude = Value
            NotifyPropertyChanged("BrojPonude")
        End Set
    End Property
    Private ChengamTablicu As Boolean
    Private _TablicaDatoteke As DataTable
    Public Property TablicaDatoteke() As DataTable
        Get
            Return _TablicaDatoteke
        End Get
        Set(ByVal Value As DataTable)
            _TablicaDatoteke = Value
            NotifyPropertyChanged("TablicaDatoteke")
        End Set
    End Property
    Private _Izradio As String
    Public Property Izradio() As String
        Get
            Return _Izradio
        End Get
        Set(ByVal Value As String)
            _Izradio = Value
            NotifyPropertyChanged("Izradio")
        End Set
    End Property
    Public ReadOnly Property IDAvansRacun() As Integer
        Get
            Return _IDAvansRacun
        End Get
    End Property
	''' <summary>
	''' Renumbers a new invoice when its day changes. When neither kGlavna.Fiskalizacija nor a
	''' kFiskalizacija business unit is active, it also keeps this invoice's key unique among open
	''' invoices.
	''' </summary>
	Public Property Datum() As Date
		Get
			Return _Datum
		End Get
		Set(ByVal Value As Date)

			_Datum = Value

			' Uses non-short-circuit And, so both parts are always evaluated. Only new invoices
			' (Uredi = 0) are renumbered; edited invoices keep their stored number.
			If _StariDatum.Date <> _Datum.Date And Uredi = 0 Then
				NoviBroj()

                If kGlavna.Fiskalizacija = False Then
                    If kFiskalizacija Is Nothing OrElse kFiskalizacija.JePoslovnaJedinicaPostavljena = False Then
                        Dim mNovi As String
                        ' The key is the number followed by the year. For example, number 5 in
                        ' year 2024 gives "52024".
                        mNovi = m_Broj.ToString & _Datum.Year.ToString

                        If MojID IsNot Nothing Then
                            ' Runs only after MojID has been assigned. While another open instance
                            ' holds the same key, it raises Broj through its notifying setter and
                            ' skips every number BrojPostoji reports as already stored, then
                            ' rebuilds the key.
                            While mNovi <> _MojID AndAlso kGlavna.IntegeriAvansniRacuni.Contains(mNovi)
                                Broj = Broj + 1
                                While BrojPostoji()
                                    Broj = Broj + 1
                                End While
                                mNovi = m_Broj.ToString & _Datum.Year.ToString
                            End While
                        End If

                        ' Replaces this instance's old key in place, so the list entry follows the
                        ' new number and Dispose later removes the right entry.
                        If kGlavna.IntegeriAvansniRacuni.IndexOf(_MojID) > -1 Then
                            kGlavna.IntegeriAvansniRacuni.Item(kGlavna.IntegeriAvansniRacuni.IndexOf(_MojID)) = mNovi
                            _StariBroj = m_Broj
                            _MojID = mNovi
                        End If
                    End If
                End If
                
            End If
			' Recorded after the check, even for edited invoices, so the next assignment is
			' compared against this date.
			_StariDatum = _Datum

		End Set
	End Property
	''' <summary>
	''' SpremiRacun reads Komentar.Length, so it must not be Nothing. The constructors start it as
	''' an empty string, and this setter raises no notification.
	''' </summary>
	Public Property Komentar() As String
		Get
			Return _Komentar
		End Get
		Set(ByVal Value As String)
			_Komentar = Value


		End Set
	End Property
    Property StariBroj() As Integer
        Set(value As Integer)
            _StariBroj = value
        End Set
        Get
            Return _StariBroj
        End Get
    End Property
    ''' <summary>
    ''' The setter discards its value. The table object is created only in InicijalizirajTablice,
    ''' and callers change it only through its rows.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica

        End Get
        Set(ByVal Value As DataTable)
        End Set
    End Property
    Private m_Broj_stari As Integer
    ''' <summary>
    ''' Each assignment also copies the value into m_Broj_stari and notifies, including the repeated
    ''' increments in the Datum setter.
    ''' </summary>
    Public Property Broj() As Integer
        Get
            Return m_Broj
        End Get
        Set(ByVal Value As Integer)
            m_Broj = Value
            NotifyPropertyChanged("Broj")
            m_Broj_stari = m_Broj
        End Set
    End Property
    Private _Placeno As Decimal
    Public Property Placeno() As Decimal
        Get
            Return _Placeno
        End Get
        Set(ByVal Value As Decimal)
            _Placeno = Value
            NotifyPropertyChanged("Placeno")
        End Set
    End Property
    ''' <summary>
    ''' The offer grand total minus earlier advances. For example, 1000 - 400 gives 600. The setter
    ''' stores nothing and only raises the notification.
    ''' </summary>
    Public Property Razlika() As Decimal
        Get
            Return _PonudaSveukupno - _Placeno
        End Get
        Set(ByVal Value As Decimal)
            NotifyPropertyChanged("Razlika")
        End Set
    End Property
    Private _UplataIznos As Decimal
    Public Property UplataIznos() As Decimal
        Get
            Return _UplataIznos
        End Get
        Set(ByVal Value As Decimal)
            _UplataIznos = Value
            NotifyPropertyChanged("UplataIznos")
        End Set
    End Property

    Private _UplataIznosValuta As Decimal
    ''' <summary>
    ''' Entering the foreign amount converts it back into Uplata (direction 1) and then splits taxes
    ''' again. The notification is raised under "UplataIznos", which the new split changes.
    ''' </summary>
    Public Property UplataIznosValuta() As Decimal
        Get
            Return _UplataIznosValuta
        End Get
        Set(ByVal Value As Decimal)
            _UplataIznosValuta = Value

            If mjenjam = False Then

                Me.mjenjam = True
                RacunajTecaj(1)
                RasporediPoreze()
                Me.mjenjam = False
            End If
            NotifyPropertyChanged("UplataIznos")

        End Set
    End Property
    Private _UplataPorez As Decimal
    Public Property UplataPorez() As Decimal
        Get
            Return _UplataPorez
        End Get
        Set(ByVal Value As Decimal)
            _UplataPorez = Value
            NotifyPropertyChanged("UplataPorez")
        End Set
    End Property
    ''' <summary>
    ''' RasporediPoreze reads _Uplata, so the field is stored first. The tax split runs before the
    ''' foreign amount is recomputed. During loading mjenjam is True and neither runs, which is why
    ''' UcitajPonudu calls both afterwards.
    ''' </summary>
    Public Property Uplata() As Decimal
        Get
            Return _Uplata
        End Get
        Set(ByVal Value As Decimal)
            _Uplata = Value
            If mjenjam = False Then
                RasporediPoreze()
            End If

            If mjenjam = False Then

                Me.mjenjam = True
                RacunajTecaj(0)
                Me.mjenjam = False
            End If

            NotifyPropertyChanged("Uplata")
        End Set
    End Property


    Public Property NacinPlacanja() As Integer
        Get
            Return _NacinPlacanja
        End Get
        Set(ByVal Value As Integer)
            _NacinPlacanja = Value
            NotifyPropertyChanged("NacinPlacanja")
        End Set
    End Property
    ''' <summary>
    ''' UcitajPonudu copies reader columns into these tables by position, so column order is part of
    ''' the contract. The first 12 item columns match the item query, the first 5 payment columns
    ''' match the earlier-payment query, and tax columns 0 and 1 receive TBP and rate.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte


        'Definiranje kolona u tablici
        m_Tablica = New DataTable("Artikli")
        With m_Tablica.Columns
            .Clear()
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            .Add("RUC", GetType(Decimal)) 'ruc kolona koja je za print dok korisnik ne moze
            'mijenjati
			.Add("rbr", GetType(Integer))
        End With
        ' Only the first five columns come from the database. BrojString and SveukupnoPrikaz are
        ' filled row by row while reading.
        _TablicaPopisRacunaUplata = New DataTable("Popisracuna")
        With _TablicaPopisRacunaUplata.Columns
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Ukupno", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            .Add("BrojString", GetType(String))
            .Add("SveukupnoPrikaz", GetType(Decimal))
            .Add("Valuta", GetType(String))

        End With

        'Tablica vrijedi za sve
        'ID Porez ili šifra bi trebala biti jedinstvena
        _TablicaPorezi = New DataTable("Porezi")
        ' PostotakUIznosu is the percentage of the offer grand total that falls under the tax
        ' group. UcitajPonudu fills it, and RasporediPoreze uses it to share out the payment.
        With _TablicaPorezi.Columns
            .Add("IDPorez", GetType(Integer))
            .Add("Stopa", GetType(Decimal)) 'u %
            .Add("Osnovica", GetType(Decimal)) ' Vrijednost
            .Add("Iznos", GetType(Decimal)) 'Vrijednost
            .Add("PostotakUIznosu", GetType(Decimal))


        End With

        ' Definiranje kolona tablice datoteka
        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))

            ' A computed column. If FilePath is null the whole concatenation is null and ISNULL
            ' yields an empty suffix, so only the name shows. For example, "report.pdf" with path
            ' "docs\report.pdf" shows "report.pdf  (docs\report.pdf)".
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
        End With
    End Function
    ''' <summary>
    ''' With a business unit set and advance fiscalisation on, it asks kFiskalizacija and inverts
    ''' its answer. Otherwise it counts stored advances that have the same number within the
    ''' numbering interval around _Datum.
    ''' </summary>
    Public Function BrojPostoji() As Boolean
        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True AndAlso kFiskalizacija.FiskalizacijaAvans Then

            Return Not kFiskalizacija.ProvijeraBrojRacuna(2, m_Broj, _Datum)

        Else

            'provjera broja računa
            Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim odDatum As DateTime
                    Dim doDatum As DateTime

                    Veza.Open()

                    ' Interval 0 covers the year, 1 the month and 2 the day. For example, a day in
                    ' March with interval 1 gives the first of March at midnight through the last
                    ' day of March at 23:59:59.
                    Select Case bOpcijeTvrtka.NumeriranjeInterval
                        Case 0
                            odDatum = New DateTime(_Datum.Year, 1, 1, 0, 0, 0)
                            doDatum = New DateTime(_Datum.Year, 12, 31, 23, 59, 59)
                        Case 1
                            odDatum = New DateTime(_Datum.Year, _Datum.Month, 1, 0, 0, 0)
                            doDatum = New DateTime(_Datum.Year, _Datum.Month, DateTime.DaysInMonth(_Datum.Year, _Datum.Month), 23, 59, 59)
                        Case 2
                            odDatum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, 0, 0, 0)
                            doDatum = New DateTime(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)

                    End Select

                    Dim tSQL As String

                    tSQL = "SELECT COUNT(*) " &
                  "FROM AvansRacun " &
                  "WHERE Datum >= " & Vratidatum(odDatum, True, False) &
                  " AND datum < " & Vratidatum(doDatum, True, False) &
                  " AND Broj = " & m_Broj.ToString

                    Dim Komanda As New SQLiteCommand(tSQL, Veza)

                    ' When numbering restarts from one at a configured date, older rows are
                    ' ignored, so their numbers do not count as taken.
                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaAvans Then
                        Komanda.CommandText &= " AND Datum >= @Datum"
                        Komanda.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                    End If

                    ' When editing, the invoice's own row is excluded, so its current number is
                    ' not reported as a duplicate.
                    If Uredi = 1 Then
                        Komanda.CommandText &= " AND ID <> " & _IDAvansRacun.ToString

                    End If
                    Dim BrojRedaka As Object
                    BrojRedaka = Komanda.ExecuteScalar
                    ' A null or DBNull count counts as "not taken". An exception shows a message
                    ' box, and the function then returns the default False.
                    If BrojRedaka IsNot Nothing Then
                        If BrojRedaka.Equals(DBNull.Value) = False Then
                            If CInt(BrojRedaka) > 0 Then
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    Veza.Close()
                End Try

            End Using

        End If
    End Function

    ''' <summary>
    ''' Splits the gross payment across the tax rows. Each row with a positive rate gets its
    ''' percentage share of the payment, and the tax contained in that share is backed out.
    ''' Zero-rate rows take what is left, and the totals go to UplataPorez and UplataIznos.
    ''' </summary>
    Private Function RasporediPoreze() As Byte
        Dim TempUkupno As Decimal
        Dim ZaPorez As Decimal
        Dim IznosPoreza As Decimal
        Dim UkupnaOsnovica As Decimal
        Dim UkupniIznos As Decimal


        ' One hundredth of the payment, so multiplying by a row's PostotakUIznosu gives that row's
        ' gross share.
        TempUkupno = _Uplata / 100
        Dim StoRedaka As DataRow()
        StoRedaka = _TablicaPorezi.Select("Stopa > 0")

        For x As Integer = 0 To StoRedaka.Length - 1

            ZaPorez = CDec(StoRedaka(x).Item("PostotakUIznosu")) * TempUkupno
            ' The fraction of a gross amount that is tax. For example, a rate of 25 gives
            ' 25*100/125 = 20, then 0.20. A share of 1250 therefore gives Iznos 250.00 and
            ' Osnovica 1000.
            IznosPoreza = (CDec(StoRedaka(x).Item("Stopa")) * 100) / (CDec(StoRedaka(x).Item("Stopa")) + 100)
            IznosPoreza = IznosPoreza / 100

            StoRedaka(x).Item("Iznos") = Math.Round(ZaPorez * IznosPoreza, 2)

            StoRedaka(x).Item("Osnovica") = ZaPorez - CDec(StoRedaka(x).Item("Iznos"))
            UkupnaOsnovica += CDec(StoRedaka(x).Item("Osnovica"))
            UkupniIznos += CDec(StoRedaka(x).Item("Iznos"))
        Next

        StoRedaka = _TablicaPorezi.Select("Stopa = 0")

        For x As Integer = 0 To StoRedaka.Length - 1

            'nema logike da je osnovica 0 i kod nultog poreza pa je varijabla ovako nazvana
            StoRedaka(x).Item("Iznos") = 0D
            ' Each zero-rate row receives the full remainder of the payment after the
            ' positive-rate bases and taxes. For example, with Uplata 1000 and a 25% row holding
            ' 80%, the 25% row gets 160 tax and 640 base, and the zero row gets 200.
            StoRedaka(x).Item("Osnovica") = _Uplata - UkupniIznos - UkupnaOsnovica

        Next

        ' Writes the fields directly, so no notifications fire for these two totals.
        _UplataPorez = UkupniIznos
        _UplataIznos = _Uplata - _UplataPorez
    End Function

    ''' <summary>
    ''' Runs everything on one connection and one transaction. Any exception is logged and rolled
    ''' back, a message box is shown, and the function returns False. It returns True only after the
    ''' commit.
    ''' </summary>
    Public Function SpremiRacun() As Boolean
        Dim uspjesnoSpremioRacun As Boolean = False
        Dim transakcija As SQLiteTransaction = Nothing

        Dim Red As DataRow
        Dim StoRedataka As DataRow()
        Dim BrojRedaka As Integer

        'SQLite konekcija unutar koje sve izvršavam

        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Veza.Open()

                transakcija = Veza.BeginTransaction()

                Dim Komanda As New SQLiteCommand(String.Empty, Veza)

                ' The insert appends SELECT last_insert_rowid() to the same command, so
                ' ExecuteScalar returns the new id. The tax, extension and attachment rows need
                ' that id. Storno is always written as 0.
                If Uredi = 0 Then
                    'Insert u tablicu AvansRacun
                    Komanda.CommandText = "INSERT INTO AvansRacun ( IDPonuda, Datum, Broj,  " &
                    "Ukupno, Porez, Sveukupno, IDNacPlac, Izradio, Komentar, Storno, IDOperater, IDValuta, Jedinica, Tecaj) " &
                     "VALUES ( @IDPonuda, @Datum, @Broj,  @Ukupno, @Porez, @Sveukupno, @IDNacPlac, @Izradio, " &
                    "@Komentar, 0, @IDOperater, @IDValuta, @Jedinica, @Tecaj);" &
                        "SELECT last_insert_rowid()"

                Else
                    ' Update tablice AvansRacun
                    Komanda.CommandText = "UPDATE AvansRacun SET Broj = @Broj, " &
                      "Datum = @Datum, IDNacPlac=@IDNacPlac, Ukupno = @Ukupno, Porez = @Porez, Sveukupno = @Sveukupno," &
                      "Storno = 0, Komentar = @Komentar, Izradio=@Izradio, IDOperater=@IDOperater, IDValuta=@IDValuta, Jedinica=@Jedinica, Tecaj=@Tecaj " &
                      "WHERE ID = @ID"

                End If

                ' Every later statement reuses this command, so all of them join the same
                ' transaction.
                Komanda.Transaction = transakcija

                With Komanda.Parameters
                    .Clear()
                    ' @ID is added only when editing, because the INSERT text has no @ID
                    ' parameter.
                    If Uredi > 0 Then
                        .AddWithValue("@ID", _IDAvansRacun)
                    End If

                    .AddWithValue("@IDPonuda", _IDPonuda)
                    .AddWithValue("@Broj", Me.m_Broj)
                    .AddWithValue("@Datum", _Datum)

                    .AddWithValue("@Ukupno", _UplataIznos)
                    .AddWithValue("@Porez", _UplataPorez)
                    .AddWithValue("@Sveukupno", _Uplata)


                    ' Empty Komentar and Izradio are stored as NULL. Both fields must be
                    ' non-Nothing; the constructors set them to empty strings.
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If
                    If _Izradio.Length = 0 Then
                        .AddWithValue("@Izradio", DBNull.Value)
                    Else
                        .AddWithValue("@Izradio", _Izradio)
                    End If
                    .AddWithValue("@IDNacPlac", _NacinPlacanja)
                    .AddWithValue("@IDOperater", _IDOperater)
                    .AddWithValue("@IDValuta", _IDValute)
                    .AddWithValue("@Jedinica", _TecajJedinica)
                    .AddWithValue("@Tecaj", _Tecaj)
                End With
                ' A null id from the insert throws and rolls back. Setting BrojRedaka to 1 lets
                ' the insert reach the same check as the update, which must affect exactly one
                ' row.
                If Uredi = 0 Then

                    Dim Vrati As Object = Komanda.ExecuteScalar
                    If Vrati IsNot Nothing AndAlso Not Vrati.Equals(DBNull.Value) Then
                        _IDAvansRacun = CInt(Vrati)
                        BrojRedaka = 1
                    Else
                        Throw New Exception("Unos normativa u dostavnicu nije uspio !!!")
                    End If
                Else
                    BrojRedaka = Komanda.ExecuteNonQuery()
                End If


                If BrojRedaka = 1 Then

                    ' All existing tax rows are deleted first so the loop below replaces them.
                    ' Without the delete, an edited invoice would collect duplicate tax rows.
                    If Uredi = 1 Then
                        'ako je uređivanje obriši sve porezne stavke

                        Komanda.CommandText = "DELETE FROM AvansRacunPorezi WHERE IDAvans = " & _IDAvansRacun.ToString()
                        Komanda.ExecuteNonQuery()

                    End If

                    'Insert u tablicu AvansRacunPorezi

                    Komanda.CommandText = "INSERT INTO AvansRacunPorezi (IDAvans, IDPorez, Stopa, Osnovica, Iznos) " _
                    & "VALUES (@IDAvans, @IDPorez, @Stopa, @Osnovica, @Iznos)"

                    ' The parameters are declared once with their types and filled again for each
                    ' row. Every row of the tax table is written, including zero-rate rows.
                    With Komanda.Parameters
                        .Clear()
                        .Add("@IDAvans", DbType.Int32)
                        .Add("@IDPorez", DbType.Int32)
                        .Add("@Stopa", DbType.Decimal)
                        .Add("@Osnovica", DbType.Decimal)
                        .Add("@Iznos", DbType.Decimal)
                    End With
                    'Poziva insert komandu za AvansRacunPorezi koliko ima redova porza u tablici poreza
                    For c = 0 To _TablicaPorezi.Rows.Count - 1
                        Red = _TablicaPorezi.Rows(c)
                        With Komanda.Parameters
                            .Item("@IDAvans").Value = _IDAvansRacun
                            .Item("@IDPorez").Value = Red("IDPorez")
                            .Item("@Stopa").Value = Red("Stopa")
                            .Item("@Osnovica").Value = Red("Osnovica")
                            .Item("@Iznos").Value = Red("Iznos")
                        End With
                        Komanda.ExecuteNonQuery()
                    Next

                    ' Runs on the same command, so the extension data commits or rolls back
                    ' together with the invoice. Type 3 matches the default used when loading.
                    SpremiERacunDodatno(Komanda, Me.IDAvansRacun, 3)

                    ' Rows that have an ID are already stored. On edit, stored attachments missing
                    ' from the table are deleted, and an empty table or a table with no IDs
                    ' deletes them all. For example, if IDs 4 and 9 remain, the statement ends
                    ' "AND ID NOT IN (4,9)".
                    If Uredi = 1 Then
                        If _TablicaDatoteke.Rows.Count = 0 Then
                            Komanda.CommandText = "DELETE FROM AvansRacunPrivitci WHERE IDAvansRacun = " & _IDAvansRacun.ToString()
                            Komanda.ExecuteNonQuery()

                        Else

                            StoRedataka = _TablicaDatoteke.Select("ID IS NOT NULL")

                            If StoRedataka.Length = 0 Then
                                Komanda.CommandText = "DELETE FROM AvansRacunPrivitci WHERE IDAvansRacun = " & _IDAvansRacun.ToString()
                                Komanda.ExecuteNonQuery()

                            Else

                                Dim txtZa As String = "("
                                Dim vecDodan As Boolean

                                For t = 0 To StoRedataka.Length - 1

                                    If vecDodan Then
                                        txtZa &= "," & StoRedataka(t).Item("ID").ToString()

                                    Else
                                        txtZa &= StoRedataka(t).Item("ID").ToString()
                                        vecDodan = True

                                    End If
                                Next

                                txtZa &= ")"

                                Komanda.CommandText = "DELETE FROM AvansRacunPrivitci WHERE IDAvansRacun = " & _IDAvansRacun.ToString() & " AND ID NOT IN " & txtZa
                                Komanda.ExecuteNonQuery()

                            End If

                        End If

                    End If

                    ' Rows with a null ID are new attachments. Each file is read from FilePath,
                    ' Base64-encoded and inserted. Paths that no longer exist are skipped without
                    ' error.
                    StoRedataka = _TablicaDatoteke.Select("ID IS NULL")
                    If StoRedataka.Length > 0 Then

                        With Komanda.Parameters
                            .Clear()
                            .AddWithValue("@IDFaktura", _IDAvansRacun)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)
                        End With

                        Komanda.CommandText = "INSERT INTO AvansRacunPrivitci(IDAvansRacun,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"


                        For t = 0 To StoRedataka.Length - 1
                            If System.IO.File.Exists(StoRedataka(t).Item("FilePath").ToString) Then
                                Dim Content As String = String.Empty
                                Dim Stream As System.IO.FileStream = Nothing


                                Try
                                    Stream = New System.IO.FileStream(StoRedataka(t).Item("FilePath").ToString,
                                                                   System.IO.FileMode.Open, IO.FileAccess.Read)

                                    ' The file length is converted to Integer, and the whole file
                                    ' is read in one call into a buffer of that size. A file too
                                    ' large for Integer makes CInt throw, which aborts and rolls
                                    ' back the save.
                                    Dim StreamLength = CInt(Stream.Length)
                                    Dim b(CInt(StreamLength) - 1) As Byte

                                    Dim i As Long = Stream.Read(b, 0, StreamLength)
                                    Stream.Close()
                                    Content = Convert.ToBase64String(b, 0, b.Length)


                                    With Komanda.Parameters
                                        .Item("@FileName").Value = StoRedataka(t).Item("FileName").ToString
                                        .Item("@File").Value = Content
                                    End With

                                    Komanda.ExecuteNonQuery()
                                Catch ex As Exception
                                    ' Rethrows so that a failed read or insert reaches the outer
                                    ' handler and rolls back the whole save.
                                    Throw
                                Finally
                                    If Stream IsNot Nothing Then Stream.Close()
                                End Try
                            End If
                        Next
                    End If
                    ' After the commit, the invoice is marked fully paid when the offer total
                    ' equals the earlier advances plus this one. For example, 1000 - 600 - 400 =
                    ' 0. This method never sets the flag back to False.
                    transakcija.Commit()
                    If _PonudaSveukupno - _Uplata - _Placeno = 0 Then
                        _JeUCjelostiPlacen = True

                    End If
                    uspjesnoSpremioRacun = True
                Else
                    Throw New Exception("Unos nije uspio !!!")
                End If

            Catch ex As Exception
                bLogger.Error("NovaAvansniRacun - SpremiRacun", ex)
                If transakcija IsNot Nothing Then transakcija.Rollback()
                MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Title:="Spremanje ponude - Greška")
            Finally
                Veza.Close()
            End Try
        End Using
        ' For foreign-currency invoices, hands the date, currency and rate to
        ' kGlavna.provjeriTecaj after the connection closes, whether or not the save succeeded.
        If PonudaJeIno Then
            kGlavna.provjeriTecaj(_Datum, _IDValute, _TecajJedinica, _Tecaj)
        End If

        Return uspjesnoSpremioRacun
    End Function


    ''' <summary>
    ''' Set to True only by SpremiRacun, and it starts as False.
    ''' </summary>
    Private _JeUCjelostiPlacen As Boolean
    Public Property JeUCjelostiPlacen() As Boolean
        Get
            Return _JeUCjelostiPlacen
        End Get
        Set(ByVal Value As Boolean)
            _JeUCjelostiPlacen = Value
            NotifyPropertyChanged("JeUCjelostiPlacen")
        End Set
    End Property
    Private _IDOperater As Integer
    Property IDOperater() As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            _IDOperater = value
        End Set
    End Property
    ''' <summary>
    ''' Raises PropertyChanged with the given name. RaiseEvent does nothing when no handler is
    ''' attached.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' Once set, a second Dispose call skips the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposes the item table and removes this instance's key from the shared list, which
        ' frees the number for other open invoices.
        If Not Me.disposedValue Then
            Me.m_Tablica.Dispose()
            If kGlavna.IntegeriAvansniRacuni.Contains(_MojID) Then
                kGlavna.IntegeriAvansniRacuni.Remove(_MojID)
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Direction 0 computes the foreign amount from Uplata; direction 1 computes Uplata from the
    ''' foreign amount. The effective rate is Tecaj / TecajJedinica. For example, Tecaj 200 and unit
    ''' 100 give 2, so Uplata 300 becomes 150 when the flag is False and 600 when it is True.
    ''' Results are rounded to FakturaCijenaDecimala using ZaokruzivanjeDecimala.
    ''' </summary>
    Private Function RacunajTecaj(_Sta As Byte) As Byte
        Select Case _Sta
            Case 0 'racuna se kn = valuta iz eur (ne prebacuje na valutu)
                If Me._ValutaJeManjaOdOsnovne = False Then
                    Me._UplataIznosValuta = Math.Round(Me._Uplata / (Me._Tecaj / Me._TecajJedinica), Baza.bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                Else
                    Me._UplataIznosValuta = Math.Round(Me._Uplata * (Me._Tecaj / Me._TecajJedinica), Baza.bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                End If
            Case 1 'Ako je unio valutu u eur onda obračunaj kn

                If Me._ValutaJeManjaOdOsnovne = False Then
                    Me._Uplata = Math.Round(Me._UplataIznosValuta * (Me._Tecaj / Me._TecajJedinica), Baza.bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                Else
                    Me._Uplata = Math.Round(Me._UplataIznosValuta / (Me._Tecaj / Me._TecajJedinica), Baza.bOpcijeTvrtka.FakturaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                End If
        End Select

    End Function
    ''' <summary>
    ''' Passes the currency, date and both rate fields to kGlavna.TraziTecaj. If that throws, both
    ''' rate fields fall back to 1, so later conversions leave amounts unchanged.
    ''' </summary>
    Private Function TraziTecaj() As Byte

        Try
            kGlavna.TraziTecaj(Me._IDValute, Me._Datum, Me._Tecaj, Me._TecajJedinica)
        Catch ex As Exception
            Me._Tecaj = 1
            Me._TecajJedinica = 1
        End Try

    End Function
    ''' <summary>
    ''' Reads the offer header, its items, earlier advances for the offer and its tax groups, then
    ''' splits the payment. mjenjam stays True throughout. Any error shows a message box, and
    ''' Finally resets the flag. _Datum must already be set, because currency and conversion checks
    ''' depend on it.
    ''' </summary>
    Public Function UcitajPonudu() As Integer

        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim jeEuro As Boolean
                mjenjam = True
                Veza.Open()

                Dim redni As Integer
                Dim tSQL As String

                Dim Red As DataRow = Nothing

                tSQL = String.Empty

                Dim Komanda1 As New SQLiteCommand("Select Datum, Broj, BrojDodatno, Partneri.Naziv , Partner, Ukupno, Porez, Sveukupno, Prolazna, Komentar, IDValuta FROM Ponude " &
                "LEFT OUTER JOIN Partneri On Ponude.Partner = Partneri.ID " &
                "WHERE Ponude.ID = @ID", Veza)

                Komanda1.Parameters.AddWithValue("@ID", Me._IDPonuda)
                Dim Citac As SQLiteDataReader = Komanda1.ExecuteReader(CommandBehavior.SingleRow)

                ' Only the first row is read (SingleRow). If the offer is missing, the totals keep
                ' their defaults and the later queries return nothing.
                If Citac.Read Then
                    With Citac
                        Me._DatumPonuda = .GetDateTime(0)
                        Me._PartnerNaziv = .Item("Naziv").ToString
                        Me._IDPartner = CInt(.Item("Partner"))

                        ' Conversion applies when the offer is dated before 2023, the invoice
                        ' after 2022, and kGlavna.UcitajEuroIzKune() returns True. Totals are then
                        ' divided by 7.5345 and rounded to 2 places away from zero, so 753.45
                        ' becomes 100.00.
                        jeEuro = Me._DatumPonuda.Year < 2023 And Me._Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()
                        If jeEuro = True Then
                            Me._PonudaUkupno = CDec(Math.Round(CDec(.Item("Ukupno")) / 7.5345, 2, MidpointRounding.AwayFromZero))
                            Me._PonudaPorez = CDec(Math.Round(CDec(.Item("Porez")) / 7.5345, 2, MidpointRounding.AwayFromZero))
                            Me._PonudaSveukupno = CDec(Math.Round(CDec(.Item("Sveukupno")) / 7.5345, 2, MidpointRounding.AwayFromZero))
                        Else
                            Me._PonudaUkupno = CDec(.Item("Ukupno"))
                            Me._PonudaPorez = CDec(.Item("Porez"))
                            Me._PonudaSveukupno = CDec(.Item("Sveukupno"))
                        End If


                        ' A null IDValuta reads as an empty string and means no foreign currency.
                        ' Otherwise the id is compared as text with the base-currency id for the
                        ' invoice date.
                        If .Item("IDValuta").ToString.Length > 0 Then

                            Me._IDValute = CInt(.Item("IDValuta"))


                            If _IDValute.ToString <> kGlavna.DajParametarOsnovneValute("Id", _Datum).ToString Then
                                Me._PonudaJeIno = True

                            Else
                                Me._PonudaJeIno = False
                            End If

                        Else
                            Me._PonudaJeIno = False
                        End If
                        ' The offer's comment is copied only when the invoice has none, so a
                        ' comment loaded with an edited invoice is kept.
                        If Me._Komentar.Length = 0 Then
                            Me._Komentar = .Item("Komentar").ToString
                        End If
                        If .Item("Prolazna").ToString = "0" Then
                            Me._PonudaJeProlazna = False
                        Else
                            Me._PonudaJeProlazna = True
                        End If

                        ' Builds the offer's display number from the company numbering setting.
                        ' For example, number 7 gives "007/" plus the year in mode 0 and
                        ' year-month-"007" in mode 1. Mode 2 fills a custom pattern, and an empty
                        ' pattern falls back to mode 0.
                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                ' "00#/" & "yyyy")
                                Me._BrojPonude = (Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy"))
                            Case 1
                                'yyyy-MM##
                                Me._BrojPonude = (Format(.Item("Datum"), "yyyy") & "-" & Format(.Item("Datum"), "MM") & Format(.Item("Broj"), "00#"))
                            Case 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim CustomString As String = bOpcijeTvrtka.NumeriranjeCustomString

                                    ' Each tag includes its angle brackets, so "<G>" never matches
                                    ' inside "<GG>" and the order of replacement does not matter.
                                    ' "%y" forces the one-character custom format.
                                    CustomString = CustomString.Replace("<G>", Format(.Item("Datum"), "%y"))
                                    CustomString = CustomString.Replace("<GG>", Format(.Item("Datum"), "yy"))
                                    CustomString = CustomString.Replace("<GGG>", Format(.Item("Datum"), "yyy"))
                                    CustomString = CustomString.Replace("<GGGG>", Format(.Item("Datum"), "yyyy"))
                                    CustomString = CustomString.Replace("<M>", Format(.Item("Datum"), "%M"))
                                    CustomString = CustomString.Replace("<MM>", Format(.Item("Datum"), "MM"))
                                    CustomString = CustomString.Replace("<MMM>", Format(.Item("Datum"), "MMM"))
                                    CustomString = CustomString.Replace("<MMMM>", Format(.Item("Datum"), "MMMM"))
                                    CustomString = CustomString.Replace("<D>", Format(.Item("Datum"), "%d"))
                                    CustomString = CustomString.Replace("<DD>", Format(.Item("Datum"), "dd"))
                                    CustomString = CustomString.Replace("<DDD>", Format(.Item("Datum"), "ddd"))
                                    CustomString = CustomString.Replace("<DDDD>", Format(.Item("Datum"), "dddd"))
                                    CustomString = CustomString.Replace("<B>", .Item("Broj").ToString)

                                    ' Builds tags with t+1 letters B and a format of t zeros
                                    ' followed by "#", so the digit width equals the number of
                                    ' B's. For example, t=2 gives "<BBB>" with "00#", and number 7
                                    ' becomes "007".
                                    For t = 1 To CustomString.Length - 1
                                        Dim Oznaka As String = "<"
                                        For j = 0 To t
                                            Oznaka &= "B"
                                        Next
                                        Oznaka &= ">"

                                        Dim formatBroja As String = String.Empty

                                        For j = 0 To t - 1
                                            formatBroja &= "0"
                                        Next
                                        formatBroja &= "#"

                                        CustomString = CustomString.Replace(Oznaka, Format(.Item("Broj"), formatBroja))

                                    Next
                                    ' <DODATNO> takes BrojDodatno, or disappears when it is null.
                                    If Not IsDBNull(.Item("BrojDodatno")) Then
                                        CustomString = CustomString.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                    Else
                                        CustomString = CustomString.Replace("<DODATNO>", String.Empty)
                                    End If

                                    Me._BrojPonude = CustomString

                                Else
                                    Me._BrojPonude = (Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy"))
                                End If

                        End Select
                        jeEuro = CDate(.Item("Datum")).Year < 2023 And Me._Datum.Year > 2022 And kGlavna.UcitajEuroIzKune()
                    End With

                End If
                Citac.Close()
                'U tablicu dodaje artikle
                If Me._PonudaJeProlazna = True Then

                    ' The selected columns must follow m_Tablica's column order. Items from a
                    ' transit offer get "---" as code, -1 as article and a null RUC. The converted
                    ' variants keep the same order.
                    Komanda1.CommandText = "Select '---', Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, -1,null FROM PonudaArtikliProlazni WHERE IDPonuda = @ID ORDER BY rbr"
                    If jeEuro = True Then
                        Komanda1.CommandText = "SELECT '---', Naziv, Kolicina, round((NabCijena/7.5345),2) AS NabCijena, " &
                                    "round((Rabat/7.5345),2) AS Rabat, " &
                                    "round((Cijena/7.5345),2) AS Cijena, " &
                                    "round(((Cijena * Kolicina)/7.5345),2), " &
                                    "round((Skonto/7.5345),2) AS Skonto, " &
                                    "round((PorezIznos/7.5345),2) AS PorezIznos, " &
                                    "round((Ukupno/7.5345),2) AS Ukupno, -1,null " &
                                    "FROM PonudaArtikliProlazni WHERE IDPonuda = @ID ORDER BY rbr"
                    End If
                Else
                    ' RUC is the line value minus discount minus purchase cost times quantity,
                    ' with a missing purchase price counted as 0. For example, price 10, quantity
                    ' 3, discount 5 and purchase 6 give 30-5-18 = 7.
                    Komanda1.CommandText = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno, artikal,((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina) AS RUC FROM PonudaArtikli WHERE IDPonuda = @ID ORDER BY rbr"

                    If jeEuro = True Then
                        Komanda1.CommandText = "SELECT Sifra, Naziv, Kolicina, round((NabCijena/7.5345),2) AS NabCijena, " &
                                    "round((Rabat/7.5345),2) AS Rabat, " &
                                    "round((Cijena/7.5345),2) AS Cijena, " &
                                    "round(((Cijena * Kolicina)/7.5345),2), " &
                                    "round((Skonto/7.5345),2) AS Skonto, " &
                                    "round((PorezIznos/7.5345),2) AS PorezIznos, " &
                                    "round((Ukupno/7.5345),2) AS Ukupno, " &
                                    "artikal," &
                                    "round((((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina))/7.5345,2) AS RUC " &
                                    "FROM PonudaArtikli WHERE IDPonuda = @ID ORDER BY rbr"

                    End If
                End If


                Citac = Komanda1.ExecuteReader

                Red = Nothing
                redni = 1

                With Citac

                    ' Copies fields by position and numbers the rows from 1 in the query's rbr
                    ' order.
                    While .Read
                        Red = Me.m_Tablica.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            Red(i) = .Item(i)
                        Next
                        Red.Item("rbr") = redni
                        Me.m_Tablica.Rows.Add(Red)
                        redni += 1

                    End While

                End With
                Citac.Close()
                'Punjenje tablice uplata
                If Me.Uredi = 0 Then
                    Komanda1.CommandText = "SELECT Broj, Datum, Ukupno, Porez, Sveukupno FROM AvansRacun WHERE IDPonuda = @ID ORDER BY Broj"

                Else
                    Komanda1.CommandText = "SELECT Broj, Datum, Ukupno, Porez, Sveukupno FROM AvansRacun WHERE IDPonuda = @ID AND ID <> " & Me._IDAvansRacun.ToString & " ORDER BY Broj"
                End If

                Citac = Komanda1.ExecuteReader
                With Citac
                    While .Read
                        Red = Me._TablicaPopisRacunaUplata.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            Red(i) = .Item(i)
                        Next

                        ' Under conversion, advances dated before 2023 have Sveukupno divided for
                        ' summing, while SveukupnoPrikaz keeps the stored figure. For all other
                        ' rows both columns hold the same value.
                        If jeEuro = True Then
                            If CDate(Red("Datum")).Year < 2023 And Me._Datum.Year > 2022 Then

                                Red("SveukupnoPrikaz") = Red("Sveukupno")
                                Red("Sveukupno") = Math.Round(CDec(Red("Sveukupno")) / 7.5345, 2, MidpointRounding.AwayFromZero)
                            Else
                                Red("SveukupnoPrikaz") = Red("Sveukupno")
                            End If


                        Else
                            Red("SveukupnoPrikaz") = Red("Sveukupno")

                        End If

                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                ' "00#/" & "yyyy")
                                Red("BrojString") = (Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy"))
                            Case 1
                                'yyyy-MM##
                                Red("BrojString") = (Format(.Item("Datum"), "yyyy") & "-" & Format(.Item("Datum"), "MM") & Format(.Item("Broj"), "00#"))
                            Case 2
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim CustomString As String = bOpcijeTvrtka.NumeriranjeCustomString

                                    CustomString = CustomString.Replace("<G>", Format(.Item("Datum"), "%y"))
                                    CustomString = CustomString.Replace("<GG>", Format(.Item("Datum"), "yy"))
                                    CustomString = CustomString.Replace("<GGG>", Format(.Item("Datum"), "yyy"))
                                    CustomString = CustomString.Replace("<GGGG>", Format(.Item("Datum"), "yyyy"))
                                    CustomString = CustomString.Replace("<M>", Format(.Item("Datum"), "%M"))
                                    CustomString = CustomString.Replace("<MM>", Format(.Item("Datum"), "MM"))
                                    CustomString = CustomString.Replace("<MMM>", Format(.Item("Datum"), "MMM"))
                                    CustomString = CustomString.Replace("<MMMM>", Format(.Item("Datum"), "MMMM"))
                                    CustomString = CustomString.Replace("<D>", Format(.Item("Datum"), "%d"))
                                    CustomString = CustomString.Replace("<DD>", Format(.Item("Datum"), "dd"))
                                    CustomString = CustomString.Replace("<DDD>", Format(.Item("Datum"), "ddd"))
                                    CustomString = CustomString.Replace("<DDDD>", Format(.Item("Datum"), "dddd"))
                                    CustomString = CustomString.Replace("<B>", .Item("Broj").ToString)

                                    For t = 1 To CustomString.Length - 1
                                        Dim Oznaka As String = "<"
                                        For j = 0 To t
                                            Oznaka &= "B"
                                        Next
                                        Oznaka &= ">"

                                        Dim formatBroja As String = String.Empty

                                        For j = 0 To t - 1
                                            formatBroja &= "0"
                                        Next
                                        formatBroja &= "#"

                                        CustomString = CustomString.Replace(Oznaka, Format(.Item("Broj"), formatBroja))

                                    Next

                                    Red("BrojString") = CustomString

                                Else
                                    Red("BrojString") = (Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy"))

                                End If

                        End Select


                        Me._TablicaPopisRacunaUplata.Rows.Add(Red)
                    End While

                End With
                Citac.Close()
                'KOLIKO JE PLACENO DO SAD
                Try
                    ' SUM over an empty table yields DBNull, CDec then throws, and the catch sets
                    ' Placeno to 0.
                    Me._Placeno = CDec(Me._TablicaPopisRacunaUplata.Compute("SUM(Sveukupno)", String.Empty))
                Catch ex As Exception
                    Me._Placeno = 0 'prvi put nema ukupno
                End Try

                ' A new invoice proposes the remaining balance as its payment, for example 1000 -
                ' 600 = 400. Because mjenjam is True, the setter only stores the value and
                ' notifies.
                If Me.Uredi = 0 Then Me.Uplata = Me._PonudaSveukupno - Me._Placeno

                ' One row per TBP and rate, holding the summed line totals, with the highest rate
                ' first.
                If Me._PonudaJeProlazna = True Then
                    Komanda1.CommandText = "SELECT TBP, PorezStopa,  SUM(Ukupno) AS Iznos FROM PonudaArtikliProlazni WHERE IDPonuda = @ID GROUP BY TBP, PorezStopa ORDER BY PorezStopa DESC"

                    If jeEuro = True Then
                        Komanda1.CommandText = "SELECT TBP, PorezStopa,  round((SUM(Ukupno)/7.5345),2) AS Iznos FROM PonudaArtikliProlazni WHERE IDPonuda = @ID GROUP BY TBP, PorezStopa ORDER BY PorezStopa DESC"

                    End If

                Else
                    Komanda1.CommandText = "SELECT TBP, PorezStopa, SUM(Ukupno) AS Iznos FROM PonudaArtikli WHERE IDPonuda = @ID GROUP BY TBP, PorezStopa ORDER BY PorezStopa DESC"

                    If jeEuro = True Then
                        Komanda1.CommandText = "SELECT TBP, PorezStopa, round((SUM(Ukupno)/7.5345),2) AS Iznos FROM PonudaArtikli WHERE IDPonuda = @ID GROUP BY TBP, PorezStopa ORDER BY PorezStopa DESC"

                    End If
                End If

                'Ispunjavanje tablice poreza sa porezima koji se nalaze u tablici...
                Citac = Komanda1.ExecuteReader(CommandBehavior.CloseConnection)

                With Citac
                    While .Read
                        Red = Me._TablicaPorezi.NewRow

                        ' Column 0 (TBP) goes into IDPorez and column 1 (the rate) into Stopa. The
                        ' share is the group total over one hundredth of the grand total, so 800
                        ' of 1000 gives 80. A zero grand total throws, and the catch shows the
                        ' message.
                        Red(0) = .Item(0)
                        Red(1) = .Item(1)
                        Red("PostotakUIznosu") = CDec(.Item("Iznos")) /
                            (Me._PonudaSveukupno / 100)
                        Me._TablicaPorezi.Rows.Add(Red)

                    End While
                End With
                Citac.Close()
                ' The split can run only now, when both Uplata and the tax shares are known. For
                ' foreign-currency offers a fresh rate is then fetched; for an edited invoice this
                ' replaces the rate read by UcitajFakturu.
                Me.RasporediPoreze()


                If PonudaJeIno = True Then
                    TraziTecaj()
                    RacunajTecaj(0)
                End If


            Catch ex As Exception

                MsgBox(ex.Message)
            Finally
                Me.mjenjam = False
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Loads the stored advance identified by _IDAvansRacun, including its offer id, and then its
    ''' e-invoice extension. The editing constructor calls it before UcitajPonudu, which needs the
    ''' date and offer id set here.
    ''' </summary>
    Public Function UcitajFakturu() As Integer


        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                Veza.Open()

                Dim tSQL As String


                tSQL = String.Empty


                tSQL = "SELECT Datum, Broj, BrojDodatno, Komentar, IDNacPlac, Izradio, " &
                            "Model, " &
                            "PozivBroj, " &
                            "Sveukupno, IDPonuda, IDOperater, " &
                            "IDValuta, Jedinica, Tecaj " &
                            "FROM AvansRacun WHERE ID = @ID"

                Dim Komanda1 As New SQLiteCommand(tSQL, Veza)


                Komanda1.Parameters.AddWithValue("@ID", Me._IDAvansRacun)

                Dim Citac As SQLiteDataReader = Komanda1.ExecuteReader(CommandBehavior.SingleRow)
                If Citac.Read Then
                    With Citac
                        ' The reads by index depend on the SELECT column order: 0 is Datum, 1
                        ' Broj, 3 Komentar, 4 IDNacPlac, 5 Izradio, 8 Sveukupno, 9 IDPonuda and 10
                        ' IDOperater.
                        Me._Datum = .GetDateTime(0)
                        ' Aligning the old date with the loaded one means a later Datum assignment
                        ' triggers renumbering only on a real day change.
                        Me._StariDatum = Me._Datum
                        Me.m_Broj = .GetInt32(1)

                        If Not .IsDBNull(3) Then
                            Me._Komentar = .GetString(3)
                        End If

                        If Not .IsDBNull(4) Then
                            Me._NacinPlacanja = .GetInt32(4)
                        End If
                        If Not .IsDBNull(5) Then
                            Me._Izradio = .GetString(5)
                        End If
                        If .Item("IDValuta").ToString.Length > 0 Then


                            Me._IDValute = CInt(.Item("IDValuta"))

                            If _IDValute.ToString <> kGlavna.DajParametarOsnovneValute("Id", _Datum).ToString Then
                                Me._PonudaJeIno = True
                            Else
                                Me._PonudaJeIno = False
                            End If
                            ' The rate and unit are read only when a currency is stored.
                            Me._TecajJedinica = CDec(.Item("Jedinica"))

                            Me._Tecaj = CDec(.Item("Tecaj"))

                        Else
                            Me._PonudaJeIno = False
                        End If
                        If Not .IsDBNull(8) Then
                            ' Writing the field directly skips the setter's recalculation. The tax
                            ' split runs later in UcitajPonudu.
                            Me._Uplata = .GetDecimal(8)
                        End If
                        Me._IDPonuda = .GetInt32(9)

                        If Not .IsDBNull(10) Then
                            Me._IDOperater = .GetInt32(10)
                        End If

                    End With

                End If
                Citac.Close()

                ' Reuses the open command and relies on the default document type 3.
                UcitajERacunDodatno(Komanda1, Me._IDAvansRacun)
            Catch ex As Exception

                MsgBox(ex.Message)
            Finally
                mjenjam = False
            End Try
        End Using
        ' Runs after mjenjam is reset, converting the stored amount with the stored rate.
        If PonudaJeIno = True Then
            RacunajTecaj(0)
        End If

    End Function
    ''' <summary>
    ''' Picks the next number. With a business unit set and advance fiscalisation on, kFiskalizacija
    ''' supplies it. Otherwise it takes the highest number stored in the invoice's calendar year
    ''' plus one, for example 41 gives 42 and no rows give 1. Records before the restart date are
    ''' ignored when numbering restarts from one.
    ''' </summary>
    Public Function NoviBroj() As Byte

        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True AndAlso kFiskalizacija.FiskalizacijaAvans = True Then
            Me.m_Broj = kFiskalizacija.DajBrojRacuna(2, _Datum)

        Else

            Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Veza.Open()

                    Dim Komanda1 As SQLiteCommand
                    Dim tSQL As String = "SELECT IFNULL(MAX(Broj),0) +1 FROM AvansRacun WHERE strftime('%Y',Datum) = '" & Me._Datum.Year.ToString & "'"
                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaAvans Then
                        tSQL &= " AND Datum >= @Datum"
                    End If
                    Komanda1 = New SQLiteCommand(tSQL, Veza)

                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaAvans Then
                        Komanda1.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                    End If


                    Dim mSiftra As Object

                    mSiftra = Komanda1.ExecuteScalar
                    ' A null or DBNull result falls back to 1 for yearly numbering, or to
                    ' NumeriranjeStart for any other interval. A query error shows a message and
                    ' leaves m_Broj unchanged.
                    If mSiftra IsNot Nothing Then
                        If Not mSiftra.Equals(DBNull.Value) Then
                            Me.m_Broj = CInt(mSiftra)
                        Else
                            If bOpcijeTvrtka.NumeriranjeInterval = 0 Then
                                Me.m_Broj = 1
                            Else
                                Me.m_Broj = bOpcijeTvrtka.NumeriranjeStart
                            End If
                        End If
                    Else
                        If bOpcijeTvrtka.NumeriranjeInterval = 0 Then
                            Me.m_Broj = 1
                        Else
                            Me.m_Broj = bOpcijeTvrtka.NumeriranjeStart
                        End If
                    End If


                Catch ex As Exception

                    MsgBox(ex.Message)
                Finally
                    Veza.Close()
                End Try
            End Using
        End If

    End Function
    ''' <summary>
    ''' Computes the next number the same way as NoviBroj but without assigning it, and reports
    ''' whether the current number equals it. For example, holding 42 when the highest stored number
    ''' is 41 gives True.
    ''' </summary>
    Public Function provjeriBrojJeSljedeci() As Boolean

        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena = True AndAlso kFiskalizacija.FiskalizacijaAvans = True Then
            Dim myBroj As Integer = kFiskalizacija.DajBrojRacuna(2, _Datum)
            Return myBroj = m_Broj
        Else

            Dim mBroj As Integer
            Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Veza.Open()

                    Dim Komanda1 As SQLiteCommand
                    Dim tSQL As String = "SELECT IFNULL(MAX(Broj),0) +1 FROM AvansRacun WHERE strftime('%Y',Datum) = '" & Me._Datum.Year.ToString & "'"
                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaAvans Then
                        tSQL &= " AND Datum >= @Datum"
                    End If
                    Komanda1 = New SQLiteCommand(tSQL, Veza)

                    If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaAvans Then
                        Komanda1.Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                    End If


                    Dim mSiftra As Object

                    mSiftra = Komanda1.ExecuteScalar
                    If mSiftra IsNot Nothing Then
                        If Not mSiftra.Equals(DBNull.Value) Then
                            mBroj = CInt(mSiftra)
                        Else
                            If bOpcijeTvrtka.NumeriranjeInterval = 0 Then
                                mBroj = 1
                            Else
                                mBroj = bOpcijeTvrtka.NumeriranjeStart
                            End If
                        End If
                    Else
                        If bOpcijeTvrtka.NumeriranjeInterval = 0 Then
                            mBroj = 1
                        Else
                            mBroj = bOpcijeTvrtka.NumeriranjeStart
                        End If
                    End If


                Catch ex As Exception

                    MsgBox(ex.Message)
                Finally
                    Veza.Close()
                End Try
            End Using

            ' If the query failed, mBroj stays 0, so the result is True only when m_Broj is also
            ' 0.
            Return mBroj = m_Broj
        End If

    End Function


    Private _MojID As String
    ''' <summary>
    ''' The key this instance holds in kGlavna.IntegeriAvansniRacuni. The Datum setter rewrites it,
    ''' and Dispose removes it.
    ''' </summary>
    Property MojID() As String
        Get
            Return _MojID
        End Get
        Set(value As String)
            _MojID = value
        End Set
    End Property

    ''' <summary>
    ''' Sets defaults, raises mjenjam, builds the tables and stamps the current time before loading
    ''' the offer, because loading needs the tables and the date. _Datum is set as a field, so the
    ''' setter's renumbering does not run, and NoviBroj assigns the number last. UcitajPonudu's
    ''' Finally lowers mjenjam again.
    ''' </summary>
    Public Sub New(ByVal m_id_ponude As Integer)
        ERacunDodatno = New ERacunEkstenzijaModel With {
               .InvoiceTypeCode = ERacunInvoiceTypeCode.node_386
           }
        Me._Komentar = String.Empty
        Me._NacinPlacanja = -1

        Me._IDValute = -1
        Me._Tecaj = 1
        Me._TecajJedinica = 1
        Me._IDPartner = -1
        Me._Izradio = String.Empty
        Me._IDOperater = -1
        Me.disposedValue = False
        Me.mjenjam = True
        Me._IDPonuda = m_id_ponude
        InicijalizirajTablice()
        Me._Datum = Now

        UcitajPonudu()
        NoviBroj()

    End Sub

    ''' <summary>
    ''' Loads the stored invoice first, so its date, offer id and rate are known, then builds the
    ''' tables and loads the offer into them. NoviBroj is not called, so the stored number is kept.
    ''' </summary>
    Public Sub New(ByVal m_id_avans As Integer, ByVal m_id_ponude As Integer)
        ERacunDodatno = New ERacunEkstenzijaModel With {
               .InvoiceTypeCode = ERacunInvoiceTypeCode.node_386
           }
        Me._Komentar = String.Empty
        Me._NacinPlacanja = -1

        Me._IDValute = -1
        Me._Tecaj = 1
        Me._TecajJedinica = 1
        Me._IDPartner = -1
        Me._Izradio = String.Empty
        Me._IDOperater = -1
        Me.disposedValue = False

        Me.Uredi = 1
        Me._IDAvansRacun = m_id_avans
        Me.mjenjam = True
        UcitajFakturu()
        InicijalizirajTablice()
        UcitajPonudu()

    End Sub
    'Event obavještava korisničko sučelje da se podaci promjenili
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
