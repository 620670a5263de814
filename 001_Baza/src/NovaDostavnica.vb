' Builds, prices and stores one document made of a header and a line table, and writes it to
' SQLite in a single transaction. A constructor starts it empty with a new number, opens a stored
' document by ID, or copies another document or a Ponude record, and further loaders add lines
' from Fakture, DostavniceDobavljaca, UFakture and RadniNalog records. Every row change in
' m_Tablica runs m_TablaArtikli_RowChanged, which sums the rows into the header totals and raises
' PropertyChanged; the mjenjam flag holds this back while many cells are written at once. Setting
' Rabat, RabatPosto, Popust or PopustPosto in the matching mode re-prices every row through
' Racunaj_RabatPosto. Numbers held by open documents are tracked as text keys in
' kGlavna.IntegeriDostavnice, and Dispose releases this instance's key. A _Sustav of 1 rewrites
' every statement to the Malo table variants.
Option Compare Text
Imports System.Data.SQLite
Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Each instance owns one entry in kGlavna.IntegeriDostavnice, a text key made of Broj, the year of
''' Datum and Sustav joined together. The constructors add it, the Sustav and Datum setters replace
''' it in place, and Dispose removes it. PropertyChanged feeds the form's bindings, and most header
''' setters raise it with the property's own name.
''' </summary>
Public Class NovaDostavnica
    Implements IDisposable
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Line table with one row per item. Its schema and its RowChanged and RowDeleted handlers come
    ''' from InicijalizirajTablice, so it is Nothing until that runs. The loaders,
    ''' Racunaj_RabatPosto, the totals handler and SpremiOtpremnicu all read and write its columns
    ''' by name.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' -1 means no partner is chosen. PartnerOdabran is derived from this field, and TraziRabat and
    ''' PopuniAWB do their work only for values above -1.
    ''' </summary>
    Private m_Partner As Integer = -1
    ''' <summary>
    ''' Partner read from the stored header in UcitajOtpremnicu, kept next to the current partner
    ''' after an existing document is loaded.
    ''' </summary>
    Private m_StariPartner As Integer = -1
    ''' <summary>
    ''' Snapshot of SveUkupno taken at the end of UcitajOtpremnicu, after the totals pass, so the
    ''' loaded grand total stays available once lines are edited.
    ''' </summary>
    Private m_StariSveUkupno As Decimal
    ''' <summary>
    ''' Document number within the current numbering period. NoviBroj sets it from the database, and
    ''' the constructors and the Sustav and Datum setters raise it past numbers that are already
    ''' saved or that other open documents have reserved.
    ''' </summary>
    Private m_Broj As Integer
    Private _StariBroj As Integer
    ''' <summary>
    ''' Extra number text saved with the header. PopuniAWBrojDodatno overwrites it with the Name of
    ''' the chosen AWB, and PopuniAWB clears it.
    ''' </summary>
    Private _BrojDodatno As String = String.Empty
    ''' <summary>
    ''' Header totals filled by m_TablaArtikli_RowChanged from sums over m_Tablica: Iznos is
    ''' SUM(Iznos), Rabat is SUM(RabatIznos), Ukupno is SUM(IznosMinusPopust), Porez is
    ''' SUM(PorezIznos), and SveUkupno is Ukupno plus Porez.
    ''' </summary>
    Private m_Iznos As Decimal
    Private m_Rabat As Decimal
    Private m_Ukupno As Decimal
    Private m_Porez As Decimal
    Private m_SveUkupno As Decimal
    Private m_RabatPosto As Decimal
    ''' <summary>
    ''' Mode flags read by the Rabat, RabatPosto, Popust and PopustPosto setters. With the amount
    ''' flag set, a new Rabat or Popust amount is turned into a percent and applied to all rows.
    ''' With the percent flag set, a new percent is applied to all rows directly. The amount setters
    ''' swap both flags while they work, so that the percent setter they call takes its re-pricing
    ''' branch.
    ''' </summary>
    Private m_RucnoMjenjamRabatPosto As Boolean
    Private m_RucnoMjenjamRabatIznos As Boolean
    Private _Datum As Date
    ''' <summary>
    ''' Guard for bulk row writes. While it is True, m_TablaArtikli_RowChanged returns at once, so
    ''' loaders and Racunaj_RabatPosto can set many cells without a totals pass for each cell. Each
    ''' of them clears it afterwards and then runs one pass.
    ''' </summary>
    Private mjenjam As Boolean
    ''' <summary>
    ''' 0 for a new document: it is saved with an INSERT, and its number may still change with Datum
    ''' or Sustav. 1 for editing a stored one: it is saved with an UPDATE, the Artikli quantities of
    ''' the old lines are given back first, and BrojPostoji ignores this document's own ID.
    ''' </summary>
    Private Uredi As Integer
    ''' <summary>
    ''' Numbering period used by NoviBroj and BrojPostoji: 0 per year, 1 per month, 2 per day.
    ''' </summary>
    Private _Numeriranje As Integer = 0
    ''' <summary>
    ''' First number of an empty period when numbering per month or per day. Per-year numbering
    ''' always starts at 1.
    ''' </summary>
    Private _NumerStart As Integer = 1
    ''' <summary>
    ''' 0 or 1. With 1, every SQL statement is rewritten to the Malo table variants, and TraziID
    ''' takes MaloprodajnaCijena instead of Cijena as the price.
    ''' </summary>
    Private _Sustav As Integer = 0
    Private _Komentar As String = String.Empty
    ''' <summary>
    ''' Attachment rows with ID, FileName and FilePath. Rows that have an ID came from the database.
    ''' Rows without one are new files, which SpremiOtpremnicu reads from FilePath and inserts.
    ''' </summary>
    Private _TablicaDatoteke As DataTable
    ''' <summary>
    ''' AWB records (Id, Name) of the current partner that are not yet bound to a document.
    ''' PopuniAWB fills it while IsAWB is set.
    ''' </summary>
    Private _TablicaAWB As DataTable
    ''' <summary>
    ''' Chosen AWB Id, or -1 for none. When it is above -1 at save time, the AWB row is linked to
    ''' this document.
    ''' </summary>
    Private _IdAWB As Integer = -1
    Private _IsAWB As Boolean
    Private _StariSustav As Integer
    ''' <summary>
    ''' True while m_TablaArtikli_RowChanged recalculates the totals. The RabatPosto and PopustPosto
    ''' setters test it and skip their own call to the handler while it is set.
    ''' </summary>
    Private ChengamTablicu As Boolean
    ''' <summary>
    ''' SUM(NabavaIznos) over all rows, the base that turns the Rabat amount into RabatPosto. The
    ''' totals pass writes the field directly, so that write raises no change notice.
    ''' </summary>
    Private m_IznosPrvi As Decimal
    ''' <summary>
    ''' Database ID of the header. It is passed in by the edit constructor, or set from
    ''' last_insert_rowid when a new document is saved. Line, normativ, attachment and AWB rows are
    ''' all keyed by it.
    ''' </summary>
    Private _IDOtpremnica As Integer
    Private _Izradio As String = String.Empty
    Private _IDDostavljac As Integer = -1
    Private _IDVozilo As Integer = -1
    Private _IDKontakt As Integer = -1
    ''' <summary>
    ''' Last date the Datum setter saw. Renumbering runs only when the date part differs from it.
    ''' </summary>
    Private _StariDatum As Date
    ''' <summary>
    ''' Sum of the computed RUC column, refreshed by every totals pass.
    ''' </summary>
    Private _RUC As Decimal
    Private mjenjamInterno As Boolean
    Private _Popust As Decimal
    Private _PopustPosto As Decimal
    Private _StariPartner As Integer = -1
    ''' <summary>
    ''' Rabat of the chosen partner's row, copied by TraziRabat into the default percent for new
    ''' rows.
    ''' </summary>
    Private _PartnerRabat As Decimal
    Private _StariRabat As Decimal

    Public Property TablicaDatoteke As DataTable
        Get
            Return _TablicaDatoteke
        End Get
        Set(ByVal newValue As DataTable)
            _TablicaDatoteke = newValue
            NotifyPropertyChanged("TablicaDatoteke")
        End Set
    End Property
    Public Property TablicaAWB As DataTable
        Get
            Return _TablicaAWB
        End Get
        Set(ByVal newValue As DataTable)
            _TablicaAWB = newValue
            NotifyPropertyChanged("TablicaAWB")
        End Set
    End Property
    Public Property IdAWB As Integer
        Get
            Return _IdAWB
        End Get
        Set(ByVal newValue As Integer)
            _IdAWB = newValue
            NotifyPropertyChanged("IdAWB")
            ' Only a real selection copies the AWB Name into BrojDodatno. Setting -1, as PopuniAWB
            ' does, leaves BrojDodatno to whoever cleared it.
            If IdAWB > -1 Then PopuniAWBrojDodatno()

        End Set
    End Property
    Public Property IsAWB As Boolean
        Get
            Return _IsAWB
        End Get
        Set(ByVal newValue As Boolean)
            _IsAWB = newValue
        End Set
    End Property
    ''' <summary>
    ''' Looks up the row whose Id equals IdAWB in _TablicaAWB and copies its Name into BrojDodatno.
    ''' When no row matches, indexing the empty result throws, and the catch leaves BrojDodatno as
    ''' it was.
    ''' </summary>
    Private Function PopuniAWBrojDodatno() As Byte
        Try
            BrojDodatno = _TablicaAWB.Select("Id = " & IdAWB.ToString)(0)("Name").ToString
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Reloads _TablicaAWB for m_Partner with the AWB rows that still have no IDOtpremnica, oldest
    ''' ImportDate first. Reader columns are copied by position, so the SELECT order Id, Name must
    ''' match the column order set up in InicijalizirajTablice. Afterwards any earlier choice is
    ''' dropped: IdAWB goes to -1 and BrojDodatno to empty. A database error is shown in a message
    ''' box, and the rows read before it stay in the table.
    ''' </summary>
    Private Function PopuniAWB() As Byte
        Dim mRow As DataRow = Nothing
        ' Cleared first, so rows that belong to the previous partner never remain in the list.
        _TablicaAWB.Rows.Clear()
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim Cmd As New SQLiteCommand("SELECT Id, Name FROM AWB WHERE IDPartner = " & m_Partner.ToString & " AND IDOtpremnica IS NULL ORDER BY ImportDate", cn)
                Dim mDR As SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While mDR.Read = True
                    mRow = _TablicaAWB.NewRow
                    For i As Integer = 0 To mDR.FieldCount - 1 Step 1
                        mRow.Item(i) = mDR.Item(i)
                    Next

                    _TablicaAWB.Rows.Add(mRow)

                End While
                mDR.Close()
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja AWB-ova !" & vbCrLf & "Opis greške :" & ex.Message)
            End Try
        End Using
        IdAWB = -1
        BrojDodatno = String.Empty
    End Function
    ReadOnly Property IDOtpremnica As Integer
        Get
            Return _IDOtpremnica
        End Get

    End Property
    ''' <summary>
    ''' For a new document (Uredi = 0), changing Sustav moves numbering to the other table set.
    ''' NoviBroj takes the next number there, the loops step past keys held by other open documents
    ''' and numbers already saved, and the old key in kGlavna.IntegeriDostavnice is replaced. With
    ''' Uredi = 1, or with an unchanged value, only the field changes.
    ''' </summary>
    Property Sustav As Integer
        Get
            Return _Sustav
        End Get
        Set(ByVal value As Integer)
            _Sustav = value
            If _StariSustav <> _Sustav And Uredi = 0 Then
                NoviBroj()
                ' Key format is the number, the year and Sustav joined as text. With Broj 12 and
                ' Sustav 1 the key is 12, then the year digits, then 1.
                Dim mID As String = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                ' The outer loop steps past numbers that other open documents have reserved in
                ' memory. The inner loop then steps past numbers already stored for this period.
                ' Example: NoviBroj gives 7, another open document holds the key for 7, and 8 is
                ' already saved, so Broj ends at 9.
                While kGlavna.IntegeriDostavnice.Contains(mID) = True
                    Broj += 1
                    While BrojPostoji()
                        Broj += 1
                    End While
                    mID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                End While
                ' The key is replaced only if this document's previous key is in the list.
                ' _StariSustav and _StariBroj move forward only in that case, so a later change is
                ' compared against the last reserved state.
                If kGlavna.IntegeriDostavnice.IndexOf(_MojID) > -1 Then
                    kGlavna.IntegeriDostavnice(kGlavna.IntegeriDostavnice.IndexOf(_MojID)) = mID
                    _StariBroj = m_Broj
                    _StariSustav = _Sustav
                    _MojID = mID
                End If
            End If
        End Set
    End Property
    Property Izradio As String
        Get
            Return _Izradio
        End Get
        Set(ByVal newValue As String)
            _Izradio = newValue
            NotifyPropertyChanged("Izradio")
        End Set
    End Property
    Property BrojDodatno As String
        Get
            Return _BrojDodatno
        End Get
        Set(ByVal newValue As String)
            _BrojDodatno = newValue
        End Set
    End Property
    Property StariBroj As Integer
        Get
            Return _StariBroj
        End Get
        Set(ByVal newValue As Integer)
            _StariBroj = newValue
        End Set
    End Property
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal newValue As DataTable)
        End Set
    End Property
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal newValue As Integer)
            ' Setting a partner clears IDKontakt and raises PartnerOdabran, whose getter is
            ' derived from m_Partner. For a real partner it also sets the default percent columns
            ' through TraziRabat and reloads the AWB list when IsAWB is on. Loaders set this
            ' property rather than the field, so all of this also happens on load.
            m_Partner = newValue
            IDKontakt = -1
            PartnerOdabran = True
            If m_Partner > -1 Then
                TraziRabat()
                If IsAWB = True Then
                    PopuniAWB()
                End If
            End If
            NotifyPropertyChanged("Partner")
        End Set
    End Property
    Property IDDostavljac As Integer
        Get
            Return _IDDostavljac
        End Get
        Set(ByVal newValue As Integer)
            _IDDostavljac = newValue
            NotifyPropertyChanged("IDDostavljac")
        End Set
    End Property
    Property IDVozilo As Integer
        Get
            Return _IDVozilo
        End Get
        Set(ByVal newValue As Integer)
            _IDVozilo = newValue
            NotifyPropertyChanged("IDVozilo")
        End Set
    End Property
    Property IDKontakt As Integer
        Get
            Return _IDKontakt
        End Get
        Set(ByVal newValue As Integer)
            _IDKontakt = newValue
            NotifyPropertyChanged("IDKontakt")
        End Set
    End Property
    Public Property Datum() As Date
        Get
            Return _Datum
        End Get
        Set(ByVal newValue As Date)
            _Datum = newValue
            ' Runs the same renumbering as the Sustav setter, triggered by a change of calendar
            ' day, and only for new documents. The loop also stops when the recomputed key equals
            ' this document's own key. Moving the date within the same period therefore does not
            ' bump the number past itself.
            If _StariDatum.Date <> _Datum.Date And Uredi = 0 Then
                NoviBroj()
                Dim mID As String = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                If mID <> _MojID Then
                    While mID <> _MojID AndAlso kGlavna.IntegeriDostavnice.Contains(mID) = True
                        Broj += 1
                        While BrojPostoji()
                            Broj += 1
                        End While
                        mID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
                    End While
                End If
                If kGlavna.IntegeriDostavnice.IndexOf(_MojID) > -1 Then
                    kGlavna.IntegeriDostavnice(kGlavna.IntegeriDostavnice.IndexOf(_MojID)) = mID
                    _StariBroj = m_Broj
                    _MojID = mID
                End If
            End If
            ' Updated on every assignment, including during edits, so the next comparison is made
            ' against this value.
            _StariDatum = _Datum
        End Set
    End Property
    Public Property Broj() As Integer
        Get
            Return m_Broj
        End Get
        Set(ByVal newValue As Integer)
            m_Broj = newValue
        End Set
    End Property
    Public Property RUC() As Decimal
        Get
            Return _RUC
        End Get
        Set(ByVal newValue As Decimal)
            _RUC = newValue
            NotifyPropertyChanged("RUC")
        End Set
    End Property
    Public Property Iznos() As Decimal
        Get
            Return m_Iznos
        End Get
        Set(ByVal newValue As Decimal)
            m_Iznos = newValue
            NotifyPropertyChanged("Iznos")
        End Set
    End Property
    Public Property Rabat() As Decimal
        Get
            Return m_Rabat
        End Get
        Set(ByVal newValue As Decimal)
            ' In amount mode, a changed amount is turned into RabatPosto over IznosPrvi and pushed
            ' into every row by Racunaj_RabatIznos. Both flags are swapped around that call so the
            ' RabatPosto setter it uses runs its re-pricing branch, and then they are restored. In
            ' every other case only the field is stored and the change is announced.
            If m_RucnoMjenjamRabatIznos = True Then
                If newValue <> m_Rabat Then
                    m_Rabat = newValue
                    m_RucnoMjenjamRabatIznos = False
                    m_RucnoMjenjamRabatPosto = True
                    Racunaj_RabatIznos()
                    NotifyPropertyChanged("Rabat")
                    m_RucnoMjenjamRabatIznos = True
                    m_RucnoMjenjamRabatPosto = False
                Else
                    m_Rabat = newValue
                    NotifyPropertyChanged("Rabat")
                End If
            Else
                m_Rabat = newValue
                NotifyPropertyChanged("Rabat")
            End If
        End Set
    End Property
    Property MjenjamRucnoRabatIznos As Boolean
        Get
            Return m_RucnoMjenjamRabatIznos
        End Get
        Set(ByVal value As Boolean)
            m_RucnoMjenjamRabatIznos = value
        End Set
    End Property
    Property MjenjamRucnoRabatPosto As Boolean
        Get
            Return m_RucnoMjenjamRabatPosto
        End Get
        Set(ByVal value As Boolean)
            m_RucnoMjenjamRabatPosto = value
        End Set
    End Property
    Public Property RabatPosto() As Decimal
        Get
            Return m_RabatPosto
        End Get
        Set(ByVal newValue As Decimal)
            ' In percent mode with a new value, Racunaj_RabatPosto re-prices every row with this
            ' percent, overwriting each row's own RabatPosto. The header totals are then re-summed
            ' unless a totals pass is already running. That pass raises the RabatPosto notice,
            ' which is why this branch does not.
            If m_RucnoMjenjamRabatPosto = True Then
                If newValue <> m_RabatPosto Then
                    m_RabatPosto = newValue
                    Racunaj_RabatPosto()
                    If ChengamTablicu = False Then

                        ' The handler reads neither argument, so Nothing is passed when it is
                        ' called directly.
                        m_TablaArtikli_RowChanged(Nothing, Nothing)
                    End If
                Else
                    m_RabatPosto = newValue
                    NotifyPropertyChanged("RabatPosto")
                End If
            Else
                m_RabatPosto = newValue
                NotifyPropertyChanged("RabatPosto")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Re-prices every row from its NabCijena using the header's m_RabatPosto and _PopustPosto.
    ''' Per-unit Rabat is that percent of NabCijena, Cijena is NabCijena minus Rabat, and Iznos is
    ''' Cijena times Kolicina. Popust is _PopustPosto percent of Iznos, PorezIznos is PorezStopa
    ''' percent of the remainder, and Ukupno adds it back. With StriktnoRacunanje each money step is
    ''' rounded to OtpremnicaCijenaDecimala using the ZaokruzivanjeDecimala midpoint mode; otherwise
    ''' nothing is rounded. An exception stops the loop, and rows already processed keep their new
    ''' values.
    ''' </summary>
    Function Racunaj_RabatPosto() As Byte
        Try
            ' Holds back the totals pass for every cell written below. The Finally clears it, and
            ' callers run one pass themselves afterwards.
            mjenjam = True
            Dim mKolicina As Decimal
            Dim mCijena As Decimal
            Dim mPorezStopa As Decimal
            Dim mRabat, mRabatIznos As Decimal
            Dim mPorez As Decimal
            For i As Integer = 0 To m_Tablica.Rows.Count - 1
                mKolicina = CDec(m_Tablica.Rows(i)!Kolicina)
                If bOpcijeTvrtka.StriktnoRacunanje = True Then
                    Dim mNabCijena As Decimal = Math.Round(CDec(m_Tablica.Rows(i)!NabCijena), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    mPorezStopa = CDec(m_Tablica.Rows(i)!PorezStopa)
                    ' Dividing by 100 once lets the percent become an amount by plain
                    ' multiplication. Example: NabCijena 10.00 and m_RabatPosto 5 give a base of
                    ' 0.10 and a per-unit Rabat of 0.50.
                    Dim mOsnovica As Decimal = mNabCijena / 100
                    If m_RabatPosto = 0 Then
                        mRabat = 0
                        mRabatIznos = 0
                    Else
                        mRabat = m_RabatPosto
                        mRabatIznos = Math.Round(mRabat * mOsnovica, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                    mRabatIznos = Math.Round(mRabatIznos, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    mCijena = mNabCijena - mRabatIznos
                    m_Tablica.Rows(i)!RabatPosto = mRabat
                    m_Tablica.Rows(i)!Rabat = mRabatIznos

                    mCijena = Math.Round(mCijena, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(i)!Cijena = mCijena
                    ' Continuing the example with Kolicina 3: Cijena is 9.50 and Iznos is 28.50.
                    m_Tablica.Rows(i)!Iznos = Math.Round(mCijena * mKolicina, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                    mOsnovica = CDec(m_Tablica.Rows(i)!Iznos) / 100
                    Dim mPopustProcent, mPopustIznos As Decimal
                    If _PopustPosto = 0 Then
                        mPopustProcent = 0
                        mPopustIznos = 0
                    Else
                        mPopustProcent = _PopustPosto
                        ' With _PopustPosto 2, the base is 0.285 and Popust is 0.57, which leaves
                        ' IznosMinusPopust at 27.93.
                        mPopustIznos = Math.Round(mPopustProcent * mOsnovica, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    End If
                    m_Tablica.Rows(i)!PopustPosto = mPopustProcent
                    m_Tablica.Rows(i)!Popust = mPopustIznos
                    m_Tablica.Rows(i)!IznosMinusPopust = Math.Round(CDec(m_Tablica.Rows(i)!Iznos) - mPopustIznos, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    mOsnovica = CDec(m_Tablica.Rows(i)!IznosMinusPopust) / 100
                    ' PorezIznos is not rounded in either branch. PorezStopa 25 on 27.93 gives
                    ' 6.9825, and Ukupno becomes 34.9125.
                    mPorez = mOsnovica * mPorezStopa
                    m_Tablica.Rows(i)!PorezIznos = mPorez
                    m_Tablica.Rows(i)!Ukupno = mPorez + CDec(m_Tablica.Rows(i)!IznosMinusPopust)
                    ' These are the line totals the header sums. RabatIznos is 0.50 times 3,
                    ' giving 1.50, and NabavaIznos is 10.00 times 3, giving 30.00.
                    ' m_TablaArtikli_RowChanged adds them up into Rabat and IznosPrvi.
                    m_Tablica.Rows(i)!RabatIznos = Math.Round(mRabatIznos * mKolicina, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    m_Tablica.Rows(i)!NabavaIznos = Math.Round(mNabCijena * mKolicina, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Else
                    ' Same steps without any rounding, so the values keep full Decimal precision.
                    Dim mNabCijena As Decimal = CDec(m_Tablica.Rows(i)!NabCijena)
                    mPorezStopa = CDec(m_Tablica.Rows(i)!PorezStopa)
                    Dim mOsnovica As Decimal = mNabCijena / 100
                    If m_RabatPosto = 0 Then
                        mRabat = 0
                        mRabatIznos = 0
                    Else
                        mRabat = m_RabatPosto
                        mRabatIznos = mRabat * mOsnovica
                    End If
                    mCijena = mNabCijena - mRabatIznos
                    m_Tablica.Rows(i)!RabatPosto = mRabat
                    m_Tablica.Rows(i)!Rabat = mRabatIznos

                    mCijena = mCijena
                    m_Tablica.Rows(i)!Cijena = mCijena
                    m_Tablica.Rows(i)!Iznos = mCijena * mKolicina

                    mOsnovica = CDec(m_Tablica.Rows(i)!Iznos) / 100
                    Dim mPopustProcent, mPopustIznos As Decimal
                    If _PopustPosto = 0 Then
                        mPopustProcent = 0
                        mPopustIznos = 0
                    Else
                        mPopustProcent = _PopustPosto
                        mPopustIznos = mPopustProcent * mOsnovica
                    End If
                    m_Tablica.Rows(i)!PopustPosto = mPopustProcent
                    m_Tablica.Rows(i)!Popust = mPopustIznos
                    m_Tablica.Rows(i)!IznosMinusPopust = CDec(m_Tablica.Rows(i)!Iznos) - mPopustIznos

                    mOsnovica = CDec(m_Tablica.Rows(i)!IznosMinusPopust) / 100
                    mPorez = mOsnovica * mPorezStopa
                    m_Tablica.Rows(i)!PorezIznos = mPorez
                    m_Tablica.Rows(i)!Ukupno = mPorez + CDec(m_Tablica.Rows(i)!IznosMinusPopust)
                    m_Tablica.Rows(i)!RabatIznos = mRabatIznos * mKolicina
                    m_Tablica.Rows(i)!NabavaIznos = mNabCijena * mKolicina
                End If

            Next

        Catch ex As Exception

        Finally
            mjenjam = False
        End Try
    End Function
    ''' <summary>
    ''' Turns the Rabat amount into a percent of IznosPrvi and applies it to all rows. Example:
    ''' Rabat 15 over IznosPrvi 300 gives 300 / 100 = 3, so RabatPosto is 5. When IznosPrvi is 0 the
    ''' division throws, the catch skips the re-pricing, and the Finally still re-sums the totals
    ''' from the rows as they are.
    ''' </summary>
    Function Racunaj_RabatIznos() As Byte
        Try
            ' Setting the property rather than the field lets the RabatPosto setter re-price the
            ' rows when the caller has switched the percent flag on, as the Rabat and Popust
            ' setters do.
            RabatPosto = Math.Round(m_Rabat / (IznosPrvi / 100), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Racunaj_RabatPosto()
        Catch ex As Exception

        Finally
            m_TablaArtikli_RowChanged(Nothing, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Turns the Popust amount into a percent of the current Iznos and re-prices all rows. Example:
    ''' Popust 6 over Iznos 200 gives PopustPosto 3. A zero Iznos makes the division throw, and only
    ''' the totals pass in the Finally runs.
    ''' </summary>
    Function Racunaj_PopustIznos() As Byte
        Try
            PopustPosto = Math.Round(_Popust / (Iznos / 100), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
            Racunaj_RabatPosto()
        Catch ex As Exception

        Finally
            m_TablaArtikli_RowChanged(Nothing, Nothing)

        End Try
    End Function
    Public Property Popust() As Decimal
        Get
            Return _Popust
        End Get
        Set(ByVal newValue As Decimal)
            ' Mirrors the Rabat setter and shares the same amount flag. In amount mode a new
            ' Popust is turned into PopustPosto through Racunaj_PopustIznos, with the flags
            ' swapped for the duration.
            If m_RucnoMjenjamRabatIznos = True Then
                If newValue <> _Popust Then
                    _Popust = newValue
                    m_RucnoMjenjamRabatIznos = False
                    m_RucnoMjenjamRabatPosto = True
                    Racunaj_PopustIznos()
                    NotifyPropertyChanged("Popust")
                    m_RucnoMjenjamRabatIznos = True
                    m_RucnoMjenjamRabatPosto = False
                Else
                    _Popust = newValue
                    NotifyPropertyChanged("Popust")
                End If
            Else
                _Popust = newValue
                NotifyPropertyChanged("Popust")
            End If
        End Set
    End Property
    Public Property PopustPosto() As Decimal
        Get
            Return _PopustPosto
        End Get
        Set(ByVal newValue As Decimal)
            ' The old percent is captured before the field is overwritten, because the change test
            ' below compares against it rather than against the field.
            Dim mStariPopustPosto As Decimal = _PopustPosto
            _PopustPosto = newValue
            If m_RucnoMjenjamRabatPosto = True Then
                If newValue <> mStariPopustPosto Then
                    _PopustPosto = newValue
                    ' Applies the new Popust percent together with the current Rabat percent to
                    ' every row.
                    Racunaj_RabatPosto()
                    If ChengamTablicu = False Then

                        m_TablaArtikli_RowChanged(Nothing, Nothing)
                    End If
                Else
                    _PopustPosto = newValue
                    NotifyPropertyChanged("PopustPosto")
                End If
            Else
                _PopustPosto = newValue
                NotifyPropertyChanged("PopustPosto")
            End If
        End Set
    End Property
    Public Property IznosPrvi() As Decimal
        Get
            Return m_IznosPrvi
        End Get
        Set(ByVal newValue As Decimal)
            m_IznosPrvi = newValue
            NotifyPropertyChanged("IznosPrvi")
        End Set
    End Property
    Public Property Ukupno() As Decimal
        Get
            Return m_Ukupno
        End Get
        Set(ByVal newValue As Decimal)
            m_Ukupno = newValue
            NotifyPropertyChanged("Ukupno")
        End Set
    End Property
    Public Property Porez() As Decimal
        Get
            Return m_Porez
        End Get
        Set(ByVal newValue As Decimal)
            m_Porez = newValue
            NotifyPropertyChanged("Porez")
        End Set
    End Property
    Public Property SveUkupno() As Decimal
        Get
            Return m_SveUkupno
        End Get
        Set(ByVal newValue As Decimal)
            m_SveUkupno = newValue
            NotifyPropertyChanged("SveUkupno")
        End Set
    End Property
    Public Property Komentar() As String
        Get
            Return _Komentar
        End Get
        Set(ByVal newValue As String)
            _Komentar = newValue
        End Set
    End Property
    ''' <summary>
    ''' Returns the next free rbr, which is the largest rbr in the table plus one; rows numbered 1,
    ''' 2 and 5 give 6. It stays 1 when the table is missing or empty, or when MAX cannot be
    ''' converted, for example when every rbr is null.
    ''' </summary>
    Public Function MaxRbrArtikli() As Integer
        Dim mMaxRed As Integer = 1
        If m_Tablica IsNot Nothing Then
            If m_Tablica.Rows.Count > 0 Then
                Try
                    mMaxRed = CInt(m_Tablica.Compute("MAX(rbr)", String.Empty)) + 1
                Catch ex As Exception

                End Try
            End If
        End If

        Return mMaxRed
    End Function
    ''' <summary>
    ''' Builds the empty line table, the attachment table and the AWB table. Lines get NOT NULL
    ''' rules on the identifying and price columns, a default of 1 for Kolicina and 0 for the
    ''' percent and amount columns, and a computed RUC column. Both change events are wired to the
    ''' totals handler. This must run before anything touches m_Tablica, including the Partner
    ''' setter, which changes column defaults through TraziRabat.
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
            ' rbr numbers itself from 1 upward for rows that do not set it. Every loader in this
            ' class assigns rbr explicitly and renumbers from 1.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementStep = 1
            .Item("rbr").AutoIncrementSeed = 1
            .Add("artikal", GetType(Integer))
            ' Dodatno1 to Dodatno8 hold text, and Dodatno9 and Dodatno10 hold decimals. Loaders
            ' copy them by name from the matching Dodatno tables.
            For i As Integer = 1 To 8
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            For i As Integer = 9 To 10
                .Add("Dodatno" & i.ToString, GetType(Decimal))
            Next
            .Item("IDArtikal").AllowDBNull = False
            .Item("Sifra").AllowDBNull = False
            .Item("Naziv").AllowDBNull = False
            .Item("Mjera").AllowDBNull = False
            .Item("TBP").AllowDBNull = False
            .Item("PorezStopa").AllowDBNull = False
            .Item("Kolicina").AllowDBNull = False
            ' A row added without a quantity gets Kolicina 1. TraziRabat changes the defaults of
            ' the two percent columns for each partner.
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
            ' SpremiOtpremnicu fills ID with the stored line's row ID. The normativ copy and the
            ' Dodatno save use it to link their records to the line.
            .Add("ID", GetType(Integer))
            ' Computed per row as IznosMinusPopust minus CijenaNabava times Kolicina, with a
            ' missing CijenaNabava counted as 0. Example: 27.93 - 7 * 3 = 6.93. The totals pass
            ' sums it into RUC.
            .Add("RUC", GetType(Decimal), "IznosMinusPopust - (ISNULL(CijenaNabava,0) * Kolicina)")
        End With
        ' RowDeleted uses the same handler. Its event arguments have the same type, and the
        ' handler reads neither argument.
        AddHandler m_Tablica.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf m_TablaArtikli_RowChanged
        _TablicaDatoteke = New DataTable("Datoteke")
        With _TablicaDatoteke.Columns
            .Add("ID", GetType(Integer))
            .Add("FileName", GetType(String))
            .Add("FilePath", GetType(String))
            ' Computed display text: FileName, two spaces, then the path in parentheses. When
            ' FilePath is null the concatenation is null and ISNULL turns it into empty text, so
            ' attachments loaded from the database show only the file name.
            .Add("DisplayName", GetType(String), "FileName + ISNULL('  (' + FilePath +')', '')")

        End With
        TablicaAWB = New DataTable("AWB")
        With TablicaAWB.Columns
            ' Column order matters here, because PopuniAWB copies reader fields by index into Id
            ' and then Name.
            .Add("Id", GetType(Integer))
            .Add("Name", GetType(String))
        End With
    End Function
    ''' <summary>
    ''' The getter depends only on m_Partner. The setter discards its value and exists to raise the
    ''' change notice after the Partner setter has changed m_Partner.
    ''' </summary>
    Public Property PartnerOdabran As Boolean
        Get
            Return m_Partner > -1

        End Get
        Set(ByVal newValue As Boolean)

            NotifyPropertyChanged("PartnerOdabran")
        End Set
    End Property

    ''' <summary>
    ''' Tells whether m_Broj is already stored in the numbering period of _Datum in the current
    ''' table set. When editing, this document's own row is left out so it does not collide with
    ''' itself. It returns False on a zero count, no result or null. After an error it shows the
    ''' message, and the function ends with its default value of False.
    ''' </summary>
    Function BrojPostoji() As Boolean
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim mPocetak, mKraj As Date
                ' Period bounds are a whole year, the month of _Datum up to its last day from
                ' Date.DaysInMonth, or the single day, each ending at 23:59:59. Any other
                ' _Numeriranje value leaves both bounds at the Date default.
                Select Case _Numeriranje
                    Case 0
                        'po Godinama
                        mPocetak = New Date(_Datum.Year, 1, 1, 0, 0, 0)
                        mKraj = New Date(_Datum.Year, 12, 31, 23, 59, 59)
                    Case 1
                        'po Mjesecima
                        mPocetak = New Date(_Datum.Year, _Datum.Month, 1, 0, 0, 0)
                        mKraj = New Date(_Datum.Year, _Datum.Month, Date.DaysInMonth(_Datum.Year, _Datum.Month), 23, 59, 59)

                    Case 2
                        'po Danima
                        mPocetak = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 0, 0, 0)
                        mKraj = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)

                End Select
                Dim upit As String = "SELECT COUNT(*) FROM Dostavnice WHERE Datum >= " & Vratidatum(mPocetak, True, False) & " AND datum < " & Vratidatum(mKraj, True, False) & " AND Broj = " & m_Broj.ToString
                If Uredi = 1 Then
                    upit &= " AND ID <> " & _IDOtpremnica.ToString
                End If
                ' A plain replace is enough here because Dostavnice is the only table name in the
                ' text.
                If _Sustav = 1 Then upit = upit.Replace("Dostavnice", "DostavniceMalo")
                Dim Cmd As New SQLiteCommand(upit, cn)
                Dim strMax As Object = Cmd.ExecuteScalar()
                If strMax IsNot Nothing Then
                    If Not strMax.Equals(DBNull.Value) Then
                        If CInt(strMax) > 0 Then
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
                cn.Close()
            End Try
        End Using



    End Function
    ''' <summary>
    ''' Resolves a code (JeSifra = 1, matched on Sifra) or a name (matched on Naziv) to an item ID.
    ''' It tries, in turn, TablaArtikli, TablaUsluge, TablicaNormativiPravi, active
    ''' TablicaGotoviProizvodi rows, and finally TablaArtikli rows whose Dodatno equals the text.
    ''' The table that matched sets intartikal: 1, 0, 2 or 3 in that order, with 1 again for the
    ''' Dodatno match. The ByRef outputs receive the other of Sifra/Naziv, the prices, the Porez
    ''' data and the unit. It returns 0, leaving the outputs untouched, when nothing matches.
    ''' </summary>
    Public Function TraziID(ByVal JeSifra As Integer, ByVal opis As String, ByRef VratiString As String, ByRef PorezID As Integer, ByRef PorezStopa As Decimal, ByRef NabCijena As Decimal, ByRef MjeraID As Integer, ByRef Cijena As Decimal, ByRef intartikal As Integer, ByVal strDodatniTekst As String) As Integer
        Dim mTraziString As String
        If JeSifra = 1 Then
            ' Single quotes are doubled so the text stays a single literal inside the
            ' DataTable.Select filter.
            mTraziString = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            mTraziString = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If

        Dim m As DataRow()

        ' The article search is the only one that needs exactly one match. Two or more matching
        ' articles fall through to the TablaUsluge search.
        m = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos = True, mTraziString & " AND Aktivan = 1", mTraziString).ToString)
        If m.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = m(0)!Naziv.ToString
            Else
                VratiString = m(0)!Sifra.ToString
            End If
            NabCijena = CDec(m(0)!NabCijena)
            PorezID = CInt(m(0)!IDPorez)
            Dim mPorez As DataRow()
            mPorez = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
            ' PorezStopa is set only when exactly one TablaPorezi row has that ID; otherwise the
            ' caller's value is kept.
            If mPorez.Length = 1 Then
                PorezStopa = CDec(mPorez(0)!StopaUkupno)
            End If
            MjeraID = CInt(m(0)!IDMjera)
            ' The price column follows the table set: Cijena for Sustav 0, MaloprodajnaCijena
            ' otherwise.
            If _Sustav = 0 Then
                Cijena = CDec(m(0)!Cijena)
            Else
                Cijena = CDec(m(0)!MaloprodajnaCijena)
            End If
            If IsDBNull(m(0)!Dodatno) = False Then
                strDodatniTekst = m(0)!Dodatno.ToString
            End If
            intartikal = 1
            Return CInt(m(0)!ID)

        Else
            m = kGlavna.TablaUsluge.Select(IIf(bOpcijeTvrtka.UslugeSamoAktivniUnos = True, mTraziString & " AND Aktivan = 1", mTraziString).ToString)
            ' From here on, the first of several matches is taken.
            If m.Length > 0 Then
                If JeSifra = 1 Then
                    VratiString = m(0)!Naziv.ToString
                Else
                    VratiString = m(0)!Sifra.ToString
                End If
                NabCijena = CDec(m(0)!Cijena)
                PorezID = CInt(m(0)!IDPorez)
                Dim mPorez As DataRow()

                mPorez = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                If mPorez.Length = 1 Then
                    PorezStopa = CDec(mPorez(0)!StopaUkupno)
                End If
                If IsDBNull(m(0)!Dodatno) = False Then
                    strDodatniTekst = m(0)!Dodatno.ToString
                End If
                MjeraID = CInt(m(0)!IDMjera)
                If _Sustav = 0 Then
                    Cijena = CDec(m(0)!Cijena)
                Else
                    Cijena = CDec(m(0)!MaloprodajnaCijena)
                End If
                intartikal = 0
                Return CInt(m(0)!ID)
            Else
                ' TablicaNormativiPravi is searched without an Aktivan filter. Its cost comes from
                ' kGlavna.DajNabavnuVrijednostPraviNormativ, and its price is always Cijena,
                ' whatever the Sustav.
                m = kGlavna.TablicaNormativiPravi.Select(mTraziString)
                If m.Length > 0 Then
                    If JeSifra = 1 Then
                        VratiString = m(0)!Naziv.ToString
                    Else
                        VratiString = m(0)!Sifra.ToString
                    End If
                    NabCijena = kGlavna.DajNabavnuVrijednostPraviNormativ(CInt(m(0)!ID))
                    PorezID = CInt(m(0)!IDPorez)
                    Dim mPorez As DataRow()

                    mPorez = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                    If mPorez.Length = 1 Then
                        PorezStopa = CDec(mPorez(0)!StopaUkupno)
                    End If
                    MjeraID = CInt(m(0)!IDMjera)
                    Cijena = CDec(m(0)!Cijena)
                    intartikal = 2

                    Return CInt(m(0)!ID)
                Else
                    ' TablicaGotoviProizvodi rows must be active. They carry no cost or price of
                    ' their own, so both are 0, and they always get the Porez ID from
                    ' kGlavna.DajOsnovniIDPorez.
                    m = kGlavna.TablicaGotoviProizvodi.Select(mTraziString & " AND Aktivan = 1")
                    If m.Length > 0 Then
                        If JeSifra = 1 Then
                            VratiString = m(0)!Naziv.ToString
                        Else
                            VratiString = m(0)!Sifra.ToString
                        End If
                        If IsDBNull(m(0)!Dodatno) = False Then
                            strDodatniTekst = m(0)!Dodatno.ToString
                        End If

                        NabCijena = 0
                        PorezID = kGlavna.DajOsnovniIDPorez
                        Dim mPorez As DataRow()

                        mPorez = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                        If mPorez.Length = 1 Then
                            PorezStopa = CDec(mPorez(0)!StopaUkupno)
                        End If
                        MjeraID = CInt(m(0)!IDMjera)
                        Cijena = 0
                        intartikal = 3
                        Return CInt(m(0)!ID)

                    Else
                        ' Last resort: the same text is compared with the TablaArtikli Dodatno
                        ' column, honouring ArtikliSamoAktivniUnos as the first search does.
                        m = kGlavna.TablaArtikli.Select(IIf(bOpcijeTvrtka.ArtikliSamoAktivniUnos = True, "Dodatno ='" & opis.Replace("'", "''") & "' AND Aktivan = 1", "Dodatno ='" & opis.Replace("'", "''") & "'").ToString)
                        If m.Length > 0 Then
                            If JeSifra = 1 Then
                                VratiString = m(0)!Naziv.ToString
                                opis = m(0)!Sifra.ToString
                            Else
                                VratiString = m(0)!Sifra.ToString
                                opis = m(0)!Naziv.ToString
                            End If
                            NabCijena = CDec(m(0)!NabCijena)
                            PorezID = CInt(m(0)!IDPorez)
                            Dim mPorez As DataRow()

                            mPorez = kGlavna.TablaPorezi.Select("ID = " & PorezID.ToString, String.Empty)
                            If mPorez.Length = 1 Then
                                PorezStopa = CDec(mPorez(0)!StopaUkupno)
                            End If

                            If IsDBNull(m(0)!Dodatno) = False Then
                                strDodatniTekst = m(0)!Dodatno.ToString
                            End If
                            MjeraID = CInt(m(0)!IDMjera)
                            If _Sustav = 0 Then
                                Cijena = CDec(m(0)!Cijena)
                            Else
                                Cijena = CDec(m(0)!MaloprodajnaCijena)
                            End If
                            intartikal = 1
                            Return CInt(m(0)!ID)
                        End If

                    End If
                End If

            End If
        End If



        Return 0
    End Function
    ''' <summary>
    ''' When exactly one partner row matches m_Partner, copies its Rabat into _PartnerRabat and
    ''' makes it the default percent for rows created later. That is PopustPosto when
    ''' DokumentUnosPopust is set and RabatPosto otherwise, with the other default set to 0.
    ''' Existing rows keep their values. With no match nothing changes, including _PartnerRabat.
    ''' </summary>
    Private Function TraziRabat() As Byte
        If m_Partner > -1 Then
            Dim mPartneri As DataRow()
            mPartneri = kGlavna.TablaPartneri.Select("ID = " & m_Partner.ToString, String.Empty)
            If mPartneri.Length = 1 Then
                _PartnerRabat = CDec(mPartneri(0)!Rabat)
                If bOpcijeTvrtka.DokumentUnosPopust = True Then
                    m_Tablica.Columns("PopustPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("RabatPosto").DefaultValue = 0
                Else
                    m_Tablica.Columns("RabatPosto").DefaultValue = _PartnerRabat
                    m_Tablica.Columns("PopustPosto").DefaultValue = 0
                End If
            End If
        End If

    End Function
    Public Property StariPartner As Integer
        Get
            Return _StariPartner
        End Get
        Set(ByVal value As Integer)
            _StariPartner = value
        End Set
    End Property
    ReadOnly Property PartnerRabat As Decimal
        Get
            Return _PartnerRabat
        End Get

    End Property
    Property StariRabat As Decimal
        Get
            Return _StariRabat
        End Get
        Set(ByVal value As Decimal)
            _StariRabat = value
        End Set
    End Property
    ''' <summary>
    ''' Splits the lines by artikal code (1, 0 and 2) into arrays of IDArtikal and passes them with
    ''' the current Partner to kGlavna.ImaPopustiPartner. Lines with code 3 are not passed. The
    ''' codes are compared as text.
    ''' </summary>
    Function ImaPartnerRabateArtikli() As Boolean
        Dim mArtikaliRow = m_Tablica.Rows.OfType(Of DataRow).Where(Function(row) row("artikal").ToString = "1")
        Dim mArtikliIDovi = mArtikaliRow.Select(Function(row) CInt(row("IDArtikal"))).ToArray
        Dim mUslugeRow = m_Tablica.Rows.OfType(Of DataRow).Where(Function(row) row("artikal").ToString = "0")
        Dim mUslugeIDovi = mUslugeRow.Select(Function(row) CInt(row("IDArtikal"))).ToArray
        Dim mGotoviRow = m_Tablica.Rows.OfType(Of DataRow).Where(Function(row) row("artikal").ToString = "2")
        Dim mGotoviIDovi = mGotoviRow.Select(Function(row) CInt(row("IDArtikal"))).ToArray
        Return kGlavna.ImaPopustiPartner(Partner, mArtikliIDovi, mUslugeIDovi, mGotoviIDovi)
    End Function
    ''' <summary>
    ''' Writes the document in one SQLite transaction. It inserts or updates the header. When
    ''' editing, it gives back the Artikli quantities of the old lines and removes the old lines and
    ''' normativ rows. It then inserts all current lines with their Dodatno data, copies normativ
    ''' components, takes the new quantities off Artikli, synchronises attachments and links the
    ''' AWB. indexiArtikli receives every affected Artikli ID, old and new, duplicates included; the
    ''' caller must pass an array, possibly empty, because its Length is read. Any failure rolls
    ''' back, is logged and shown, and False is returned.
    ''' </summary>
    Public Function SpremiOtpremnicu(ByRef indexiArtikli() As Integer) As Boolean
        Dim stariBrojevi As Boolean
        Dim rez As Boolean = False
        Dim mTran As SQLiteTransaction = Nothing
        Dim m As DataRow
        Dim mAffected As Integer
        Dim prebaceniBrojevi As Integer = 0
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                'Upisivanje u Bazu 
                'Transakcija
                cn.Open()
                ' Every command below is bound to this transaction, so none of the changes persist
                ' until the single Commit near the end.
                mTran = cn.BeginTransaction
                Dim cmd2 As New SQLiteCommand(String.Empty, cn)
                Dim strSQL As String
                Dim rez2 As Object = Nothing
                ' For a new document, the INSERT returns the new row ID through last_insert_rowid
                ' in the same command. The UPDATE does not touch IDFaktura, so a link stored on
                ' the first save is kept.
                If Uredi = 0 Then
                    strSQL = "INSERT INTO Dostavnice (Broj, Datum, Partner, Iznos, Rabat, Ukupno, Porez, Sveukupno, storno, BrojDodatno, Komentar, IDPonuda,IDDostavljac, IDVozilo, IDKontakt, Izradio, Skonto, IDFaktura, IDOperater) VALUES (@Broj, @Datum, @Partner, @Iznos, @Rabat, @Ukupno, @Porez, @Sveukupno,  0, @BrojDodatno, @Komentar, @IDPonuda, @IDDostavljac, @IDVozilo, @IDKontakt, @Izradio, @Skonto, @IDFaktura, @IDOperater);SELECT last_insert_rowid()"
                Else
                    strSQL = "UPDATE Dostavnice SET Broj = @Broj, Datum = @Datum, Partner = @Partner, Iznos = @Iznos, Rabat = @Rabat, Ukupno = @Ukupno, Porez = @Porez, Sveukupno = @Sveukupno, storno = 0, BrojDodatno=@BrojDodatno, Komentar=@Komentar, IDPonuda=@IDPonuda, IDDostavljac=@IDDostavljac,  IDVozilo= @IDVozilo, IDKontakt=@IDKontakt, Izradio=@Izradio, Skonto=@Skonto, IDOperater=@IDOperater WHERE ID = @ID"
                End If
                ' Table names switch to the Malo variants in the text before the parameters are
                ' bound.
                If _Sustav = 1 Then
                    strSQL = strSQL.Replace("Dostavnice", "DostavniceMalo")
                End If

                cmd2.CommandText = strSQL
                cmd2.Transaction = mTran
                With cmd2.Parameters
                    .Clear()
                    If Uredi > 0 Then
                        .AddWithValue("@ID", _IDOtpremnica)
                    End If
                    .AddWithValue("@Broj", m_Broj)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@Partner", m_Partner)
                    .AddWithValue("@Iznos", m_Iznos)
                    .AddWithValue("@Rabat", m_Rabat)
                    .AddWithValue("@Skonto", _Popust)
                    .AddWithValue("@Ukupno", m_Ukupno)
                    .AddWithValue("@Porez", m_Porez)
                    .AddWithValue("@Sveukupno", m_SveUkupno)
                    ' Empty Komentar and Izradio are stored as NULL rather than empty text.
                    ' BrojDodatno is stored as it is.
                    If _Komentar.Length = 0 Then
                        .AddWithValue("@Komentar", DBNull.Value)
                    Else
                        .AddWithValue("@Komentar", _Komentar)
                    End If

                    .AddWithValue("@BrojDodatno", _BrojDodatno)
                    .AddWithValue("@IDPonuda", _IDPonude)
                    .AddWithValue("@IDDostavljac", _IDDostavljac)
                    .AddWithValue("@IDVozilo", _IDVozilo)
                    .AddWithValue("@IDKontakt", _IDKontakt)
                    If _Izradio.Length = 0 Then
                        .AddWithValue("@Izradio", DBNull.Value)
                    Else
                        .AddWithValue("@Izradio", _Izradio)
                    End If
                    ' @IDFaktura appears only in the INSERT text, so it is bound only for new
                    ' documents. -1 stands for no source and becomes NULL.
                    If Uredi = 0 Then
                        If _IDFakture = -1 Then
                            .AddWithValue("@IDFaktura", DBNull.Value)
                        Else
                            .AddWithValue("@IDFaktura", _IDFakture)
                        End If
                    End If

                    .AddWithValue("@IDOperater", bOpcijeLokalno.IDOperater)
                End With
                If Uredi = 0 Then
                    rez2 = cmd2.ExecuteScalar
                    If rez2 IsNot Nothing AndAlso Not rez2.Equals(DBNull.Value) Then
                        ' The new ID is kept in _IDOtpremnica, and the line, normativ, attachment
                        ' and AWB rows below all refer to it.
                        _IDOtpremnica = CInt(rez2)
                        mAffected = 1
                    Else

                        Throw New Exception("Unos otpremnice nije uspio !!!")

                    End If
                Else
                    mAffected = cmd2.ExecuteNonQuery()
                End If

                ' mAffected must be exactly 1. An UPDATE that matched no row or several rows ends
                ' in the exception below and a rollback.
                If mAffected = 1 Then
                    Dim sqlString As String
                    ' Editing starts by undoing the Artikli effect of the lines as they were
                    ' stored. The IDs involved, from lines with artikal = 1 and from normativ
                    ' components with Artikal = 1, go into indexiArtikli.
                    If Uredi = 1 Then
                        sqlString = "SELECT IDArtikal  FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND artikal = 1 UNION SELECT DostavnicaNormativ.IDArtikal FROM DostavnicaNormativ LEFT OUTER JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID  WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1"
                        If _Sustav = 1 Then
                            ' The leading space limits the rename to table names, leaving column
                            ' names such as IDDostavnicaArtikli intact.
                            sqlString = sqlString.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                            sqlString = sqlString.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                        End If
                        cmd2.CommandText = sqlString
                        With cmd2.Parameters
                            .Clear()
                            .AddWithValue("@IDFakture", _IDOtpremnica)
                        End With
                        Dim rdr2 As SQLiteDataReader = cmd2.ExecuteReader
                        While rdr2.Read
                            ReDim Preserve indexiArtikli(prebaceniBrojevi)
                            indexiArtikli.SetValue(CInt(rdr2(0)), prebaceniBrojevi)
                            prebaceniBrojevi += 1
                        End While
                        rdr2.Close()
                        rdr2 = Nothing
                        If indexiArtikli.Length > 0 Then


                            ' Adds each stored line quantity back to its article. Example: a
                            ' stored line of 4 units on an article at 10 brings it to 14; the step
                            ' further down takes the new quantity off again.
                            sqlString = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM(Kolicina) FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN (SELECT IDArtikal FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) "
                            If _Sustav = 1 Then
                                sqlString = sqlString.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                            End If
                            cmd2.CommandText = sqlString
                            cmd2.ExecuteNonQuery()
                            ' Adds back normativ components as the component quantity times the
                            ' line quantity. A component of 2 per unit on a line of 5 returns 10.
                            sqlString = "UPDATE Artikli SET Kolicina = Kolicina + (SELECT SUM( DostavnicaNormativ.Kolicina * DostavnicaArtikli.Kolicina) FROM DostavnicaNormativ  JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID  WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1 AND DostavnicaNormativ.IDArtikal =  Artikli.ID) where ID IN (SELECT DostavnicaNormativ.IDArtikal FROM DostavnicaNormativ  JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID  WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1)"

                            If _Sustav = 1 Then
                                sqlString = sqlString.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                                sqlString = sqlString.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                            End If
                            cmd2.CommandText = sqlString
                            cmd2.ExecuteNonQuery()

                        End If

                        ' The old lines and normativ rows are removed only after their quantities
                        ' have been added back, because both UPDATEs read them.
                        sqlString = "DELETE FROM DostavnicaArtikli WHERE IDDostavnica = " & _IDOtpremnica.ToString
                        If _Sustav = 1 Then
                            sqlString = sqlString.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        End If
                        cmd2.CommandText = sqlString
                        cmd2.ExecuteNonQuery()
                        sqlString = "DELETE FROM DostavnicaNormativ WHERE IDDostavnica = " & _IDOtpremnica.ToString
                        If _Sustav = 1 Then
                            sqlString = sqlString.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                        End If
                        cmd2.CommandText = sqlString
                        cmd2.ExecuteNonQuery()
                    End If
                    ' Parameters are declared once with their types, and only their values change
                    ' for each row.
                    With cmd2.Parameters
                        .Clear()
                        .Add("@IDArtikal", DbType.Int32)
                        .Add("@IDOtpremnica", DbType.Int32)
                        .Add("@Sifra", DbType.String)
                        .Add("@Naziv", DbType.String)
                        .Add("@Mjera", DbType.Int32)
                        .Add("@TBP", DbType.Int32)
                        .Add("@PorezStopa", DbType.Decimal)
                        .Add("@CijenaNabava", DbType.Decimal)
                        .Add("@NabCijena", DbType.Decimal)
                        .Add("@Cijena", DbType.Decimal)
                        .Add("@Rabat", DbType.Decimal)
                        .Add("@RabatPosto", DbType.Decimal)
                        .Add("@PorezIznos", DbType.Decimal)
                        .Add("@Kolicina", DbType.Decimal)
                        .Add("@Ukupno", DbType.Decimal)
                        .Add("@rbr", DbType.Int32)
                        .Add("@artikal", DbType.Int32)
                        .Add("@DodatniTekst", DbType.String)
                        .Add("@Skonto", DbType.Decimal)
                        .Add("@SkontoPosto", DbType.Decimal)


                    End With
                    ' Each row's new ID from last_insert_rowid is written back into its ID column.
                    ' The Dodatno save and the normativ copy below rely on these IDs.
                    For i As Integer = 0 To Me.Tablica.Rows.Count - 1
                        m = Me.Tablica.Rows(i)
                        Dim mIDArtikal As Integer = CInt(m.Item("IDArtikal"))
                        With cmd2.Parameters
                            .Item("@IDArtikal").Value = m.Item("IDArtikal")
                            .Item("@IDOtpremnica").Value = _IDOtpremnica
                            .Item("@Sifra").Value = m.Item("Sifra")
                            .Item("@Naziv").Value = m.Item("Naziv")
                            .Item("@Mjera").Value = m.Item("Mjera")
                            .Item("@TBP").Value = m.Item("TBP")
                            .Item("@PorezStopa").Value = m.Item("PorezStopa")
                            .Item("@CijenaNabava").Value = m.Item("CijenaNabava")
                            .Item("@NabCijena").Value = m.Item("NabCijena")
                            .Item("@Cijena").Value = m.Item("Cijena")
                            .Item("@Rabat").Value = m.Item("Rabat")
                            .Item("@RabatPosto").Value = m.Item("RabatPosto")
                            .Item("@PorezIznos").Value = m.Item("PorezIznos")
                            .Item("@Kolicina").Value = m.Item("Kolicina")
                            .Item("@Ukupno").Value = m.Item("Ukupno")
                            .Item("@rbr").Value = m.Item("rbr")
                            .Item("@artikal").Value = m.Item("artikal")
                            .Item("@DodatniTekst").Value = m.Item("DodatniTekst")
                            .Item("@Skonto").Value = m.Item("Popust")
                            .Item("@SkontoPosto").Value = m.Item("PopustPosto")
                            ' Only lines with artikal = 1 are reported in indexiArtikli from this
                            ' loop.
                            If CInt(m.Item("artikal")) = 1 Then
                                ReDim Preserve indexiArtikli(prebaceniBrojevi)
                                indexiArtikli.SetValue(mIDArtikal, prebaceniBrojevi)
                                prebaceniBrojevi += 1
                            End If

                        End With


                        strSQL = "INSERT INTO DostavnicaArtikli (IDArtikal, IDDostavnica, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto) VALUES (@IDArtikal, @IDOtpremnica, @Sifra, @Naziv, @Mjera, @TBP, @PorezStopa, @CijenaNabava, @NabCijena, @Cijena, @Rabat, @RabatPosto, @PorezIznos, @Kolicina, @Ukupno, @rbr, @artikal, @DodatniTekst, @Skonto, @SkontoPosto);SELECT last_insert_rowid()"
                        If _Sustav = 1 Then strSQL = strSQL.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        cmd2.CommandText = strSQL

                        rez2 = cmd2.ExecuteScalar

                        If rez2 IsNot Nothing AndAlso Not rez2.Equals(DBNull.Value) Then
                            m.Item("ID") = CInt(rez2)

                        Else
                            Throw New Exception("Unos artikala u dostavnicu nije uspio !!!")
                        End If

                    Next
                    ' kGlavna.SpremiArtikalDodatno is handed cmd2, the command that carries this
                    ' transaction, together with the line table and its ID column.
                    If _Sustav = 1 Then
                        kGlavna.SpremiArtikalDodatno(cmd2, "DostavnicaMaloArtikliDodatno", m_Tablica, "ID")
                    Else
                        kGlavna.SpremiArtikalDodatno(cmd2, "DostavnicaArtikliDodatno", m_Tablica, "ID")
                    End If
                    ' UNOS GOTOVIH PROIZVODA - normativa 2
                    Dim mRowsNormativi() As DataRow = m_Tablica.Select("artikal = 2 AND ID IS NOT NULL")
                    ' For each line with artikal = 2, the IDs of its components with Artikal = 1
                    ' are read first and buffered in a queue, then appended to indexiArtikli after
                    ' the reader is closed. The INSERT ... SELECT then copies all of that
                    ' normativ's components, whatever their Artikal, under the line's ID.
                    If mRowsNormativi.Length > 0 Then
                        Dim mQueue As New Queue
                        cmd2.Parameters.Clear()

                        cmd2.Parameters.Add("@ID", DbType.Int32)
                        cmd2.Parameters.Add("@IDDostavnica", DbType.Int32)
                        cmd2.Parameters.Add("@IDNormativ", DbType.Int32)
                        For i As Integer = 0 To mRowsNormativi.Length - 1 Step 1
                            mQueue.Clear()
                            cmd2.CommandText = "SELECT IDArtikal, Kolicina FROM NormativPraviArtikli WHERE IDNormativ = " & mRowsNormativi(i)!IDArtikal.ToString & " AND Artikal = 1"
                            Dim drr As SQLiteDataReader = cmd2.ExecuteReader
                            While drr.Read = True
                                Dim vals() As Object = {drr(0), CDec(drr(1))}
                                mQueue.Enqueue(vals)
                            End While
                            drr.Close()
                            drr = Nothing
                            While mQueue.Count > 0
                                Dim mIDArtikal As Integer = CInt((CType(mQueue.Dequeue, Object()))(0))
                                ReDim Preserve indexiArtikli(prebaceniBrojevi)
                                indexiArtikli.SetValue(mIDArtikal, prebaceniBrojevi)
                                prebaceniBrojevi += 1
                            End While

                            ' Component quantities are copied per unit of the line; the Artikli
                            ' UPDATE below multiplies them by the line's Kolicina.
                            strSQL = "INSERT INTO DostavnicaNormativ(IDDostavnicaArtikli, IDDostavnica, IDArtikal, Kolicina, Artikal, rbr) SELECT @ID, @IDDostavnica, IDArtikal, Kolicina, Artikal, rbr FROM NormativPraviArtikli WHERE IDNormativ = @IDNormativ"
                            If _Sustav = 1 Then
                                strSQL = strSQL.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                            End If
                            cmd2.CommandText = strSQL
                            cmd2.Parameters("@ID").Value = mRowsNormativi(i)!ID
                            cmd2.Parameters("@IDDostavnica").Value = _IDOtpremnica
                            cmd2.Parameters("@IDNormativ").Value = mRowsNormativi(i)!IDArtikal
                            cmd2.ExecuteNonQuery()

                        Next
                    End If
                    ' Takes the new quantities off Artikli with the same two statements as the
                    ' restore above, now subtracting. Continuing the example, a new quantity of 3
                    ' takes the article from 14 to 11.
                    If indexiArtikli.Length > 0 Then


                        With cmd2.Parameters
                            .Clear()
                            .AddWithValue("@IDFakture", _IDOtpremnica)
                        End With
                        sqlString = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM(Kolicina) FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) where ID IN (SELECT IDArtikal FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND IDArtikal = Artikli.ID AND artikal = 1) "

                        If _Sustav = 1 Then
                            sqlString = sqlString.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                        End If
                        cmd2.CommandText = sqlString
                        cmd2.ExecuteNonQuery()

                        sqlString = "UPDATE Artikli SET Kolicina = Kolicina - (SELECT SUM( DostavnicaNormativ.Kolicina * DostavnicaArtikli.Kolicina) FROM DostavnicaNormativ  JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID  WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1 AND DostavnicaNormativ.IDArtikal =  Artikli.ID) where ID IN (SELECT DostavnicaNormativ.IDArtikal FROM DostavnicaNormativ  JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID  WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1)"
                        If _Sustav = 1 Then
                            sqlString = sqlString.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                            sqlString = sqlString.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                        End If
                        cmd2.CommandText = sqlString
                        cmd2.ExecuteNonQuery()
                        ' Records each component's current Artikli NabCijena on its normativ row,
                        ' read after the quantity changes within the same transaction.
                        sqlString = "UPDATE DostavnicaNormativ SET NormativNabCijena=(SELECT NabCijena FROM Artikli WHERE ID = IDArtikal) WHERE DostavnicaNormativ.IDDostavnica = @IDFakture AND DostavnicaNormativ.Artikal = 1"
                        If _Sustav = 1 Then
                            sqlString = sqlString.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                            sqlString = sqlString.Replace(" DostavnicaNormativ", " DostavnicaMaloNormativ")
                        End If
                        cmd2.CommandText = sqlString
                        cmd2.ExecuteNonQuery()

                    End If

                    ' When editing, removes stored attachments that are no longer in the table.
                    ' With no rows at all, or only new rows without an ID, every stored attachment
                    ' of this document is deleted. Otherwise each stored attachment whose ID is
                    ' not among the kept rows is deleted.
                    If Uredi = 1 Then
                        If _TablicaDatoteke.Rows.Count = 0 Then
                            cmd2.CommandText = "DELETE FROM DostavnicaPrivitci WHERE IDDostavnica = " & _IDOtpremnica.ToString

                            If _Sustav = 1 Then
                                cmd2.CommandText = cmd2.CommandText.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                            End If
                            cmd2.ExecuteNonQuery()
                        Else
                            Dim mRows As DataRow()
                            mRows = _TablicaDatoteke.Select("ID IS NOT NULL")
                            If mRows.Length = 0 Then
                                cmd2.CommandText = "DELETE FROM DostavnicaPrivitci WHERE IDDostavnica = " & _IDOtpremnica.ToString
                                If _Sustav = 1 Then
                                    cmd2.CommandText = cmd2.CommandText.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                                End If
                                cmd2.ExecuteNonQuery()
                            Else
                                ' Builds the ID list for NOT IN. stariBrojevi only marks that the
                                ' first ID has been written, so later ones get a comma; IDs 4 and
                                ' 9 give (4,9).
                                Dim minStr As String = "("
                                For i As Integer = 0 To mRows.Length - 1 Step 1
                                    If stariBrojevi = True Then
                                        minStr &= "," & mRows(i)("ID").ToString
                                    Else
                                        minStr &= mRows(i)("ID").ToString
                                        stariBrojevi = True
                                    End If
                                Next
                                minStr &= ")"
                                cmd2.CommandText = "DELETE FROM DostavnicaPrivitci WHERE IDDostavnica = " & _IDOtpremnica.ToString & " AND ID NOT IN " & minStr

                                If _Sustav = 1 Then
                                    cmd2.CommandText = cmd2.CommandText.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                                End If
                                cmd2.ExecuteNonQuery()

                            End If
                        End If
                    End If

                    ' New attachments are the rows without an ID. Their file contents are stored
                    ' as base64 text in the File column.
                    Dim mRowsDatoteke As DataRow() = _TablicaDatoteke.Select("ID IS NULL")
                    If mRowsDatoteke.Length > 0 Then
                        With cmd2.Parameters
                            .Clear()
                            .AddWithValue("@IDFaktura", _IDOtpremnica)
                            .Add("@FileName", DbType.String)
                            .Add("@File", DbType.String)
                        End With
                        cmd2.CommandText = "INSERT INTO DostavnicaPrivitci(IDDostavnica,[FileName], [File]) VALUES (@IDFaktura, @FileName, @File)"

                        If _Sustav = 1 Then
                            cmd2.CommandText = cmd2.CommandText.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                        End If
                        Dim DefaultPutanja As String
                        Dim mfs As FileStream = Nothing
                        Dim fileData As Byte()
                        For i As Integer = 0 To mRowsDatoteke.Length - 1 Step 1
                            ' A path that no longer exists is skipped. A file that fails to read
                            ' or insert is passed on, and the note rolls back.
                            If File.Exists(mRowsDatoteke(i)("FilePath").ToString) = True Then
                                DefaultPutanja = String.Empty
                                Try
                                    mfs = New FileStream(mRowsDatoteke(i)("FilePath").ToString, FileMode.Open, FileAccess.Read)
                                    ' The buffer is sized to the file length and filled by one
                                    ' Read call before the stream is closed.
                                    ReDim fileData(CInt(mfs.Length) - 1)
                                    mfs.Read(fileData, 0, CInt(mfs.Length))
                                    mfs.Close()
                                    DefaultPutanja = Convert.ToBase64String(fileData, 0, fileData.Length)
                                    With cmd2.Parameters
                                        .Item("@FileName").Value = mRowsDatoteke(i)("FileName").ToString
                                        .Item("@File").Value = DefaultPutanja
                                    End With
                                    cmd2.ExecuteNonQuery()

                                Catch ex As Exception
                                    Throw
                                Finally
                                    If mfs IsNot Nothing Then mfs.Close()
                                End Try

                            End If
                        Next
                    End If
                    ' Links the chosen AWB to this document and its Sustav. Once IDOtpremnica is
                    ' set, PopuniAWB no longer lists it.
                    If _IsAWB = True Then
                        If IdAWB > -1 Then
                            cmd2.CommandText = "UPDATE AWB SET IDOtpremnica = " & _IDOtpremnica.ToString & ", OtpremnicaSustav = " & _Sustav.ToString & " WHERE Id =" & IdAWB.ToString
                            cmd2.ExecuteNonQuery()
                        End If
                    End If
                    mTran.Commit()


                    rez = True
                Else
                    Throw New Exception("Unos nije uspio !!!")
                End If
            Catch ex As Exception

                ' Rollback undoes the header, lines, quantity changes and attachments together.
                ' _IDOtpremnica and the rows' ID column may still hold values written during the
                ' failed attempt.
                If mTran IsNot Nothing Then mTran.Rollback()
                bLogger.Error("NovaDostavnica - SpremiOtpremnicu", ex)
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Spremanje otpremnice - Greška")
            Finally
                cn.Close()
            End Try
        End Using
        Return rez
    End Function
    ''' <summary>
    ''' Recomputes all header totals from m_Tablica after any row change or deletion, and after
    ''' loaders and re-pricing finish. It is skipped while mjenjam is set. RUC and IznosPrvi are
    ''' always summed without rounding; the other sums are rounded like the rows when
    ''' StriktnoRacunanje is on. Each SUM sits in its own Try because Compute over no matching rows
    ''' returns DBNull, which CDec rejects, so an empty table gives zeros.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)

        If mjenjam = False Then
            ChengamTablicu = True
            Try
                _RUC = CDec(Me.Tablica.Compute("SUM(RUC)", "RUC IS NOT NULL"))
            Catch ex As Exception
                _RUC = 0
            End Try
            Try
                m_IznosPrvi = CDec(Tablica.Compute("SUM(NabavaIznos)", "NabavaIznos IS NOT NULL"))
            Catch ex As Exception
                m_IznosPrvi = 0
            End Try

            If bOpcijeTvrtka.StriktnoRacunanje = True Then

                Try
                    ' Rabat and the two percent fields are written directly, not through their
                    ' properties, so the amount and percent setters cannot start a re-pricing from
                    ' inside this pass. Their notices are raised at the end.
                    m_Rabat = Math.Round(CDec(Me.Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    m_Rabat = 0
                End Try
                Try
                    Iznos = Math.Round(CDec(Me.Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    Iznos = 0
                End Try
                If m_Rabat = 0 Then
                    m_RabatPosto = 0
                Else
                    ' Example: a RabatIznos sum of 1.50 over an IznosPrvi of 30.00 gives 1.50 /
                    ' 0.30 = 5. The percent is not rounded.
                    m_RabatPosto = m_Rabat / (m_IznosPrvi / 100)
                End If


                Try
                    _Popust = Math.Round(CDec(Me.Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    _Popust = 0
                End Try
                If _Popust = 0 Then
                    _PopustPosto = 0
                Else
                    ' Popust as a percent of Iznos: 0.57 over 28.50 gives 2.
                    _PopustPosto = _Popust / (Iznos / 100)
                End If

                Try
                    Ukupno = Math.Round(CDec(Me.Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    Ukupno = 0
                End Try
                Try
                    Porez = Math.Round(CDec(Me.Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    Porez = 0
                End Try
                Try
                    ' SveUkupno is the rounded sum of the two already rounded totals, for example
                    ' 27.93 + 6.98 = 34.91.
                    SveUkupno = Math.Round(Ukupno + Porez, bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                Catch ex As Exception
                    SveUkupno = 0
                End Try
            Else

                Try
                    m_Rabat = CDec(Me.Tablica.Compute("SUM(RabatIznos)", "RabatIznos IS NOT NULL"))
                Catch ex As Exception
                    m_Rabat = 0
                End Try
                Try
                    Iznos = CDec(Me.Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL"))
                Catch ex As Exception
                    Iznos = 0
                End Try

                If m_Rabat = 0 Then
                    m_RabatPosto = 0
                Else
                    m_RabatPosto = m_Rabat / (IznosPrvi / 100)
                End If
                Try
                    _Popust = CDec(Me.Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL"))

                Catch ex As Exception
                    _Popust = 0
                End Try
                If _Popust = 0 Then
                    _PopustPosto = 0
                Else
                    _PopustPosto = _Popust / (Iznos / 100)
                End If

                Try
                    Ukupno = CDec(Me.Tablica.Compute("SUM(IznosMinusPopust)", "IznosMinusPopust IS NOT NULL"))
                Catch ex As Exception
                    Ukupno = 0
                End Try
                Try
                    Porez = CDec(Me.Tablica.Compute("SUM(PorezIznos)", "PorezIznos IS NOT NULL"))
                Catch ex As Exception
                    Porez = 0
                End Try
                Try
                    SveUkupno = Ukupno + Porez
                Catch ex As Exception
                    SveUkupno = 0
                End Try
            End If
            ' Iznos, Ukupno, Porez and SveUkupno already announced themselves through their
            ' setters. These notices cover the values written straight to fields.
            NotifyPropertyChanged("RUC")
            NotifyPropertyChanged("Rabat")
            NotifyPropertyChanged("RabatPosto")
            NotifyPropertyChanged("Popust")
            NotifyPropertyChanged("PopustPosto")
            ChengamTablicu = False
        End If


    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Releases the line table and this document's key, so another document can take the
        ' number. After the first call nothing runs again.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
            If kGlavna.IntegeriDostavnice.Contains(_MojID) Then
                kGlavna.IntegeriDostavnice.Remove(_MojID)
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Copies a stored document (ID_LIKE, read from the current table set) into this new document:
    ''' partner, IDDostavljac, IDVozilo, IDKontakt and all lines. Its number, date, BrojDodatno and
    ''' Komentar are not copied. Uredi is set to 0, so saving inserts a new record. The Integer
    ''' result is always 0.
    ''' </summary>
    Public Function UcitajOtpremnicuLIKE(ByVal ID_LIKE As Integer) As Integer
        Dim konvertEuro As Boolean
        Uredi = 0
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                cn.Open()
                Dim strSQL As String = String.Empty
                strSQL = "SELECT Partner, IDDostavljac, IDVozilo, IDKontakt, Datum FROM Dostavnice WHERE ID = @ID"
                If _Sustav = 1 Then strSQL = strSQL.Replace("Dostavnice", "DostavniceMalo")

                Dim Cmd As New SQLiteCommand(strSQL, cn)
                Cmd.Parameters.AddWithValue("@ID", ID_LIKE)
                Dim r As SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)
                If r.Read = True Then
                    With r
                        ' The Partner setter clears IDKontakt, so the contact is read after it.
                        Partner = .GetInt32(0)
                        If (Not .IsDBNull(.GetOrdinal("IDDostavljac"))) Then
                            _IDDostavljac = CInt(r("IDDostavljac"))
                        Else
                            _IDDostavljac = -1
                        End If
                        If (Not .IsDBNull(.GetOrdinal("IDVozilo"))) Then
                            _IDVozilo = CInt(r("IDVozilo"))
                        Else
                            _IDVozilo = -1
                        End If
                        If (Not .IsDBNull(.GetOrdinal("IDKontakt"))) Then
                            _IDKontakt = CInt(r("IDKontakt"))
                        Else
                            _IDKontakt = -1
                        End If
                        Dim mDatum = CDate(r("Datum"))

                        ' Amounts are converted when the source year is below the cut-off in this
                        ' test, this document's year is above it, and kGlavna.UcitajEuroIzKune is
                        ' on. The choice applies to every line of the source.
                        konvertEuro = mDatum.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune

                    End With
                End If
                r.Close()
                strSQL = "SELECT IDArtikal, IDDostavnica, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID WHERE IDDostavnica = @ID ORDER BY rbr"
                ' The converted query divides every money column by 7.5345 and rounds to 2
                ' decimals in SQL. Kolicina and both percent columns are read unchanged.
                If konvertEuro Then strSQL = "SELECT IDArtikal, IDDostavnica, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID WHERE IDDostavnica = @ID ORDER BY rbr"

                If _Sustav = 1 Then strSQL = strSQL.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                Cmd.CommandText = strSQL
                r = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim mRow As DataRow = Nothing
                Dim mRBr As Integer = 1
                With r

                    While r.Read = True
                        mRow = m_Tablica.NewRow
                        mRow.Item("IDArtikal") = r.Item("IDArtikal")
                        mRow.Item("Sifra") = r.Item("Sifra")
                        mRow.Item("Naziv") = r.Item("Naziv")
                        mRow.Item("Mjera") = r.Item("Mjera")
                        mRow.Item("TBP") = r.Item("TBP")
                        mRow.Item("PorezStopa") = r.Item("PorezStopa")
                        mRow.Item("CijenaNabava") = r.Item("CijenaNabava")
                        mRow.Item("Ukupno") = r.Item("Ukupno")
                        mRow.Item("PorezIznos") = r.Item("PorezIznos")
                        If bOpcijeTvrtka.StriktnoRacunanje = True Then
                            mRow.Item("Kolicina") = Math.Round(CDec(r.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaKolicinaDecimala)
                            ' Line values are rebuilt backwards from the stored totals.
                            ' IznosMinusPopust is Ukupno - PorezIznos, Iznos adds Popust back,
                            ' Cijena is Iznos / Kolicina, and NabCijena is Cijena + Rabat.
                            ' Example: Ukupno 34.91, PorezIznos 6.98, Popust 0.57, Kolicina 3 and
                            ' Rabat 0.50 give 27.93, 28.50, 9.50 and 10.00.
                            mRow.Item("IznosMinusPopust") = Math.Round(CDec(r.Item("Ukupno")) - CDec(r.Item("PorezIznos")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("RabatPosto") = r.Item("RabatPosto")
                            mRow.Item("PopustPosto") = r.Item("SkontoPosto")
                            mRow.Item("Popust") = Math.Round(CDec(r.Item("Skonto")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("DodatniTekst") = r.Item("DodatniTekst")
                            mRow.Item("Iznos") = Math.Round(CDec(mRow.Item("IznosMinusPopust")) + CDec(mRow.Item("Popust")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            ' A Kolicina of 0 would make the division fail, so such lines keep the
                            ' stored Cijena.
                            mRow.Item("Cijena") = Math.Round(If(CDec(r.Item("Kolicina")) = 0D, CDec(r.Item("Cijena")), CDec(mRow.Item("Iznos")) / CDec(r.Item("Kolicina"))), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("Rabat") = Math.Round(CDec(r.Item("Rabat")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("NabCijena") = Math.Round(CDec(mRow.Item("Cijena")) + CDec(mRow.Item("Rabat")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("rbr") = .Item("rbr")
                            mRow.Item("artikal") = .Item("artikal")
                            mRow.Item("RabatIznos") = Math.Round(CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("NabavaIznos") = Math.Round(CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            mRow.Item("Kolicina") = CDec(r.Item("Kolicina"))
                            mRow.Item("IznosMinusPopust") = CDec(r.Item("Ukupno")) - CDec(r.Item("PorezIznos"))
                            mRow.Item("RabatPosto") = r.Item("RabatPosto")
                            mRow.Item("PopustPosto") = r.Item("SkontoPosto")
                            mRow.Item("Popust") = r.Item("Skonto")
                            mRow.Item("Iznos") = CDec(mRow.Item("IznosMinusPopust")) + CDec(mRow.Item("Popust"))
                            mRow.Item("Cijena") = If(CDec(r.Item("Kolicina")) = 0D, CDec(r.Item("Cijena")), CDec(mRow.Item("Iznos")) / CDec(r.Item("Kolicina")))
                            mRow.Item("Rabat") = CDec(r.Item("Rabat"))
                            mRow.Item("NabCijena") = CDec(mRow.Item("Cijena")) + CDec(mRow.Item("Rabat"))
                            mRow.Item("DodatniTekst") = r.Item("DodatniTekst")
                            mRow.Item("rbr") = .Item("rbr")
                            mRow.Item("artikal") = .Item("artikal")
                            mRow.Item("RabatIznos") = CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina"))
                            mRow.Item("NabavaIznos") = CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina"))
                        End If

                        For ii As Integer = 1 To 10
                            mRow.Item("Dodatno" & ii.ToString) = r.Item("Dodatno" & ii.ToString)
                        Next

                        ' Stored rbr values are replaced by 1, 2, 3 and so on in reading order,
                        ' which closes any gaps.
                        mRow.Item("rbr") = mRBr
                        mRBr += 1
                        m_Tablica.Rows.Add(mRow)
                    End While
                End With


                r.Close()
                r = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                ' One totals pass runs after all rows are in. It also runs when loading failed
                ' part way.
                mjenjam = False

                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Loads the stored document _IDOtpremnica for editing. It sets Uredi to 1 and reads the header
    ''' into the fields, the lines into m_Tablica and the attachment names into _TablicaDatoteke. It
    ''' then runs one totals pass and keeps the resulting SveUkupno in m_StariSveUkupno. The Integer
    ''' result is always 0.
    ''' </summary>
    Public Function UcitajOtpremnicu() As Integer
        Uredi = 1
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mjenjam = True
                cn.Open()
                Dim strSQL As String = String.Empty
                'Datum, Broj, Partner
                strSQL = "SELECT Datum, Broj, Partner, BrojDodatno, Komentar, IDPonuda, IDDostavljac, IDVozilo, IDKontakt, Izradio FROM Dostavnice WHERE ID = @ID"
                If _Sustav = 1 Then strSQL = strSQL.Replace("Dostavnice", "DostavniceMalo")

                Dim Cmd As New SQLiteCommand(strSQL, cn)
                Cmd.Parameters.AddWithValue("@ID", _IDOtpremnica)
                Dim r As SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)
                If r.Read = True Then
                    With r
                        ' Date and number go straight into the fields so the Datum setter's
                        ' renumbering does not run. _StariDatum is aligned so that a later Datum
                        ' change is measured from the stored date.
                        _Datum = .GetDateTime(0)
                        _StariDatum = _Datum
                        m_Broj = .GetInt32(1)
                        ' Partner goes through its setter, which sets default percents and the AWB
                        ' list. The remaining IDs are read afterwards because that setter clears
                        ' IDKontakt.
                        Partner = .GetInt32(2)
                        m_StariPartner = m_Partner
                        If (Not .IsDBNull(3)) Then
                            _BrojDodatno = .GetString(3)
                        End If
                        If (Not .IsDBNull(4)) Then
                            _Komentar = .GetString(4)
                        End If
                        If (Not .IsDBNull(5)) Then
                            _IDPonude = .GetInt32(5)
                        End If
                        If (Not .IsDBNull(.GetOrdinal("IDDostavljac"))) Then
                            _IDDostavljac = CInt(r("IDDostavljac"))
                        Else
                            _IDDostavljac = -1
                        End If
                        If (Not .IsDBNull(.GetOrdinal("IDVozilo"))) Then
                            _IDVozilo = CInt(r("IDVozilo"))
                        Else
                            _IDVozilo = -1
                        End If
                        If (Not .IsDBNull(.GetOrdinal("IDKontakt"))) Then
                            _IDKontakt = CInt(r("IDKontakt"))
                        Else
                            _IDKontakt = -1
                        End If
                        If (Not .IsDBNull(.GetOrdinal("Izradio"))) Then
                            _Izradio = r("Izradio").ToString
                        End If
                    End With
                End If
                r.Close()
                strSQL = "SELECT IDArtikal, IDDostavnica, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM DostavnicaArtikli LEFT OUTER JOIN DostavnicaArtikliDodatno ON DostavnicaArtikli.ID = DostavnicaArtikliDodatno.ID WHERE IDDostavnica = @ID ORDER BY rbr"
                If _Sustav = 1 Then strSQL = strSQL.Replace(" DostavnicaArtikli", " DostavnicaMaloArtikli")
                Cmd.CommandText = strSQL
                r = Cmd.ExecuteReader()
                Dim mRow As DataRow = Nothing
                Dim mRBr As Integer = 1
                With r

                    While r.Read = True
                        mRow = m_Tablica.NewRow
                        mRow.Item("IDArtikal") = r.Item("IDArtikal")
                        mRow.Item("Sifra") = r.Item("Sifra")
                        mRow.Item("Naziv") = r.Item("Naziv")
                        mRow.Item("Mjera") = r.Item("Mjera")
                        mRow.Item("TBP") = r.Item("TBP")
                        mRow.Item("PorezStopa") = r.Item("PorezStopa")
                        mRow.Item("CijenaNabava") = r.Item("CijenaNabava")
                        mRow.Item("DodatniTekst") = r.Item("DodatniTekst")
                        mRow.Item("PorezIznos") = r.Item("PorezIznos")
                        mRow.Item("Kolicina") = r.Item("Kolicina")
                        mRow.Item("Cijena") = CDec(r.Item("Cijena"))
                        mRow.Item("Rabat") = r.Item("Rabat")
                        ' Unlike the copy loaders, this one keeps the stored Cijena. NabCijena is
                        ' Cijena + Rabat and Iznos is Cijena * Kolicina, both unrounded, while
                        ' IznosMinusPopust still comes from Ukupno - PorezIznos.
                        mRow.Item("NabCijena") = CDec(r.Item("Cijena")) + CDec(r.Item("Rabat"))
                        mRow.Item("Iznos") = CDec(r.Item("Cijena")) * CDec(r.Item("Kolicina"))
                        mRow.Item("RabatPosto") = r.Item("RabatPosto")
                        mRow.Item("PopustPosto") = r.Item("SkontoPosto")
                        mRow.Item("Popust") = r.Item("Skonto")
                        mRow.Item("IznosMinusPopust") = CDec(r.Item("Ukupno")) - CDec(r.Item("PorezIznos"))
                        mRow.Item("Ukupno") = r.Item("Ukupno")
                        mRow.Item("rbr") = mRBr
                        mRBr += 1
                        mRow.Item("artikal") = r.Item("artikal")

                        If bOpcijeTvrtka.StriktnoRacunanje = True Then
                            mRow.Item("RabatIznos") = Math.Round(CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("NabavaIznos") = Math.Round(CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        Else
                            mRow.Item("RabatIznos") = CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina"))
                            mRow.Item("NabavaIznos") = CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina"))
                        End If
                        For ii As Integer = 1 To 10
                            mRow.Item("Dodatno" & ii.ToString) = r.Item("Dodatno" & ii.ToString)
                        Next
                        m_Tablica.Rows.Add(mRow)
                    End While
                End With
                r.Close()
                r = Nothing
                'Učitavanje datoteka
                Cmd.CommandText = "SELECT ID, [FileName] FROM DostavnicaPrivitci WHERE IDDostavnica = " & _IDOtpremnica.ToString
                If _Sustav = 1 Then Cmd.CommandText = Cmd.CommandText.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                ' Stored attachments get only ID and FileName; FilePath stays null.
                ' SpremiOtpremnicu therefore treats them as kept rather than new, and DisplayName
                ' shows the bare name.
                r = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                With r
                    While .Read
                        mRow = _TablicaDatoteke.NewRow
                        mRow.Item(0) = r.Item(0)
                        mRow.Item(1) = r.Item(1)
                        _TablicaDatoteke.Rows.Add(mRow)
                    End While
                End With
                r.Close()
                r = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                mjenjam = False

                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
                m_StariSveUkupno = m_SveUkupno
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Sets m_Broj to the highest number stored in the numbering period of _Datum plus one, so a
    ''' maximum of 41 gives 42. An empty period starts at 1 for yearly numbering and at _NumerStart
    ''' for monthly or daily numbering. Numbers held only by open, unsaved documents are not seen
    ''' here; callers step past those using kGlavna.IntegeriDostavnice. On error the message is
    ''' shown and m_Broj keeps its value.
    ''' </summary>
    Private Function NoviBroj() As Byte
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim mPocetak, mKraj As Date
                Select Case _Numeriranje
                    Case 0
                        'po Godinama
                        mPocetak = New Date(_Datum.Year, 1, 1, 0, 0, 0)
                        mKraj = New Date(_Datum.Year, 12, 31, 23, 59, 59)
                    Case 1
                        'po Mjesecima
                        mPocetak = New Date(_Datum.Year, _Datum.Month, 1, 0, 0, 0)
                        mKraj = New Date(_Datum.Year, _Datum.Month, Date.DaysInMonth(_Datum.Year, _Datum.Month), 23, 59, 59)

                    Case 2
                        'po Danima
                        mPocetak = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 0, 0, 0)
                        mKraj = New Date(_Datum.Year, _Datum.Month, _Datum.Day, 23, 59, 59)

                End Select
                Dim upit As String = "SELECT MAX(Broj) FROM Dostavnice WHERE Datum >= " & Vratidatum(mPocetak, True, False) & " AND datum < " & Vratidatum(mKraj, True, False)
                If _Sustav = 1 Then upit = upit.Replace("Dostavnice", "DostavniceMalo")
                Dim Cmd As New SQLiteCommand(upit, cn)
                Dim strMax As Object = Cmd.ExecuteScalar()
                If strMax IsNot Nothing Then
                    If Not strMax.Equals(DBNull.Value) Then
                        m_Broj = CInt(strMax) + 1
                    Else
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
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Key this document holds in kGlavna.IntegeriDostavnice. The setter changes only the field,
    ''' not the list entry.
    ''' </summary>
    Public Property MojID As String
        Get
            Return _MojID
        End Get
        Set(ByVal value As String)
            _MojID = value
        End Set
    End Property


    Dim _MojID As String
    ''' <summary>
    ''' Source Ponude ID, or -1 for none. It is saved into the IDPonuda column.
    ''' </summary>
    Private _IDPonude As Integer = -1
    Public ReadOnly Property IDPonude As Integer
        Get
            Return _IDPonude
        End Get

    End Property
    ''' <summary>
    ''' Source Fakture ID set by UcitajFakturuLIKE. -1 stores NULL in IDFaktura on insert.
    ''' </summary>
    Private _IDFakture As Integer = -1
    Public ReadOnly Property IDFakture As Integer
        Get
            Return _IDFakture
        End Get

    End Property
    ''' <summary>
    ''' IDs passed to the most recent UcitajRobuIzRadniNalogProizvodnja call.
    ''' </summary>
    Private IndexiRadniNalogProizvodnja As Integer() = Nothing
    ''' <summary>
    ''' Copies a Ponude record into this new document: partner, BrojDodatno, Komentar and all lines,
    ''' keeping _IDPonude for the saved IDPonuda. The Ponude tables are read whatever the Sustav is.
    ''' Line values follow the stored Cijena as in UcitajOtpremnicu, with the same optional
    ''' conversion as UcitajOtpremnicuLIKE. The Integer result is always 0.
    ''' </summary>
    Public Function UcitajOtpremnicuIzPonude(ByVal ID_Fakture As Integer) As Integer
        Dim konvertEuro As Boolean
        Uredi = 0
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _IDPonude = ID_Fakture
                mjenjam = True
                cn.Open()
                Dim strSQL As String = String.Empty
                Dim Cmd As New SQLiteCommand("SELECT Partner, Odgoda, BrojDodatno, Komentar, Datum  FROM Ponude WHERE ID = @ID", cn)
                Cmd.Parameters.AddWithValue("@ID", ID_Fakture)
                Dim r As SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)
                If r.Read = True Then
                    With r
                        Partner = .GetInt32(0)
                        If (Not .IsDBNull(2)) Then
                            _BrojDodatno = .GetString(2)
                        End If

                        If (Not .IsDBNull(3)) Then
                            _Komentar = .GetString(3)
                        End If

                        Dim mDatum = CDate(r("Datum"))

                        konvertEuro = mDatum.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune

                    End With
                End If
                r.Close()
                strSQL = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID  WHERE IDPonuda = @ID ORDER BY rbr"
                If konvertEuro Then strSQL = "SELECT IDArtikal, IDPonuda, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10  FROM PonudaArtikli LEFT OUTER JOIN PonudaArtikliDodatno ON PonudaArtikli.ID = PonudaArtikliDodatno.ID  WHERE IDPonuda = @ID ORDER BY rbr"

                Cmd.CommandText = strSQL
                r = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim mRow As DataRow = Nothing
                Dim mRBr As Integer = 1
                With r

                    While r.Read = True
                        mRow = m_Tablica.NewRow
                        mRow.Item("IDArtikal") = r.Item("IDArtikal")
                        mRow.Item("Sifra") = r.Item("Sifra")
                        mRow.Item("Naziv") = r.Item("Naziv")
                        mRow.Item("Mjera") = r.Item("Mjera")
                        mRow.Item("TBP") = r.Item("TBP")
                        mRow.Item("PorezStopa") = r.Item("PorezStopa")
                        mRow.Item("CijenaNabava") = r.Item("CijenaNabava")
                        mRow.Item("DodatniTekst") = r.Item("DodatniTekst")
                        mRow.Item("PorezIznos") = r.Item("PorezIznos")
                        mRow.Item("Kolicina") = r.Item("Kolicina")
                        mRow.Item("Cijena") = CDec(r.Item("Cijena"))
                        mRow.Item("Rabat") = r.Item("Rabat")
                        mRow.Item("NabCijena") = CDec(r.Item("Cijena")) + CDec(r.Item("Rabat"))
                        mRow.Item("Iznos") = CDec(r.Item("Cijena")) * CDec(r.Item("Kolicina"))
                        mRow.Item("RabatPosto") = r.Item("RabatPosto")
                        mRow.Item("PopustPosto") = r.Item("SkontoPosto")
                        mRow.Item("Popust") = r.Item("Skonto")
                        mRow.Item("IznosMinusPopust") = CDec(r.Item("Ukupno")) - CDec(r.Item("PorezIznos"))
                        mRow.Item("Ukupno") = r.Item("Ukupno")
                        ' The stored rbr is read here but replaced further down by the running
                        ' counter.
                        mRow.Item("rbr") = r.Item("rbr")

                        mRow.Item("artikal") = r.Item("artikal")

                        If bOpcijeTvrtka.StriktnoRacunanje = True Then
                            mRow.Item("RabatIznos") = Math.Round(CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("NabavaIznos") = Math.Round(CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)

                        Else
                            mRow.Item("RabatIznos") = CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina"))
                            mRow.Item("NabavaIznos") = CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina"))
                        End If
                        mRow.Item("rbr") = mRBr

                        For ii As Integer = 1 To 10
                            mRow.Item("Dodatno" & ii.ToString) = r.Item("Dodatno" & ii.ToString)
                        Next

                        mRBr += 1
                        m_Tablica.Rows.Add(mRow)
                    End While
                End With
                r.Close()
                r = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                mjenjam = False

                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Adds the lines of one or more supplier delivery notes as stock articles with no rabat or
    ''' popust. ProdCijena becomes the line price and NabCijena becomes the cost. The first ID's
    ''' date alone decides the conversion for all the given notes. Lines are numbered 1..n, ordered
    ''' by source note and then by rbr. Any error is shown and ends the load.
    ''' </summary>
    Public Function UcitajRobuIzDostavnicaDObavljaca(mIndexi() As Integer) As Byte

        If mIndexi Is Nothing Then Return 0
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim Cmd As New SQLiteCommand("SELECT  Datum  FROM DostavniceDobavljaca WHERE ID = " & mIndexi(0).ToString, cn)
                Dim mDatum = CDate(Cmd.ExecuteScalar)
                Dim konvertEuro As Boolean = mDatum.Year < 2023 And _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                ' Columns are read by position: 7 is NabCijena and 8 is ProdCijena. The Porez rate
                ' comes from Porezi through the tbp column in a subquery.
                Dim mUpit As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8 FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN DostavniceDobavljacaArtikliDodatno ON DostavniceDobavljacaArtikli.ID = DostavniceDobavljacaArtikliDodatno.IDDostavnicaDobavljacaArtikal  WHERE IDDostavnica = "
                If konvertEuro Then mUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, round((NabCijena/7.5345),2), round((ProdCijena/7.5345),2), 0, 0, round((ProdCijena/7.5345),2), Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8 FROM DostavniceDobavljacaArtikli LEFT OUTER JOIN DostavniceDobavljacaArtikliDodatno ON DostavniceDobavljacaArtikli.ID = DostavniceDobavljacaArtikliDodatno.IDDostavnicaDobavljacaArtikal  WHERE IDDostavnica = "
                Dim mFirst As Boolean
                ' IDs are joined as IDDostavnica = a OR IDDostavnica = b; with a single ID only
                ' the first form appears.
                For i As Integer = 0 To mIndexi.Length - 1
                    If mFirst = False Then
                        mUpit &= mIndexi(i).ToString
                        mFirst = True
                    Else
                        mUpit &= " OR IDDostavnica =" & mIndexi(i).ToString
                    End If

                Next
                mUpit &= " ORDER BY IDDostavnica, rbr"
                Cmd.CommandText = mUpit
                Dim r As SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim mBrojac As Integer = 1
                With r
                    Dim mRow As DataRow = Nothing

                    While r.Read = True
                        mRow = m_Tablica.NewRow
                        mRow.Item("IDArtikal") = r.Item(0)
                        mRow.Item("Sifra") = r.Item(1)
                        mRow.Item("Naziv") = r.Item(2)
                        mRow.Item("Mjera") = r.Item(3)
                        mRow.Item("TBP") = r.Item(4)
                        mRow.Item("PorezStopa") = r.Item(5)
                        mRow.Item("Kolicina") = r.Item(6)
                        mRow.Item("CijenaNabava") = r.Item(7)
                        mRow.Item("NabCijena") = Math.Round(CDec(r.Item(8)), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("RabatPosto") = 0
                        mRow.Item("Rabat") = 0
                        mRow.Item("PopustPosto") = 0
                        mRow.Item("Popust") = 0
                        mRow.Item("Cijena") = mRow.Item("NabCijena")
                        ' PorezIznos is Cijena times Kolicina taken at PorezStopa percent, without
                        ' rounding; 4.00 times 5 at 25 gives 5. Ukupno then adds it to
                        ' IznosMinusPopust.
                        mRow.Item("PorezIznos") = (CDec(mRow.Item("Cijena")) * CDec(mRow.Item("Kolicina"))) / 100 * CDec((mRow.Item("PorezStopa")))
                        If bOpcijeTvrtka.StriktnoRacunanje = True Then
                            mRow.Item("RabatIznos") = Math.Round(CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("NabavaIznos") = Math.Round(CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("Iznos") = Math.Round(CDec(mRow.Item("Cijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            mRow.Item("RabatIznos") = CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina"))
                            mRow.Item("NabavaIznos") = CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina"))
                            mRow.Item("Iznos") = CDec(mRow.Item("Cijena")) * CDec(mRow.Item("Kolicina"))
                        End If
                        mRow.Item("IznosMinusPopust") = mRow.Item("Iznos")
                        mRow.Item("Ukupno") = CDec(mRow.Item("IznosMinusPopust")) + CDec(mRow.Item("PorezIznos"))
                        mRow.Item("rbr") = mBrojac
                        mBrojac += 1
                        mRow.Item("artikal") = 1
                        For ii As Integer = 1 To 8
                            mRow.Item("Dodatno" & ii.ToString) = r.Item("Dodatno" & ii.ToString)
                        Next

                        ' This method does not set mjenjam, so unless a caller has set it, each
                        ' added row runs the totals pass and the header is current after the last
                        ' row.
                        m_Tablica.Rows.Add(mRow)
                    End While
                End With
                r.Close()
                r = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()

            End Try
        End Using

    End Function
    ''' <summary>
    ''' Adds the lines with artikal = 1 from one or more UFakture records, with no Rabat or Popust,
    ''' priced and costed like UcitajRobuIzDostavnicaDObavljaca. Unlike that method, conversion is
    ''' decided per source record. Only records whose own year is below the cut-off are divided by
    ''' 7.5345 in SQL, and only while this document's year is above it and kGlavna.UcitajEuroIzKune
    ''' is on.
    ''' </summary>
    Public Function UcitajRobuIzUlaznih(mIndexi() As Integer) As Byte

        If mIndexi Is Nothing Then Return 0

        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim Cmd As New SQLiteCommand("SELECT  Datum  FROM UFakture WHERE ID = " & mIndexi(0).ToString, cn)
                Dim mDatum = CDate(Cmd.ExecuteScalar)
                Dim mEuro As Boolean = _Datum.Year > 2022 And kGlavna.UcitajEuroIzKune
                Dim mStari As New List(Of Integer)
                For Each mID As Integer In mIndexi
                    Cmd.CommandText = "SELECT  Datum  FROM UFakture WHERE ID = " & mID.ToString
                    ' Collects the IDs of the records that need conversion. The CASE expressions
                    ' below convert only lines whose IDUFaktura is in that list.
                    If mEuro AndAlso CDate(Cmd.ExecuteScalar).Year < 2023 Then mStari.Add(mID)
                Next
                Dim konvertEuro As Boolean = mStari.Count > 0
                Dim mStariIn As String = DajIndexiSqlIn(mStari.ToArray)
                Dim mUpit As String = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, NabCijena, ProdCijena, 0, 0, ProdCijena, artikal, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8 FROM UFaktureArtikli LEFT OUTER JOIN UFaktureArtikliDodatno ON UFaktureArtikli.ID = UFaktureArtikliDodatno.IDUFakturaArtikal WHERE artikal = 1 AND (IDUFaktura = "
                If konvertEuro Then mUpit = "SELECT IDArtikal, Sifra, Naziv, Mjera, tbp, (SELECT Stopa FROM Porezi WHERE ID = tbp), Kolicina, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((NabCijena/7.5345),2) ELSE NabCijena END AS NabCijena, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END AS ProdCijena, 0, 0, CASE WHEN IDUFaktura IN " & mStariIn & " THEN round((ProdCijena/7.5345),2) ELSE ProdCijena END, artikal, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8 FROM UFaktureArtikli LEFT OUTER JOIN UFaktureArtikliDodatno ON UFaktureArtikli.ID = UFaktureArtikliDodatno.IDUFakturaArtikal WHERE artikal = 1 AND (IDUFaktura = "
                Dim mFirst As Boolean
                For i As Integer = 0 To mIndexi.Length - 1
                    If mFirst = False Then
                        mUpit &= mIndexi(i).ToString
                        mFirst = True
                    Else
                        mUpit &= " OR IDUFaktura =" & mIndexi(i).ToString
                    End If

                Next
                ' The OR chain sits in parentheses so that artikal = 1 applies to every listed
                ' record.
                mUpit &= ") ORDER BY IDUFaktura, rbr"
                Cmd.CommandText = mUpit
                Dim r As SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim mBrojac As Integer = 1
                With r
                    Dim mRow As DataRow = Nothing

                    While r.Read = True
                        mRow = m_Tablica.NewRow
                        mRow.Item("IDArtikal") = r.Item("IDArtikal")
                        mRow.Item("Sifra") = r.Item("Sifra")
                        mRow.Item("Naziv") = r.Item("Naziv")
                        mRow.Item("Mjera") = r.Item("Mjera")
                        mRow.Item("TBP") = r.Item("tbp")
                        mRow.Item("PorezStopa") = r.Item(5)
                        mRow.Item("Kolicina") = r.Item(6)
                        mRow.Item("CijenaNabava") = r.Item(7)
                        mRow.Item("NabCijena") = Math.Round(CDec(r.Item(8)), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("RabatPosto") = 0
                        mRow.Item("Rabat") = 0
                        mRow.Item("PopustPosto") = 0
                        mRow.Item("Popust") = 0
                        mRow.Item("Cijena") = mRow.Item("NabCijena")
                        mRow.Item("PorezIznos") = (CDec(mRow.Item("Cijena")) * CDec(mRow.Item("Kolicina"))) / 100 * CDec((mRow.Item("PorezStopa")))
                        If bOpcijeTvrtka.StriktnoRacunanje = True Then
                            mRow.Item("RabatIznos") = Math.Round(CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("NabavaIznos") = Math.Round(CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            mRow.Item("Iznos") = Math.Round(CDec(mRow.Item("Cijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        Else
                            mRow.Item("RabatIznos") = CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina"))
                            mRow.Item("NabavaIznos") = CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina"))
                            mRow.Item("Iznos") = CDec(mRow.Item("Cijena")) * CDec(mRow.Item("Kolicina"))

                        End If
                        mRow.Item("IznosMinusPopust") = mRow.Item("Iznos")
                        mRow.Item("Ukupno") = CDec(mRow.Item("IznosMinusPopust")) + CDec(mRow.Item("PorezIznos"))
                        mRow.Item("artikal") = 1
                        mRow.Item("rbr") = mBrojac
                        For ii As Integer = 1 To 8
                            mRow.Item("Dodatno" & ii.ToString) = r.Item("Dodatno" & ii.ToString)
                        Next
                        mBrojac += 1
                        m_Tablica.Rows.Add(mRow)
                    End While
                End With
                r.Close()
                r = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Adds the products of the given RadniNalog records as lines with artikal = 3, with every
    ''' price, cost, percent and amount set to 0. It then takes the partner of the first of those
    ''' records that has one. One command runs both SELECTs, and NextResult moves from the products
    ''' to the partner. It ends with one totals pass.
    ''' </summary>
    Public Function UcitajRobuIzRadniNalogProizvodnja(ByVal indexiProizvodnja As Integer()) As Byte
        If indexiProizvodnja Is Nothing Then Return 0
        IndexiRadniNalogProizvodnja = indexiProizvodnja
        Dim mString As String = DajIndexiSqlIn(IndexiRadniNalogProizvodnja)
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim sqlString As String = "SELECT IDProizvod, 
                                        Sifra, 
                                        Naziv, 
                                        IDMjera,
                                        IDPorez, 
                                        Kolicina, 
                                        3 AS artikal,  
                                        Napomena, 
                                        Dodatni1,
                                        Dodatni2,
                                        Dodatni3,
                                        Dodatni4,
                                        Dodatni5,
                                        Dodatni6,
                                        Rbr  
                                    FROM RadniNalogProizvodi  
                                    WHERE IDRadniNalog IN " & mString & ";"
                sqlString &= vbCrLf & "SELECT IDPartner FROM RadniNalog WHERE ID IN " & mString & " AND IDPartner IS NOT NULL LIMIT 1"
                cn.Open()
                Dim cmd As New SQLiteCommand(sqlString, cn)
                Dim mr As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim mRBr As Integer = 1
                With mr
                    Dim mRow As DataRow = Nothing
                    While .Read
                        mRow = m_Tablica.NewRow
                        mRow!IDArtikal = .Item("IDProizvod")
                        mRow!Sifra = .Item("Sifra")
                        mRow!Naziv = .Item("Naziv")
                        ' The Napomena text goes to DodatniTekst only when
                        ' bPredlozakPonuda.PonudaArtikliDodatno is set.
                        If bPredlozakPonuda.PonudaArtikliDodatno = True Then
                            mRow!DodatniTekst = .Item("Napomena")
                        End If
                        mRow!Mjera = .Item("IDMjera")

                        ' An empty or -1 Porez ID falls back to kGlavna.DajOsnovniIDPorez, and the
                        ' rate is then looked up for whichever ID was chosen.
                        If .Item("IDPorez").ToString.Length = 0 OrElse .Item("IDPorez").ToString = "-1" Then
                            mRow!TBP = kGlavna.DajOsnovniIDPorez
                        Else
                            mRow!TBP = .Item("IDPorez")
                        End If
                        mRow!PorezStopa = kGlavna.DajPorezStopa(CInt(mRow!TBP))
                        ' Dodatni1 to Dodatni6 of the source map onto Dodatno1 to Dodatno6.
                        For k As Integer = 1 To 6
                            mRow.Item("Dodatno" & k.ToString) = .Item("Dodatni" & k.ToString)
                        Next
                        mRow!Kolicina = .Item("Kolicina")
                        mRow!CijenaNabava = 0
                        mRow!NabCijena = 0
                        mRow!RabatPosto = 0
                        mRow!Rabat = 0
                        mRow!RabatIznos = 0
                        mRow!PopustPosto = 0
                        mRow!Popust = 0
                        mRow!Cijena = 0
                        mRow!NabavaIznos = 0
                        mRow!Iznos = 0
                        mRow!PorezIznos = 0
                        mRow!IznosMinusPopust = 0
                        mRow!Ukupno = 0
                        mRow!artikal = 3
                        mRow!rbr = mRBr
                        mRBr += 1
                        m_Tablica.Rows.Add(mRow)
                    End While
                    .NextResult()
                    If .Read Then
                        ' Setting the partner through the property also sets the default percents
                        ' for rows added later and reloads the AWB list when IsAWB is on.
                        Partner = CInt(.Item(0))
                    End If
                    .Close()
                    mr = Nothing


                End With


            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                cn.Close()
            End Try
        End Using
        m_TablaArtikli_RowChanged(Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Copies a Fakture or FaktureMalo record into this new document. Sustav is taken from the
    ''' argument, then the partner, Komentar and all lines are read, and the source ID is kept for
    ''' IDFaktura. Conversion here depends only on m_datum_racun and this document's year, not on
    ''' kGlavna.UcitajEuroIzKune. Line values are rebuilt from stored totals as in
    ''' UcitajOtpremnicuLIKE. The Integer result is always 0.
    ''' </summary>
    Public Function UcitajFakturuLIKE(ByVal ID_LIKE As Integer, ByVal _sustav_like As Integer, ByVal m_datum_racun As Date, ByVal m_brojRacun As String) As Integer
        Uredi = 0
        Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Set through the property while Uredi is 0, so a different Sustav renumbers this
                ' document in the other table set before anything is read.
                Sustav = _sustav_like
                _IDFakture = ID_LIKE
                mjenjam = True
                cn.Open()
                Dim konvertEuro As Boolean = m_datum_racun.Year < 2023 And _Datum.Year > 2022
                Dim strSQL As String = String.Empty
                strSQL = "SELECT Partner, Odgoda, Komentar, IDNacPlac, DatumOtpreme FROM Fakture WHERE ID = @ID"
                If _Sustav = 1 Then strSQL = strSQL.Replace("Fakture", "FaktureMalo")

                Dim Cmd As New SQLiteCommand(strSQL, cn)
                Cmd.Parameters.AddWithValue("@ID", ID_LIKE)
                Dim r As SQLiteDataReader = Cmd.ExecuteReader(CommandBehavior.SingleRow)
                If r.Read = True Then
                    With r
                        Partner = .GetInt32(0)
                        If (Not .IsDBNull(2)) Then
                            _Komentar = .GetString(2)
                        End If
                    End With
                End If
                r.Close()
                If konvertEuro Then
                    strSQL = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, round((CijenaNabava/7.5345),2) AS CijenaNabava, round((NabCijena/7.5345),2) AS NabCijena, round((Cijena/7.5345),2) AS Cijena, round((Rabat/7.5345),2) AS Rabat, RabatPosto, round((PorezIznos/7.5345),2) AS PorezIznos, Kolicina, round((Ukupno/7.5345),2) AS Ukupno, rbr, artikal, DodatniTekst, round((Skonto/7.5345),2) AS Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID  WHERE IDFaktura = @ID ORDER BY rbr"
                Else
                    strSQL = "SELECT IDArtikal, IDFaktura, Sifra, Naziv, Mjera, TBP, PorezStopa, CijenaNabava, NabCijena, Cijena, Rabat, RabatPosto, PorezIznos, Kolicina, Ukupno, rbr, artikal, DodatniTekst, Skonto, SkontoPosto, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Dodatno7, Dodatno8, Dodatno9, Dodatno10 FROM FakturaArtikli LEFT OUTER JOIN FakturaArtikliDodatno ON FakturaArtikli.ID = FakturaArtikliDodatno.ID  WHERE IDFaktura = @ID ORDER BY rbr"
                End If

                ' Every occurrence of FakturaArtikli gets Malo appended, including inside the
                ' Dodatno table name and the qualified column names, so the join reads
                ' FakturaArtikliMaloDodatno.
                If _Sustav = 1 Then strSQL = strSQL.Replace("FakturaArtikli", "FakturaArtikliMalo")
                Cmd.CommandText = strSQL
                Dim nRed As Integer = 1
                r = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim mRow As DataRow = Nothing


                While r.Read = True
                    mRow = m_Tablica.NewRow
                    mRow.Item("IDArtikal") = r.Item("IDArtikal")
                    mRow.Item("Sifra") = r.Item("Sifra")
                    mRow.Item("Naziv") = r.Item("Naziv")
                    mRow.Item("Mjera") = r.Item("Mjera")
                    mRow.Item("TBP") = r.Item("TBP")
                    mRow.Item("PorezStopa") = r.Item("PorezStopa")
                    mRow.Item("CijenaNabava") = r.Item("CijenaNabava")
                    mRow.Item("Ukupno") = r.Item("Ukupno")
                    mRow.Item("PorezIznos") = r.Item("PorezIznos")
                    If bOpcijeTvrtka.StriktnoRacunanje = True Then
                        mRow.Item("Kolicina") = Math.Round(CDec(r.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaKolicinaDecimala)
                        mRow.Item("IznosMinusPopust") = Math.Round(CDec(r.Item("Ukupno")) - CDec(r.Item("PorezIznos")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("RabatPosto") = r.Item("RabatPosto")
                        mRow.Item("PopustPosto") = r.Item("SkontoPosto")
                        mRow.Item("Popust") = Math.Round(CDec(r.Item("Skonto")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("DodatniTekst") = r.Item("DodatniTekst")
                        mRow.Item("Iznos") = Math.Round(CDec(mRow.Item("IznosMinusPopust")) + CDec(mRow.Item("Popust")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("Cijena") = Math.Round(If(CDec(r.Item("Kolicina")) = 0D, CDec(r.Item("Cijena")), CDec(mRow.Item("Iznos")) / CDec(r.Item("Kolicina"))), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("Rabat") = Math.Round(CDec(r.Item("Rabat")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("NabCijena") = Math.Round(CDec(mRow.Item("Cijena")) + CDec(mRow.Item("Rabat")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("rbr") = r.Item("rbr")
                        mRow.Item("artikal") = r.Item("artikal")
                        mRow.Item("RabatIznos") = Math.Round(CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                        mRow.Item("NabavaIznos") = Math.Round(CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina")), bOpcijeTvrtka.OtpremnicaCijenaDecimala, bOpcijeTvrtka.ZaokruzivanjeDecimala)
                    Else
                        mRow.Item("Kolicina") = CDec(r.Item("Kolicina"))
                        mRow.Item("IznosMinusPopust") = CDec(r.Item("Ukupno")) - CDec(r.Item("PorezIznos"))
                        mRow.Item("RabatPosto") = r.Item("RabatPosto")
                        mRow.Item("PopustPosto") = r.Item("SkontoPosto")
                        mRow.Item("Popust") = r.Item("Skonto")
                        mRow.Item("Iznos") = CDec(mRow.Item("IznosMinusPopust")) + CDec(mRow.Item("Popust"))
                        mRow.Item("Cijena") = If(CDec(r.Item("Kolicina")) = 0D, CDec(r.Item("Cijena")), CDec(mRow.Item("Iznos")) / CDec(r.Item("Kolicina")))
                        mRow.Item("Rabat") = CDec(r.Item("Rabat"))
                        mRow.Item("NabCijena") = CDec(mRow.Item("Cijena")) + CDec(mRow.Item("Rabat"))
                        mRow.Item("DodatniTekst") = r.Item("DodatniTekst")
                        mRow.Item("artikal") = r.Item("artikal")
                        mRow.Item("RabatIznos") = CDec(mRow.Item("Rabat")) * CDec(mRow.Item("Kolicina"))
                        mRow.Item("NabavaIznos") = CDec(mRow.Item("NabCijena")) * CDec(mRow.Item("Kolicina"))
                    End If

                    For ii As Integer = 1 To 10
                        mRow.Item("Dodatno" & ii.ToString) = r.Item("Dodatno" & ii.ToString)
                    Next

                    mRow.Item("rbr") = nRed
                    nRed += 1
                    m_Tablica.Rows.Add(mRow)
                End While

                r.Close()
                r = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                mjenjam = False

                m_TablaArtikli_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Starts a new empty document with the current date and time and the next number for the
    ''' period. It reserves a key in kGlavna.IntegeriDostavnice after stepping past keys of other
    ''' open documents and numbers already saved, then builds the empty tables. Example: NoviBroj
    ''' gives 7, another open document holds the key for 7, and 8 is already stored, so this
    ''' document takes 9.
    ''' </summary>
    Public Sub New(ByVal numer As Integer, ByVal start As Integer, ByVal mSustav As Integer)
        _Datum = Now
        _StariDatum = _Datum
        _Numeriranje = numer
        _NumerStart = start
        _Sustav = mSustav
        _StariSustav = _Sustav
        NoviBroj()
        _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
        While kGlavna.IntegeriDostavnice.Contains(_MojID) = True
            Broj += 1
            While BrojPostoji()
                Broj += 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
        End While
        kGlavna.IntegeriDostavnice.Add(_MojID)
        InicijalizirajTablice()
    End Sub
    ''' <summary>
    ''' Opens the stored document ID for editing. The tables are built first because
    ''' UcitajOtpremnicu fills them and the Partner setter changes their column defaults. The key
    ''' from the loaded number is added to kGlavna.IntegeriDostavnice without a collision check.
    ''' </summary>
    Public Sub New(ByVal numer As Integer, ByVal start As Integer, ByVal ID As Integer, ByVal mSustav As Integer)
        mjenjam = True
        InicijalizirajTablice()
        _Numeriranje = numer
        _NumerStart = start
        _Sustav = mSustav
        _StariSustav = _Sustav
        _IDOtpremnica = ID
        UcitajOtpremnicu()
        _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
        kGlavna.IntegeriDostavnice.Add(_MojID)
        mjenjam = False
    End Sub
    ''' <summary>
    ''' Starts a new document copied from another. It gets a fresh number and key as in the first
    ''' constructor, then the header data and lines of IDLIKE, taken from a stored document or, with
    ''' ponuda True, from Ponude. nesto is not read by this constructor.
    ''' </summary>
    Public Sub New(ByVal numer As Integer, ByVal start As Integer, ByVal IDLIKE As Integer, ByVal nesto As Byte, ByVal mSustav As Integer, Optional ByVal ponuda As Boolean = False)
        mjenjam = True
        InicijalizirajTablice()
        _Sustav = mSustav
        _StariSustav = _Sustav
        _Numeriranje = numer
        _NumerStart = start
        _Datum = Now
        _StariDatum = _Datum
        NoviBroj()
        _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
        While kGlavna.IntegeriDostavnice.Contains(_MojID) = True
            Broj += 1
            While BrojPostoji()
                Broj += 1
            End While
            _MojID = m_Broj.ToString & _Datum.Year.ToString & _Sustav.ToString
        End While
        kGlavna.IntegeriDostavnice.Add(_MojID)
        If ponuda = False Then
            UcitajOtpremnicuLIKE(IDLIKE)
        Else
            UcitajOtpremnicuIzPonude(IDLIKE)
        End If
        mjenjam = False
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler _
     Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged synchronously with the given property name, which bound controls use
    ''' to refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
