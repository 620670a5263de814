' Builds one invoice from a chosen set of delivery notes and saves it. The constructor picks the
' next invoice number and, when no fiscal numbering is active, reserves it in the shared
' kGlavna.IntegeriFakture list. It then builds the working tables and loads the notes, and each
' change to their rows recomputes the five totals through the RowChanged handler. Datum, Odgoda
' and DatumValute keep each other in step, and moving Datum to another day requests a new number
' and moves the reservation with it. SpremiFakturu writes the invoice, its delivery-note links and
' new attachments in one transaction, mirrors the result into kFakture.Tablica and
' kDostavnice.Tablica, and Dispose releases the reservation. Sustav 1 switches every SQL statement
' to the "Malo" tables by replacing the table name in the text.
Option Compare Text
Imports System.Data.SQLite
Imports Baza.Fiskalizacija
Public Class NovaFakturaDostavnica
    Implements IDisposable, ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Privremena tablica u kojoj se čuvaju podaci dostavnica u tablici vizualno.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Privatna varijabla u kojoj se čuva ID partnera.
    ''' </summary>
    Private m_Partner As Integer = -1

    ''' <summary>
    ''' Privatna varijabla u kojoj se čuva Broj računa.
    ''' </summary>
    Private m_Broj As Integer


    ''' <summary>
    ''' Saved in the BrojDodatno column, and substituted for the "&lt;DODATNO&gt;" token when the
    ''' custom numbering pattern is expanded.
    ''' </summary>
    Private _BrojDodatno As String = String.Empty

    ''' <summary>
    ''' Privatna varijabla u kojoj se čuvaju dana valuta.
    ''' </summary>
    Private m_Odgoda As Integer = 0
    ''' <summary>
    ''' Assigned only in SpremiFakturu, as MAX(ID)+1 of the invoice table or 0 when that table is
    ''' empty. It keys the link rows and attachment rows written in the same transaction.
    ''' </summary>
    Private m_IDFakture As Integer
    ''' <summary>
    ''' Privatna varijabla u kojoj se čuva ukupan Iznos bez rabata.
    ''' </summary>
    Private m_Iznos As Decimal

    ''' <summary>
    ''' Privatna varijabla u kojoj se čuva ukupni rabat fakture.
    ''' </summary>
    Private m_Rabat As Decimal

    ''' <summary>
    ''' Privatna varijabla u kojoj se čuva Ukupan iznos nakon rabata.
    ''' </summary>
    Private m_Ukupno As Decimal

    ''' <summary>
    ''' Privatna varijabla u kojoj se čuva ukupan iznos poreza.
    ''' </summary>
    Private m_Porez As Decimal

    ''' <summary>
    ''' Privatna varijabla u kojoj se čuva konačan iznos fakture
    ''' </summary>
    Private m_SveUkupno As Decimal

    ''' <summary>
    ''' Invoice date. The constructor sets it from Now, so it carries a time of day. Its year drives
    ''' every numbering query and the reservation key, and the due date is derived as _Datum plus
    ''' m_Odgoda.
    ''' </summary>
    Private _Datum As Date

    ''' <summary>
    ''' Privatna varijabla u kojoj pratimo upisujemo li ili čistimo podatke na formi. Kako ne bi dolazilo do 
    ''' povratnih događaja.
    ''' </summary>
    Dim mjenjam As Boolean

    ''' <summary>
    ''' Privatna varijabla u kojoj se naznačuje koji se tip numeriranja koristi. 
    ''' </summary>
    ''' <remarks>0 - kontinuirano 
    ''' 1 - po godinama</remarks>
    Private _Numeriranje As Integer = 0
    ''' <summary>
    ''' Number used when _Numeriranje is not 0 and the year has no invoice yet; see NoviBroj and
    ''' provjeriBrojJeSljedeci.
    ''' </summary>
    Private _NumerStart As Integer = 1

    ''' <summary>
    ''' 0 or 1. Value 1 routes SQL to the "Malo" tables and selects FiskalizacijaMaloprodaja instead
    ''' of FiskalizacijaVeleprodaja. The Sustav setter stores nothing, so the constructor's value
    ''' stays for the life of the instance.
    ''' </summary>
    Private _Sustav As Integer = 0

    ''' <summary>
    ''' Updated by the Datum setter when the reservation moves to a new number; otherwise it changes
    ''' only through StariBroj.
    ''' </summary>
    Private _StariBroj As Integer
    ''' <summary>
    ''' An empty comment is written as NULL, both to the database and to the cached invoice row.
    ''' </summary>
    Private _Komentar As String = String.Empty
    ''' <summary>
    ''' Written as IDNacPlac to the database and as IDNacinPlacanja to the cached row.
    ''' </summary>
    Private _NacinPlacanja As Integer = -1
    ''' <summary>
    ''' Attachment list. Rows whose ID is null are treated as new and are inserted by SpremiFakturu;
    ''' rows that have an ID are left alone.
    ''' </summary>
    Private _TablicaDatoteke As DataTable

    ''' <summary>
    ''' Privatna varijabla pohranjuje model plaćanja.
    ''' </summary>
    Private _Model As String = "00"

    ''' <summary>
    ''' Privatna varijabla pohranjuje poziv na broj.
    ''' </summary>
    Private _PozivNaBroj As String = String.Empty
    ''' <summary>
    ''' An empty value is saved as NULL, the same as Komentar, Model and PozivNaBroj.
    ''' </summary>
    Private _Izradio As String = String.Empty
    ''' <summary>
    ''' Reservation key: the number, the year and Sustav joined as text. For example, number 15 with
    ''' Sustav 0 gives "15", then the four-digit year, then "0". It stays Nothing when the
    ''' constructor makes no reservation.
    ''' </summary>
    Private _MojID As String
    ''' <summary>
    ''' Private varijabla pohranjuje stari datum računa kod izmjena.
    ''' </summary>
    Private _StariDatum As Date
    ''' <summary>
    ''' Number that was current before the last Broj assignment. provjeriPozivNaBroj uses it to
    ''' recognise a payment reference that is still in its automatic form.
    ''' </summary>
    Private m_Broj_stari As Integer
    ''' <summary>
    ''' Saved as IDOperater with the invoice; -1 until a caller sets IDOperater.
    ''' </summary>
    Private _IDOperater As Integer = -1
    ''' <summary>
    ''' Custom property IDFakture skrivena iza polja.
    ''' </summary>
    ''' <value>IDFakture</value>
    ''' <returns>m_IDFakture vraća privatnu varijablu.</returns>
    Public Property IDFakture() As Integer
        Get
            Return m_IDFakture
        End Get
        Set(ByVal value As Integer)
            ' SpremiFakturu overwrites m_IDFakture directly with the next free ID, so a value set
            ' here is replaced on save without a PropertyChanged for IDFakture.
            m_IDFakture = value
            NotifyPropertyChanged("IDFakture")
        End Set
    End Property

    ''' <summary>
    ''' Custom Property TablicaDatoteke skrivena iza polja
    ''' </summary>
    ''' <value>_TablicaDatoteke</value>
    ''' <returns>_TablicaDatoteke vraća privatnu varijablu</returns>
    Public Property TablicaDatoteke() As DataTable
        Get
            Return _TablicaDatoteke
        End Get
        Set(ByVal value As DataTable)
            ' SpremiFakturu reads the ID, FileName and FilePath columns from whatever table is
            ' assigned here, so a replacement table needs those columns.
            _TablicaDatoteke = value
            NotifyPropertyChanged("TablicaDatoteke")
        End Set
    End Property

    ''' <summary>
    ''' Custom Property Model skrivena iza polja.
    ''' </summary>
    ''' <value>_Model</value>
    ''' <returns>_Model vraće privatnu varijablu.</returns>
    Public Property Model() As String
        Get
            Return _Model
        End Get
        Set(ByVal value As String)
            _Model = value
            NotifyPropertyChanged("Model")
        End Set
    End Property

    ''' <summary>
    ''' Custom Property PozivNaBroj skrivena iza polja.
    ''' </summary>
    ''' <value>_PozivNaBroj</value>
    ''' <returns>_PozivNaBroj vraće privatnu varijablu.</returns>
    Public Property PozivNaBroj() As String
        Get
            Return _PozivNaBroj
        End Get
        Set(ByVal value As String)
            ' Once this holds anything other than the automatic "number-year" text, later number
            ' changes leave it untouched; see provjeriPozivNaBroj.
            _PozivNaBroj = value
            NotifyPropertyChanged("PozivNaBroj")
        End Set
    End Property

    ''' <summary>
    ''' Custom Property Izradio skrivena iza polja.
    ''' </summary>
    ''' <value>_Izradio</value>
    ''' <returns>_Izradio vraća privatnu varijablu</returns>
    Public Property Izradio() As String
        Get
            Return _Izradio
        End Get
        Set(ByVal value As String)
            _Izradio = value
            NotifyPropertyChanged("Izradio")
        End Set
    End Property

    ''' <summary>
    ''' Custom property NacinPlacanja skrivena iza polja.
    ''' </summary>
    ''' <value>_NacinPlacanja</value>
    ''' <returns>_NacinPlacanja vraća privatnu varijablu.</returns>
    Public Property NacinPlacanja() As Integer
        Get
            Return _NacinPlacanja
        End Get
        Set(ByVal value As Integer)
            ' Unlike most neighbouring setters, this one raises no PropertyChanged.
            _NacinPlacanja = value
        End Set
    End Property

    ''' <summary>
    ''' Privatna variajbla u kojoj se sprema datum valute.
    ''' </summary>
    Private _DatumValute As Date
    ''' <summary>
    '''  Oznaka čijim datumom se mjeji datumValute
    ''' </summary>
    Private _MjenjamDatumValute As Boolean

    ''' <summary>
    ''' Custom property DatumValute vraća privatnu varijablu i provjerava je li nastao povratni događaj koji izavao
    ''' promjenu datuma valute.
    ''' </summary>
    ''' <value>_DatumValute</value>
    ''' <returns>_DatumValute vraća privatnu varijablu.</returns>
    ''' <remarks>Privatnu varijablu je moguće mijenjati, te se u slučaju promjene varij, te
    ''' ako nastane povratni događaj, mijenjamo i odagodu.</remarks>
    Public Property DatumValute() As Date
        Get
            Return _DatumValute
        End Get
        Set(ByVal value As Date)
            _DatumValute = value

            ' _MjenjamDatumValute stops Datum, Odgoda and DatumValute from calling each other
            ' without end. The setter that starts a change raises the flag, so the nested setter
            ' only stores its value. For example, if Datum is day D and DatumValute is set to
            ' D+30, Odgoda becomes 30, and the Odgoda setter sees the flag and does not write
            ' DatumValute back.
            If Not _MjenjamDatumValute Then
                _MjenjamDatumValute = True
                ' A due date earlier than _Datum yields a negative Odgoda.
                Odgoda = DateDiff(DateInterval.Day, _Datum, _DatumValute)
                _MjenjamDatumValute = False
            End If
            NotifyPropertyChanged("DatumValute")
        End Set
    End Property


    ''' <summary>
    ''' Custom property Odgoda vraća privatnu varijablu i provjerava je li nastao povratni događaj
    ''' promjenom odgode koji mjenja sa Datum Valute.
    ''' </summary>
    ''' <value>_Odgoda</value>
    ''' <returns>_Odgoda vraća privatnu varijablu.</returns>
    ''' <remarks>Ako postoji Povratni događaj koji mjenja Datuma valute, kada se odgoda promjeni mjenjamo 
    ''' datumValute i stavljamo DatumValute = _Datum + Odgoda</remarks>
    Public Property Odgoda() As Integer
        Get
            Return m_Odgoda
        End Get
        Set(ByVal value As Integer)

            m_Odgoda = value

            ' A direct change of Odgoda moves the due date to _Datum plus that many days; for
            ' example, 15 gives a DatumValute 15 days after the invoice date. The nested
            ' DatumValute setter sees the flag and does not recompute Odgoda.
            If Not _MjenjamDatumValute Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If

            NotifyPropertyChanged("Odgoda")
        End Set
    End Property


    ''' <summary>
    ''' Oznaka rezerviranog broja fakture.
    ''' </summary>
    ''' <value>_MojID</value>
    ''' <returns>_MojID vraća privatnu varijablu.</returns>
    Public Property MojID() As String
        Get
            Return _MojID
        End Get
        Set(ByVal value As String)
            ' Setting this does not touch kGlavna.IntegeriFakture, but Dispose later removes
            ' whatever key this holds from that list.
            _MojID = value
        End Set
    End Property

    ''' <summary>
    ''' Custom property Datum računa vraća privatnu varijablu, a kod postavljanja se datum valute 
    ''' pomiče za broj dana jednak odgodi.
    ''' </summary>
    ''' <value>_Datum</value>
    ''' <returns> _Datum vraća privatnu varijablu.</returns>
    ''' <remarks>Ako se datum promijeni, traži se novi broj računa.
    ''' </remarks>
    Public Property Datum() As Date
        Get
            Return _Datum
        End Get
        Set(ByVal value As Date)
            _Datum = value

            ' Keeps the due date at the same Odgoda distance from the new invoice date.
            If Not _MjenjamDatumValute Then
                _MjenjamDatumValute = True
                DatumValute = _Datum.AddDays(m_Odgoda)
                _MjenjamDatumValute = False
            End If
            ' Only the date parts are compared, so a change of time within the same day keeps the
            ' number. The constructor sets _StariDatum equal to _Datum, so only a later change of
            ' day renumbers.
            If _StariDatum.Date <> _Datum.Date Then
                ' NoviBroj writes the m_Broj field directly and refreshes PozivNaBroj, but it does
                ' not consult the reservation list; the loop below handles that.
                NoviBroj()
                ' Key for the freshly chosen number in the same shape as _MojID, so the two can be
                ' compared directly.
                Dim sTest As String = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                ' An instance that holds a reservation steps past numbers that other open
                ' invoices hold or that already exist in the database. Both loops advance through
                ' Broj, so PozivNaBroj follows each step.
                If MojID IsNot Nothing Then


                    ' The loop stops as soon as the key is this instance's own reservation, so its
                    ' own number is not skipped, or when the key is reserved by no one. For
                    ' example, if NoviBroj returns 15 and 15 and 16 are reserved elsewhere, the
                    ' loop moves to 17, provided 17 is not already in the database.
                    While sTest <> _MojID AndAlso kGlavna.IntegeriFakture.Contains(sTest)
                        Broj += 1
                        ' BrojPostoji checks the current m_Broj against _Datum's year, so each
                        ' increment is tested again.
                        While BrojPostoji()
                            Broj += 1
                        End While
                        sTest = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    End While

                End If
                ' When this instance holds a reservation, its list entry is replaced in place by
                ' the new key. The new number is then taken for other instances, and the old
                ' number becomes free.
                If Not kGlavna.IntegeriFakture.IndexOf(_MojID) = -1 Then
                    kGlavna.IntegeriFakture(kGlavna.IntegeriFakture.IndexOf(_MojID)) = sTest
                    ' Records the number now held, together with the new key stored on the next
                    ' line.
                    _StariBroj = m_Broj
                    _MojID = sTest
                End If

            End If
            ' Remembered so that later sets within the same day do not trigger renumbering.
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

    Public Property StariBroj() As Integer
        Get
            Return _StariBroj
        End Get
        Set(ByVal value As Integer)
            _StariBroj = value
        End Set
    End Property

    ''' <summary>
    ''' Vraća dodatni broj računa.
    ''' </summary>
    ''' <value>_BrojDodatno</value>
    ''' <returns>_BrojDodatno vraća privatnu varijablu.</returns>
    Public Property BrojDodatno() As String
        Get
            Return _BrojDodatno
        End Get
        Set(ByVal value As String)
            _BrojDodatno = value
        End Set
    End Property

    ''' <summary>
    ''' Custom property Tablica vraća vrijednost privatne varijable m_Tablica.
    ''' </summary>
    ''' <value>m_Tablica</value>
    ''' <returns>m_Tablica vraća vrijednost privatne varijable m_Tablica.</returns>
    ''' <remarks>Privatnu varijablu nemoguće postaviti.</remarks>
    Public Property Tablica() As DataTable
        Get
            ' Callers edit the rows of this table directly, and each row change or deletion reruns
            ' the totals in m_TablaArtikli_RowChanged.
            Return m_Tablica
        End Get
        Set(ByVal value As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' Custom property partner vraća privatnu varijablu ili ga postavlja.
    ''' </summary>
    ''' <value>m_Partner</value>
    ''' <returns>m_Partner vraća privatnu varijablu.</returns>
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal value As Integer)
            ' PopuniDostavnice overwrites m_Partner with the partner of the earliest loaded
            ' delivery note, so a value set before construction finishes does not survive.
            m_Partner = value
        End Set
    End Property

    ''' <summary>
    ''' Custom property Broj za postavljanje broja računa na formi.
    ''' </summary>
    ''' <value>m_Broj</value>
    ''' <returns>m_Broj vraća privatnu varijablu.</returns>
    Public Property Broj() As Integer
        Get
            Return m_Broj
        End Get
        Set(ByVal value As Integer)
            m_Broj = value
            NotifyPropertyChanged("Broj")
            ' Runs before m_Broj_stari is updated, so it can still compare PozivNaBroj with the
            ' automatic form of the previous number.
            provjeriPozivNaBroj()
            m_Broj_stari = m_Broj
        End Set
    End Property

    ''' <summary>
    ''' Rewrites PozivNaBroj as "number-year" only when it is empty or still equals the automatic
    ''' text for the previous number, so a reference typed by the user is kept. For example, with
    ''' m_Broj_stari 15 and PozivNaBroj "15-" plus the year, setting Broj to 16 gives "16-" plus the
    ''' year, while a reference "ABC" stays as it is.
    ''' </summary>
    Private Function provjeriPozivNaBroj() As Byte

        If _PozivNaBroj.Length = 0 OrElse _PozivNaBroj = m_Broj_stari.ToString & "-" & _Datum.Year.ToString Then
            ' Goes through the PozivNaBroj property, so bound controls receive PropertyChanged.
            PozivNaBroj = m_Broj.ToString & "-" & _Datum.Year.ToString
        End If

    End Function

    ''' <summary>
    ''' Custom property Iznos za postavljanje ukupnog iznosa bez rabata na formi.
    ''' </summary>
    ''' <value>m_Iznos</value>
    ''' <returns>m_Iznos vraća privatnu varijablu.</returns>
    Public Property Iznos() As Decimal
        Get
            Return m_Iznos
        End Get
        Set(ByVal value As Decimal)
            ' m_TablaArtikli_RowChanged writes all five totals through these setters, so each
            ' recomputation raises PropertyChanged once per total.
            m_Iznos = value
            NotifyPropertyChanged("Iznos")
        End Set
    End Property


    ''' <summary>
    ''' Custom property Rabat vraća privatnu varijablu ili postavlja iznos rabata faktre.
    ''' </summary>
    ''' <value>m_Rabat </value>
    ''' <returns>m_Rabat vraća privatnu varijablu.</returns>
    Public Property Rabat() As Decimal
        Get
            Return m_Rabat
        End Get
        Set(ByVal value As Decimal)
            m_Rabat = value
            NotifyPropertyChanged("Rabat")
        End Set
    End Property


    ''' <summary>
    ''' Custom property Ukupno vraća privatnu varijablu ili postavlja ukupan Iznos bez Posreza.
    ''' </summary>
    ''' <value>m_Ukupno </value>
    ''' <returns>m_Ukupno vraća privatnu varijablu.</returns>
    Public Property Ukupno() As Decimal
        Get
            Return m_Ukupno
        End Get
        Set(ByVal value As Decimal)
            m_Ukupno = value
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property

    ''' <summary>
    ''' Custom property Porez vraća privatnu varijablu ili postavlja iznos poreza fakture.
    ''' </summary>
    ''' <value>m_Porez </value>
    ''' <returns>m_Porez vraća privatnu varijablu.</returns>
    Public Property Porez() As Decimal
        Get
            Return m_Porez
        End Get
        Set(ByVal value As Decimal)
            m_Porez = value
            NotifyPropertyChanged("Porez")
        End Set
    End Property

    ''' <summary>
    ''' Custom Property SveUkupno vraća privatnu varijablu ili postavlja ukupni iznos fakture sa porezom.
    ''' </summary>
    ''' <value>m_SveUkupno</value>
    ''' <returns>m_SveUkupno vraća privatnu varijablu.</returns>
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
    ''' Procedura koja inicijalizira tablicu u kojoj se skupljaju podaci.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        ' Column order matters. PopuniDostavnice copies reader fields by position into the first
        ' eight columns, so the order IDDostavnica, Datum, Iznos, RabatIznos, Ukupno, PorezIznos,
        ' Sveukupno, Dostavnica must follow ID, Datum, Iznos, Rabat, Ukupno, Porez, Sveukupno,
        ' Broj in its SELECT.
        m_Tablica = New DataTable
        Dim m_Kolone As DataColumnCollection = m_Tablica.Columns

        m_Kolone.Clear()
        m_Kolone.Add("IDDostavnica", GetType(Integer))
        m_Kolone.Add("Datum", GetType(Date))
        m_Kolone.Add("Iznos", GetType(Decimal))
        m_Kolone.Add("RabatIznos", GetType(Decimal))
        m_Kolone.Add("Ukupno", GetType(Decimal))
        m_Kolone.Add("PorezIznos", GetType(Decimal))
        m_Kolone.Add("Sveukupno", GetType(Decimal))
        m_Kolone.Add("Dostavnica", GetType(String))
        m_Kolone.Add("rbr", GetType(Integer))
        ' rbr counts up from the default seed 0 in steps of 1, so rows get 0, 1, 2 in load order,
        ' which is date order. SpremiFakturu saves this value as rbr in the link table.
        m_Tablica.Columns("rbr").AutoIncrement = True
        m_Tablica.Columns("rbr").AutoIncrementStep = 1


        ' Both events go to the same handler, so additions, edits and deletions all recompute the
        ' totals. The handlers are attached before PopuniDostavnice loads rows, so the loaded
        ' notes are already counted in the totals.
        AddHandler m_Tablica.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf m_TablaArtikli_RowChanged

        _TablicaDatoteke = New DataTable("Datoteke")

        Dim t_kolone As DataColumnCollection = _TablicaDatoteke.Columns
        t_kolone.Add("ID", GetType(Integer))
        t_kolone.Add("FileName", GetType(String))
        t_kolone.Add("FilePath", GetType(String))
        ' Computed display column. When FilePath is null, the concatenation inside ISNULL is null,
        ' so only FileName shows. For example, FileName "a.pdf" with FilePath "p" displays "a.pdf
        ' (p)".
        t_kolone.Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")
    End Function


    ''' <summary>
    ''' Loads the requested delivery notes into m_Tablica, ordered by date. Each row gets a display
    ''' number built in the same formats SpremiFakturu uses for the invoice, chosen by
    ''' bOpcijeTvrtka.NumeriranjeRacuna. Any error goes to a message box, and rows read before it
    ''' stay in the table.
    ''' </summary>
    Private Function PopuniDostavnice(ByVal integeri As Integer()) As Byte

        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim sSQL As String

                Dim dRow As DataRow
                Dim dr As SQLiteDataReader

                ' The WHERE clause becomes a chain of ORs. For example, IDs {3, 7} give "WHERE ID
                ' = 3 OR ID = 7 ORDER BY Datum". An empty array leaves nothing after WHERE, so the
                ' query fails into the message box and no rows are loaded.
                sSQL = "SELECT ID, Datum, Iznos, Rabat, Ukupno, Porez, Sveukupno, Broj, Partner FROM Dostavnice WHERE "
                Dim bPrva As Boolean
                For i As Integer = 0 To integeri.Length - 1
                    If Not bPrva Then
                        sSQL &= "ID = " & integeri(i).ToString
                        bPrva = True
                    Else
                        sSQL &= " OR ID = " & integeri(i).ToString
                    End If
                Next
                sSQL &= " ORDER BY Datum"

                If _Sustav = 1 Then
                    ' Only the table name contains "Dostavnice", so the replace switches just the
                    ' table.
                    sSQL = sSQL.Replace("Dostavnice", "DostavniceMalo")
                End If
                cn.Open()
                ' CloseConnection makes closing the reader also close cn.
                dr = New SQLiteCommand(sSQL, cn).ExecuteReader(CommandBehavior.CloseConnection)
                dRow = Nothing
                bPrva = False
                With dr
                    While .Read

                        If Not bPrva Then
                            ' The first row read, which is the earliest by date, sets the invoice
                            ' partner; partners on later rows are not compared with it.
                            m_Partner = !Partner
                            bPrva = True
                        End If

                        dRow = m_Tablica.NewRow

                        ' FieldCount - 2 leaves out the last field, Partner. With 9 fields,
                        ' indexes 0 to 7 are copied, and index 7, Broj, lands in Dostavnica only
                        ' until dt replaces it below.
                        For i As Integer = 0 To .FieldCount - 2
                            dRow(i) = .Item(i)
                        Next

                        Dim dt As String

                        Select Case bOpcijeTvrtka.NumeriranjeRacuna
                            Case 0
                                ' The "00#" format pads the number to at least three digits: 7
                                ' becomes "007" and 1234 stays "1234", followed by "/" and the
                                ' four-digit year.
                                dt = Format(!Broj, "00#") & "/" & Format(!Datum, "yyyy")
                            Case 1
                                ' The four-digit year, a dash, the two-digit month and then the
                                ' padded number, so number 7 in March ends in "-03007".
                                dt = Format(!Datum, "yyyy") & "-" & Format(!Datum, "MM") & Format(!Broj, "00#")
                            Case 2
                                ' The tokens do not overlap, because each includes its closing
                                ' ">". "<G>" therefore never matches inside "<GG>", and the order
                                ' of these replacements does not change the result.
                                If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                    Dim sString As String = bOpcijeTvrtka.NumeriranjeCustomString
                                    sString = sString.Replace("<G>", Format(!Datum, "%y"))
                                    sString = sString.Replace("<GG>", Format(!Datum, "yy"))
                                    sString = sString.Replace("<GGG>", Format(!Datum, "yyy"))
                                    sString = sString.Replace("<GGGG>", Format(!Datum, "yyyy"))
                                    sString = sString.Replace("<M>", Format(!Datum, "%M"))
                                    sString = sString.Replace("<MM>", Format(!Datum, "MM"))
                                    sString = sString.Replace("<MMM>", Format(!Datum, "MMM"))
                                    sString = sString.Replace("<MMMM>", Format(!Datum, "MMMM"))
                                    sString = sString.Replace("<D>", Format(!Datum, "%d"))
                                    sString = sString.Replace("<DD>", Format(!Datum, "dd"))
                                    sString = sString.Replace("<DDD>", Format(!Datum, "ddd"))
                                    sString = sString.Replace("<DDDD>", Format(!Datum, "dddd"))
                                    sString = sString.Replace("<B>", (!Broj).ToString)

                                    ' The outer loop creates tokens of two or more B's, each
                                    ' matched to a zero-padded format with that many digits: i = 1
                                    ' gives "<BB>" with "0#", and i = 2 gives "<BBB>" with "00#".
                                    ' For example, "<BBBB>" with number 42 becomes "0042".
                                    For i As Integer = 1 To sString.Length - 1
                                        Dim sBroj As String = "<"
                                        For j As Integer = 0 To i
                                            sBroj &= "B"
                                        Next
                                        sBroj &= ">"

                                        Dim s As String = String.Empty
                                        For j As Integer = 0 To i - 1
                                            s &= "0"
                                        Next
                                        s &= "#"
                                        sString = sString.Replace(sBroj, Format(!Broj, s))
                                    Next
                                    ' Replaced last, with this instance's _BrojDodatno, which is
                                    ' empty unless a caller has set it.
                                    sString = sString.Replace("<DODATNO>", _BrojDodatno)
                                    dt = sString
                                Else
                                    ' An empty custom pattern falls back to the same text as case
                                    ' 0.
                                    dt = Format(!Broj, "00#") & "/" & Format(!Datum, "yyyy")
                                End If
                        End Select
                        dRow("Dostavnica") = dt
                        m_Tablica.Rows.Add(dRow)

                    End While
                    .Close()
                    dr = Nothing
                End With
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Procedura u kojoj se računaju iznosi i porez na promjenu tablice dostavnica.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)

        ' Each total is summed over the whole table with Compute. When no rows remain, Compute
        ' returns DBNull, the assignment to the Decimal property throws, and the Catch sets that
        ' total to 0. Deleting the last note therefore zeroes all five totals. RowDeleted fires
        ' after the row is marked deleted, and Compute skips deleted rows, so a removal lowers the
        ' sums.
        If Not mjenjam Then
            Try
                Iznos = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")
            Catch ex As Exception
                Iznos = 0
            End Try
            Try
                Rabat = m_Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")
            Catch ex As Exception
                Rabat = 0
            End Try
            Try
                Ukupno = m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL")
            Catch ex As Exception
                Ukupno = 0
            End Try
            Try
                Porez = m_Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL")
            Catch ex As Exception
                Porez = 0
            End Try
            Try
                SveUkupno = m_Tablica.Compute("SUM(Sveukupno)", "Sveukupno IS NOT NULL")
            Catch ex As Exception
                SveUkupno = 0
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Funkcija u kojoj čekiramo dali broj na formi postoji u bazi.
    ''' </summary>
    Public Function BrojPostoji() As Boolean

        ' Reports whether m_Broj is already used in _Datum's year. When fiscal numbering applies
        ' to this Sustav and a business unit is set, the answer is the negation of
        ' kFiskalizacija.ProvijeraBrojRacuna. Otherwise invoices with the same year and number are
        ' counted in the local table.
        Dim bPostoji As Boolean
        Dim b As Boolean


        ' b stays False when kFiskalizacija is Nothing, which sends control to the database
        ' branch.
        If kFiskalizacija IsNot Nothing Then
            If _Sustav = 0 Then
                b = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                b = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If

        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso b = True Then
            bPostoji = Not kFiskalizacija.ProvijeraBrojRacuna(_Sustav, m_Broj, _Datum)
        Else

            Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    cn.Open()
                    ' The year is matched as the four-character text that strftime('%Y', Datum)
                    ' returns, compared with _Datum.Year.
                    Dim sSQL As String = "SELECT COUNT(*) FROM Fakture WHERE strftime('%Y',Datum) = '" & _Datum.Year.ToString & "' AND Broj = " & m_Broj.ToString
                    If _Sustav = 1 Then
                        sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                        ' When numbering restarts from one at a configured date, only invoices
                        ' dated on or after that date count, so numbers used before the restart
                        ' are free again.
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            sSQL &= " AND Datum >= @Datum"
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            sSQL &= " AND Datum >= @Datum"
                        End If
                    End If

                    With New SQLiteCommand(sSQL, cn)

                        ' The parameter is added under exactly the conditions that appended
                        ' "@Datum" to the text, so text and parameters agree.
                        If _Sustav = 1 Then
                            If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                                .Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        Else
                            If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                                .Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        End If
                        Dim Ret As Object = .ExecuteScalar()


                        ' A count above zero means the number is taken. Nothing and DBNull both
                        ' count as free.
                        If Ret IsNot Nothing Then
                            If Not Ret.Equals(DBNull.Value) Then
                                If CInt(Ret) > 0 Then
                                    bPostoji = True
                                Else
                                    bPostoji = False
                                End If
                            Else
                                bPostoji = False
                            End If
                        Else
                            bPostoji = False
                        End If
                    End With
                Catch ex As Exception
                    ' After an error, bPostoji is still False, so callers treat the number as
                    ' free.
                    MsgBox(ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
        Return bPostoji
    End Function
    ''' <summary>
    ''' Saves the invoice in one transaction. It formats the display number, takes the next ID,
    ''' mirrors the row into kFakture.Tablica when that table shows the same Sustav, and inserts the
    ''' invoice. Each delivery note then gets a link row and is marked with the invoice ID, followed
    ''' by attachments whose ID is null. Any exception rolls back, rejects the in-memory changes,
    ''' shows a message and returns False. Success commits, accepts the changes, refreshes the
    ''' partner's debt and writes a log entry.
    ''' </summary>
    Public Function SpremiFakturu(ByVal _NumeriranjeRacuna As Integer) As Boolean


        Dim bret As Boolean = False

        Dim dRow As DataRow

        Dim dr As DataRow()

        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Dim tran As SQLiteTransaction = Nothing
            Dim sSQL As String
            Dim Broj As String = String.Empty
            Try
                ' Both flags are raised for the whole save and cleared in Finally, whatever the
                ' outcome.
                kGlavna.Popunjavam = True
                kFakture.Popunjavam = True
                ' Accepting pending changes first means the RejectChanges calls after a failure
                ' undo only the edits made by this save.
                kFakture.Tablica.AcceptChanges()
                kGlavna.TablaPartneri.AcceptChanges()
                kDostavnice.Tablica.AcceptChanges()

                cn.Open()

                tran = cn.BeginTransaction

                ' Inside this method the local string Broj shadows the Broj property. It holds the
                ' display number, while m_Broj stays the integer. Values other than 0, 1 and 2
                ' leave it empty.
                Select Case _NumeriranjeRacuna
                    Case 0
                        Broj = Format(m_Broj, "00#") & "/" & Format(_Datum, "yyyy")
                    Case 1
                        Broj = Format(_Datum, "yyyy") & "-" & Format(_Datum, "MM") & Format(m_Broj, "00#")
                    Case 2
                        ' The same token expansion as in PopuniDostavnice, applied to this
                        ' invoice's date and number; for example, "<BB>" with number 5 gives "05".
                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                            Dim sString As String = bOpcijeTvrtka.NumeriranjeCustomString
                            sString = sString.Replace("<G>", Format(_Datum, "%y"))
                            sString = sString.Replace("<GG>", Format(_Datum, "yy"))
                            sString = sString.Replace("<GGG>", Format(_Datum, "yyy"))
                            sString = sString.Replace("<GGGG>", Format(_Datum, "yyyy"))
                            sString = sString.Replace("<M>", Format(_Datum, "%M"))
                            sString = sString.Replace("<MM>", Format(_Datum, "MM"))
                            sString = sString.Replace("<MMM>", Format(_Datum, "MMM"))
                            sString = sString.Replace("<MMMM>", Format(_Datum, "MMMM"))
                            sString = sString.Replace("<D>", Format(_Datum, "%d"))
                            sString = sString.Replace("<DD>", Format(_Datum, "dd"))
                            sString = sString.Replace("<DDD>", Format(_Datum, "ddd"))
                            sString = sString.Replace("<DDDD>", Format(_Datum, "dddd"))
                            sString = sString.Replace("<B>", m_Broj.ToString)

                            For i As Integer = 1 To sString.Length - 1
                                Dim sBroj As String = "<"
                                For j As Integer = 0 To i
                                    sBroj &= "B"
                                Next
                                sBroj &= ">"

                                Dim s As String = String.Empty
                                For j As Integer = 0 To i - 1
                                    s &= "0"
                                Next
                                s &= "#"
                                sString = sString.Replace(sBroj, Format(m_Broj, s))
                            Next
                            sString = sString.Replace("<DODATNO>", _BrojDodatno)
                            Broj = sString
                        Else
                            Broj = Format(m_Broj, "00#") & "/" & Format(_Datum, "yyyy")
                        End If
                End Select

                With New SQLiteCommand(String.Empty, cn)

                    ' The next ID is MAX(ID)+1; for example, 41 gives 42, and an empty table gives
                    ' 0.
                    sSQL = "SELECT MAX(ID) FROM Fakture"
                    If _Sustav = 1 Then
                        sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                    End If
                    .CommandText = sSQL
                    Dim oRet As Object = .ExecuteScalar()

                    If oRet IsNot Nothing Then
                        If Not oRet.Equals(DBNull.Value) Then
                            m_IDFakture = CInt(oRet) + 1
                        Else
                            m_IDFakture = 0
                        End If
                    Else
                        m_IDFakture = 0
                    End If

                    ' The cached row is built only when kFakture.Tablica holds the same Sustav.
                    ' Otherwise dRow stays Nothing, and the log step at the end is skipped.
                    If kFakture.Sustav = _Sustav Then
                        dRow = kFakture.Tablica.NewRow
                        ' Column 0 receives the new ID; the log step later reads it back as "ID".
                        dRow(0) = m_IDFakture
                        ' The cached row carries both the display string and, in BrojInt, the
                        ' integer number.
                        dRow("Broj") = Broj
                        dRow("BrojInt") = m_Broj
                        dRow("Datum") = _Datum
                        dRow("Partner") = m_Partner
                        dRow("Iznos") = m_Iznos
                        dRow("Rabat") = m_Rabat
                        dRow("Ukupno") = m_Ukupno
                        dRow("Porez") = m_Porez
                        dRow("Sveukupno") = m_SveUkupno
                        dRow("storno") = 0
                        dRow("Placeno") = 0
                        dRow("Odgoda") = m_Odgoda
                        dRow("BrojDodatno") = _BrojDodatno
                        dRow("Tecaj") = 1
                        dRow("Jedinica") = 1

                        If _Komentar.Length = 0 Then
                            dRow("Komentar") = DBNull.Value
                        Else
                            dRow("Komentar") = _Komentar
                        End If

                        If _Izradio.Length = 0 Then
                            dRow("Izradio") = DBNull.Value
                        Else
                            dRow("Izradio") = _Izradio
                        End If

                        If _Model.Length = 0 Then
                            dRow("Model") = DBNull.Value
                        Else
                            dRow("Model") = _Model
                        End If

                        If _PozivNaBroj.Length = 0 Then
                            dRow("PozivBroj") = DBNull.Value
                        Else
                            dRow("PozivBroj") = _PozivNaBroj
                        End If

                        ' The currency code is taken from kGlavna.DajParametarOsnovneValute for
                        ' the invoice date.
                        dRow("OznakaValuta") = kGlavna.DajParametarOsnovneValute("Oznaka", CDate(dRow("Datum")))
                        dRow("IDNacinPlacanja") = _NacinPlacanja

                        ' The saved due date is derived from the row's Datum plus Odgoda, not from
                        ' _DatumValute; for example, Odgoda 30 gives a date 30 days later.
                        dRow("DatumValute") = CDate(dRow("Datum")).AddDays(CInt(dRow("Odgoda")))

                        kFakture.Tablica.Rows.Add(dRow)

                        ' A new row's Dostavnice holds its column default. The note count is added
                        ' to it, or used alone when it is null.
                        If Not dRow("Dostavnice").Equals(DBNull.Value) Then
                            dRow("Dostavnice") = CInt(dRow("Dostavnice")) + m_Tablica.Rows.Count
                        Else
                            dRow("Dostavnice") = m_Tablica.Rows.Count
                        End If

                        ' Each Valuta column copies its base amount. PopustValuta copies Popust,
                        ' which this method does not set, so it takes the new row's default.
                        dRow("IznosValuta") = dRow("Iznos")
                        dRow("RabatValuta") = dRow("Rabat")
                        dRow("PopustValuta") = dRow("Popust")
                        dRow("UkupnoValuta") = dRow("Ukupno")
                        dRow("PorezValuta") = dRow("Porez")
                        dRow("SveukupnoValuta") = dRow("Sveukupno")
                        dRow("PlacenoIznosValuta") = 0
                        dRow("RUCValuta") = dRow("Sveukupno")
                    End If

                    ' The database gets the integer m_Broj as Broj, while the formatted text goes
                    ' only to the cached row and to the delivery notes' Racun. storno is written
                    ' as the literal 0.
                    sSQL = "INSERT INTO Fakture (ID, Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno, Odgoda, BrojDodatno, Komentar, IDNacPlac, Izradio, Model, PozivBroj, IDOperater) "
                    sSQL &= "VALUES (@ID, @Broj, @Datum, @Partner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno,  0, @Odgoda, @BrojDodatno, @Komentar, @IDNacPlac, @Izradio, @Model, @PozivBroj, @IDOperater)"

                    If _Sustav = 1 Then
                        sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                    End If

                    .CommandText = sSQL
                    .Transaction = tran

                    With .Parameters
                        .Clear()
                        .AddWithValue("@ID", m_IDFakture)
                        .AddWithValue("@Broj", m_Broj)
                        .AddWithValue("@Datum", _Datum)
                        .AddWithValue("@Partner", m_Partner)
                        .AddWithValue("@Iznos", m_Iznos)
                        .AddWithValue("@Rabat", m_Rabat)
                        .AddWithValue("@Ukupno", m_Ukupno)
                        .AddWithValue("@Porez", m_Porez)
                        .AddWithValue("@Sveukupno", m_SveUkupno)
                        .AddWithValue("@Odgoda", m_Odgoda)
                        .AddWithValue("@BrojDodatno", _BrojDodatno)
                        If _Komentar.Length = 0 Then
                            .AddWithValue("@Komentar", DBNull.Value)
                        Else
                            .AddWithValue("@Komentar", _Komentar)
                        End If

                        .AddWithValue("@IDNacPlac", _NacinPlacanja)

                        If _Izradio.Length = 0 Then
                            .AddWithValue("@Izradio", DBNull.Value)
                        Else
                            .AddWithValue("@Izradio", _Izradio)
                        End If

                        If _Model.Length = 0 Then
                            .AddWithValue("@Model", DBNull.Value)
                        Else
                            .AddWithValue("@Model", _Model)
                        End If

                        If _PozivNaBroj.Length = 0 Then
                            .AddWithValue("@PozivBroj", DBNull.Value)
                        Else
                            .AddWithValue("@PozivBroj", _PozivNaBroj)
                        End If

                        .AddWithValue("@IDOperater", _IDOperater)

                    End With

                    ' The rest of the save runs only when exactly one invoice row was inserted.
                    ' Any other count throws into the rollback path.
                    If .ExecuteNonQuery = 1 Then

                        ' One parameter set serves both the link insert and the delivery-note
                        ' update, which share @IDFaktura and @IDDostavnica.
                        With .Parameters
                            .Clear()
                            .Add("@IDFaktura", DbType.Int32)
                            .Add("@IDDostavnica", DbType.String)
                            .Add("@rbr", DbType.Int32)
                        End With

                        For i As Integer = 0 To m_Tablica.Rows.Count - 1
                            With .Parameters
                                .Item("@IDFaktura").Value = m_IDFakture
                                .Item("@IDDostavnica").Value = m_Tablica.Rows(i).Item("IDDostavnica")
                                .Item("@rbr").Value = m_Tablica.Rows(i).Item("rbr")
                            End With
                            sSQL = "INSERT INTO FakturaDostavnice (IDFaktura, IDDostavnica, rbr) VALUES (@IDFaktura, @IDDostavnica, @rbr)"
                            If _Sustav = 1 Then
                                sSQL = sSQL.Replace("FakturaDostavnice", "FakturaMaloDostavnice")
                            End If
                            .CommandText = sSQL
                            ' A delivery note is marked only after its link row is inserted.
                            If .ExecuteNonQuery > 0 Then
                                sSQL = "UPDATE Dostavnice SET IDFaktura = @IDFaktura WHERE ID = @IDDostavnica"
                                If _Sustav = 1 Then
                                    ' The replace touches only the table name, because the column
                                    ' and parameter names end in "Dostavnica", not "Dostavnice".
                                    sSQL = sSQL.Replace("Dostavnice", "DostavniceMalo")
                                End If
                                .CommandText = sSQL
                                If .ExecuteNonQuery = 1 Then
                                    ' The cached note is updated only when exactly one row with
                                    ' that ID is found. Racun gets the display number and
                                    ' IDFaktura gets the new invoice ID.
                                    dr = kDostavnice.Tablica.Select("ID = " & m_Tablica.Rows(i).Item("IDDostavnica").ToString)
                                    If dr.Length = 1 Then
                                        dr(0).Item("Racun") = Broj
                                        dr(0).Item("IDFaktura") = m_IDFakture
                                    End If
                                End If
                            End If
                        Next

                        ' Rows without an ID are attachments not yet stored; already saved ones
                        ' are skipped.
                        dr = _TablicaDatoteke.Select("ID IS NULL")
                        If dr.Length > 0 Then

                            With .Parameters
                                .Clear()
                                .AddWithValue("@IDFaktura", m_IDFakture)
                                .Add("@FileName", DbType.String)
                                .Add("@File", DbType.String)
                            End With

                            ' File content is stored as Base64 text in the [File] column, next to
                            ' the display FileName.
                            .CommandText = "INSERT INTO FakturePrivitci(IDFaktura,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"

                            If _Sustav = 1 Then
                                .CommandText = .CommandText.Replace("FakturePrivitci", "FaktureMaloPrivitci")
                            End If

                            Dim sFajl As String

                            Dim fs As IO.FileStream = Nothing
                            Dim BinaryData() As Byte
                            For i As Integer = 0 To dr.Length - 1
                                ' A missing file is skipped without notice. Read errors, and files
                                ' too large for CInt, are passed on and the invoice rolls back.
                                If IO.File.Exists(dr(i).Item("FilePath").ToString) Then
                                    sFajl = String.Empty
                                    Try
                                        fs = New IO.FileStream(dr(i).Item("FilePath").ToString, IO.FileMode.Open, IO.FileAccess.Read)
                                        ' The buffer is sized to the file length. A 0-byte file
                                        ' gives ReDim (-1), an empty array, and so an empty Base64
                                        ' string.
                                        ReDim BinaryData(CInt(fs.Length) - 1)

                                        Dim x As Long
                                        x = fs.Read(BinaryData, 0, fs.Length)

                                        fs.Close()

                                        sFajl = Convert.ToBase64String(BinaryData, 0, BinaryData.Length)

                                        With .Parameters
                                            .Item("@FileName").Value = dr(i)("FileName").ToString
                                            .Item("@File").Value = sFajl
                                        End With
                                        .ExecuteNonQuery()

                                    Catch ex As Exception
                                        Throw
                                    Finally
                                        If fs IsNot Nothing Then fs.Close()
                                    End Try

                                End If
                            Next

                        End If

                        ' Commit comes before AcceptChanges, so the in-memory tables keep the new
                        ' rows only once the database holds them.
                        tran.Commit()
                        kFakture.Tablica.AcceptChanges()
                        kGlavna.TablaPartneri.AcceptChanges()
                        kDostavnice.Tablica.AcceptChanges()

                        ' Refreshes the debt figures of the invoice partner after the new invoice
                        ' is stored.
                        kGlavna.PopuniPartnerDuguje(m_Partner)

                        bret = True
                    Else

                        Throw New Exception("Unos nije uspio !!!")

                    End If

                End With

            Catch ex As Exception
                ' tran is still Nothing if the failure happens before BeginTransaction, for
                ' example when Open throws.
                If tran IsNot Nothing Then tran.Rollback()
                ' Undoes every cached row added or edited since the AcceptChanges calls at the
                ' start of this method.
                kFakture.Tablica.RejectChanges()
                kGlavna.TablaPartneri.RejectChanges()
                kDostavnice.Tablica.RejectChanges()
                MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Spremanje računa - Greška")
            Finally
                cn.Close()
                kGlavna.Popunjavam = False
                kFakture.Popunjavam = False
            End Try

        End Using

        ' A log entry is written only when the save succeeded and the row was mirrored. It holds
        ' the serialized row, the display number with the partner's name, the ID and Sustav.
        If bret AndAlso (dRow IsNot Nothing) Then
            If bLog IsNot Nothing Then
                Dim sRet As String = bLog.SerijalizirajXML(dRow)
                bLog.Upis(LogK.ZapisTipoviLog.Faktura_Unos, dRow.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(dRow.Item("Partner"))), sRet, CInt(dRow.Item("ID")), _Sustav)
            End If
        End If

        Return bret
    End Function


    Public Property IDOperater() As Integer
        Get
            Return _IDOperater
        End Get
        Set(ByVal value As Integer)
            _IDOperater = value
        End Set
    End Property


#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing flag is not consulted: the table is disposed and the reservation released
        ' either way. disposedValue makes any later call do nothing.
        If Not Me.disposedValue Then

            m_Tablica.Dispose()

            ' Removing the key makes this number available to other invoices opened afterwards.
            If kGlavna.IntegeriFakture.Contains(_MojID) Then
                kGlavna.IntegeriFakture.Remove(_MojID)
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region


    ''' <summary>
    ''' Reports whether m_Broj equals the number NoviBroj would choose now, using the same source
    ''' and query but without changing m_Broj. For example, MAX(Broj) 41 gives 42, so m_Broj 42
    ''' returns True. A year with no invoices expects 1 under Numeriranje 0 and _NumerStart
    ''' otherwise. After a database error iBroj stays 0.
    ''' </summary>
    Public Function provjeriBrojJeSljedeci() As Boolean
        Dim iBroj As Integer
        Dim b As Boolean

        If kFiskalizacija IsNot Nothing Then
            If _Sustav = 0 Then
                b = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                b = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If

        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso b = True Then
            iBroj = kFiskalizacija.DajBrojRacuna(_Sustav, _Datum)
        Else


            Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    cn.Open()
                    ' MAX(Broj)+1 over the year's invoices; a year without rows yields NULL, which
                    ' leads to the fallback below.
                    Dim sSQL As String = String.Concat("SELECT MAX(Broj) +1 FROM Fakture ", "WHERE strftime('%Y',Datum) = '" & _Datum.Year.ToString & "'")
                    If _Sustav = 1 Then
                        sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            sSQL &= " AND Datum >= @Datum"
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            sSQL &= " AND Datum >= @Datum"
                        End If
                    End If

                    With New SQLiteCommand(sSQL, cn)
                        If _Sustav = 1 Then
                            If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                                .Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        Else
                            If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                                .Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        End If
                        Dim Ret As Object = .ExecuteScalar()

                        If Ret IsNot Nothing Then
                            If Not Ret.Equals(DBNull.Value) Then
                                iBroj = CInt(Ret)
                            Else
                                If _Numeriranje = 0 Then
                                    iBroj = 1
                                Else
                                    iBroj = _NumerStart
                                End If
                            End If
                        Else
                            If _Numeriranje = 0 Then
                                iBroj = 1
                            Else
                                iBroj = _NumerStart
                            End If
                        End If

                    End With
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
        Return m_Broj = iBroj
    End Function

    ''' <summary>
    ''' Writes the next number to the m_Broj field, without PropertyChanged for Broj. The number
    ''' comes from kFiskalizacija.DajBrojRacuna when fiscal numbering applies, otherwise from
    ''' MAX(Broj)+1 for the year. If the year has no invoices, it is 1 or _NumerStart. PozivNaBroj
    ''' is refreshed afterwards, while reserved numbers are left to the callers.
    ''' </summary>
    Public Function NoviBroj() As Byte

        Dim bjeOnlineFisk As Boolean
        If kFiskalizacija IsNot Nothing Then
            If _Sustav = 0 Then
                bjeOnlineFisk = kFiskalizacija.FiskalizacijaVeleprodaja
            Else
                bjeOnlineFisk = kFiskalizacija.FiskalizacijaMaloprodaja
            End If
        End If

        If kFiskalizacija IsNot Nothing AndAlso kFiskalizacija.JePoslovnaJedinicaPostavljena AndAlso bjeOnlineFisk = True Then
            m_Broj = kFiskalizacija.DajBrojRacuna(_Sustav, _Datum)
            provjeriPozivNaBroj()
        Else


            Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    cn.Open()
                    ' For example, if the year's highest number is 41, the query returns 42.
                    Dim sSQL As String = String.Concat("SELECT MAX(Broj) +1 FROM Fakture ", "WHERE  strftime('%Y',Datum) = '" & _Datum.Year.ToString & "'")
                    If _Sustav = 1 Then
                        sSQL = sSQL.Replace("Fakture", "FaktureMalo")
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                            sSQL &= " AND Datum >= @Datum"
                        End If
                    Else
                        If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                            sSQL &= " AND Datum >= @Datum"
                        End If
                    End If

                    With New SQLiteCommand(sSQL, cn)
                        If _Sustav = 1 Then
                            If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaMaloprodaja Then
                                .Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        Else
                            If bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaOdJedan AndAlso bOpcijeTvrtka.FiskalizacijaNumeracijaVeleprodaja Then
                                .Parameters.AddWithValue("@Datum", bOpcijeTvrtka.FiskalizacijaPocetakNumeracijaDatum)
                            End If
                        End If
                        Dim Ret As Object = .ExecuteScalar()

                        If Ret IsNot Nothing Then
                            If Not Ret.Equals(DBNull.Value) Then
                                m_Broj = CInt(Ret)
                            Else
                                ' Numeriranje 0 restarts at 1 even if a start number was given;
                                ' any other value uses _NumerStart, so a start of 100 gives 100.
                                If _Numeriranje = 0 Then
                                    m_Broj = 1
                                Else
                                    m_Broj = _NumerStart
                                End If
                            End If
                        Else
                            If _Numeriranje = 0 Then
                                m_Broj = 1
                            Else
                                m_Broj = _NumerStart
                            End If
                        End If

                    End With
                Catch ex As Exception
                    ' After an error m_Broj keeps its previous value, which is 0 on first use from
                    ' the constructor.
                    MsgBox(ex.Message)
                Finally
                    cn.Close()
                    ' Placed in Finally, so PozivNaBroj follows m_Broj even when the query failed.
                    provjeriPozivNaBroj()
                End Try
            End Using
        End If
    End Function


    ''' <summary>
    ''' Custom Property Sustav skrivena iza polja.
    ''' </summary>
    ''' <value>_Sustav</value>
    ''' <returns>_Sustav vraća privatnu varijablu</returns>
    ''' <remarks>Privatnu varijablu nemoguće postaviti.</remarks>
    Public Property Sustav() As Integer
        Get
            Return _Sustav
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Konstruktor klase u kojoj se postavljaju postavke numeracije, traži novi broj računa i inicijaliziraju privatne tablice.
    ''' </summary>
    ''' <param name="numer">Vrsta numeracije Računa 0 - kontinuirano, 1 - po godinama</param>
    ''' <param name="start">Od kojeg se broja računa nastavlja Kod numeracije po godinama.</param>
    ''' <remarks>Prilikom inicijalizacije klase se postavljaju paremtri od kuda počinje numerirane brojeva,
    ''' iznos odgode plaćanja, trazi sljedeći broj te se inicijalizira tablica, tj. kolone tablice.</remarks>
    Public Sub New(ByVal numer As Integer, ByVal start As Integer, ByVal Sustav As Integer, ByVal _integeri As Integer())

        ' Now includes the time of day, but the Datum setter compares only dates, so the time does
        ' not trigger renumbering.
        _Datum = Now
        ' Matching _StariDatum to _Datum means a later Datum set on the same day keeps the number
        ' chosen here.
        _StariDatum = _Datum
        _Numeriranje = numer
        _NumerStart = start
        _Sustav = Sustav
        ' Written to the field rather than through Odgoda, so _DatumValute is not derived here. It
        ' follows the next set of Datum, Odgoda or DatumValute, and SpremiFakturu computes the
        ' saved due date from Datum and Odgoda in any case.
        m_Odgoda = bOpcijeTvrtka.RacunRokPlacanja

        NoviBroj()
        ' A reservation is made only when kGlavna.Fiskalizacija is False and no fiscal business
        ' unit is set. Otherwise _MojID stays Nothing and the numbers come from kFiskalizacija.
        If kGlavna.Fiskalizacija = False AndAlso (kFiskalizacija Is Nothing OrElse kFiskalizacija.JePoslovnaJedinicaPostavljena = False) Then
            ' For example, if NoviBroj gives 15 and 15 is reserved by another open invoice, the
            ' loop moves to 16. If 16 already exists in the database, it moves on to 17, and 17
            ' becomes this instance's key.
            While kGlavna.IntegeriFakture.Contains(m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString)
                m_Broj += 1
                While BrojPostoji()
                    m_Broj += 1
                End While
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
            ' Adding the key to the shared list keeps other instances off this number until
            ' Dispose removes it.
            kGlavna.IntegeriFakture.Add(_MojID)
        End If


        ' The tables must exist before PopuniDostavnice writes into m_Tablica. The handlers
        ' attached there make the loaded rows fill the totals.
        InicijalizirajTablice()
        ' Also sets m_Partner from the earliest delivery note loaded.
        PopuniDostavnice(_integeri)

    End Sub


#Region " INotifyPropertyChanged "
    Private Sub NotifyPropertyChanged(ByVal info As String)
        ' With no subscribers attached, RaiseEvent does nothing, so the setters work without bound
        ' controls.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

End Class
