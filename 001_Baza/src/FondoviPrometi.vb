' Keeps the movements (FondoviPrometi rows) of one selected fund and the items assigned to it in
' in-memory DataTables, reads and changes them in a SQLite database, and publishes filter, sort
' and statistic values through change notifications. Setting SelektiraniFond drives the flow:
' PopuniSelektirani reloads both tables and appends a carry-forward row, provjeriPropertyFond sets
' the edit flags, and Tabla_RowChanged recomputes the deposit and payout figures. FilterString
' builds the view filter and also stores two narrower filters that Tabla_RowChanged reuses, so it
' must run before the statistics match the current date and type settings. The _Popunjavam flag is
' shared by the bulk load and the insert path to hold off statistics until that work ends. Option
' Compare Text makes every string comparison here case-insensitive, including the sort-column
' check.
Option Compare Text
Imports System.Data.SQLite
Imports System.ComponentModel

Public Class FondoviPrometi
    Implements IDisposable, INotifyPropertyChanged
    ''' <summary>
    ''' Raised by every filter-property setter; the setters do not rebuild the filter strings, which
    ''' change only when FilterString is called again.
    ''' </summary>
    Public Event FilterPromijenjen()
    ''' <summary>
    ''' FilterString reads this value: 0 or below admits document types 0 and 1, anything other than
    ''' 0 admits type 2, and the exact value decides which free-entry codes are added.
    ''' </summary>
    Private _VrstaDokument As Integer = -1  ' -1 = svi, 0= uplate, 1= isplate
    Property VrstaDokument As Integer
        Get
            Return _VrstaDokument
        End Get
        Set(value As Integer)
            _VrstaDokument = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    Private _DatumOd As Date
    ''' <summary>
    ''' Besides bounding the view filter, this is the cut-off for the carry-forward row, but that
    ''' row is rebuilt only by PopuniSelektirani, so setting DatumOd alone leaves its amount as it
    ''' was.
    ''' </summary>
    Property DatumOd As Date
        Get
            Return _DatumOd
        End Get
        Set(value As Date)
            _DatumOd = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    Private _DatumDo As Date
    Property DatumDo As Date
        Get
            Return _DatumDo
        End Get
        Set(value As Date)
            _DatumDo = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    Private _TablicaVrstaDokument As DataTable
    ''' <summary>
    ''' Holds the three choices -1, 0 and 1 built in InicijalizirajTablice, the same values
    ''' VrstaDokument accepts.
    ''' </summary>
    Property TablicaVrstaDokument As DataTable
        Get
            Return _TablicaVrstaDokument
        End Get
        Set(value As DataTable)
            _TablicaVrstaDokument = value
            NotifyPropertyChanged("TablicaVrstaDokument")
        End Set
    End Property
    Private _FilterVrstaDokumentUlazni As Boolean = True
    ''' <summary>
    ''' FilterString checks this flag for type 2 rows only, and only when VrstaDokument is not 0.
    ''' </summary>
    Property FilterVrstaDokumentUlazni As Boolean
        Get
            Return _FilterVrstaDokumentUlazni
        End Get
        Set(value As Boolean)
            _FilterVrstaDokumentUlazni = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    Private _FilterVrstaDokumentIzlazni As Boolean = True
    ''' <summary>
    ''' FilterString checks this flag for types 0 and 1, and only when VrstaDokument is -1 or 0.
    ''' </summary>
    Property FilterVrstaDokumentIzlazni As Boolean
        Get
            Return _FilterVrstaDokumentIzlazni
        End Get
        Set(value As Boolean)
            _FilterVrstaDokumentIzlazni = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    Private _FilterVrstaDokumentSlobodniUnos As Boolean = True
    ''' <summary>
    ''' When on, FilterString adds the free-entry codes -1 and/or -2 to all three filter strings.
    ''' </summary>
    Property FilterVrstaDokumentSlobodniUnos As Boolean
        Get
            Return _FilterVrstaDokumentSlobodniUnos
        End Get
        Set(value As Boolean)
            _FilterVrstaDokumentSlobodniUnos = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property

    ''' <summary>
    ''' Starts False, with MojaKolona at Datum, so the first SortString("Datum") call flips it to
    ''' True and sorts ascending.
    ''' </summary>
    Private sortAsc As Boolean
    Private MojaKolona As String = "Datum"
    ''' <summary>
    ''' Builds a DataView sort string that always puts Donos DESC first, so the carry-forward row
    ''' (Donos = 1) stays on top. Asking for the same column again toggles the direction, and a new
    ''' column starts ascending. Example: right after construction, SortString("Datum") returns
    ''' "Donos DESC, Datum", a second call returns "Donos DESC, Datum DESC", and SortString("Iznos")
    ''' then returns "Donos DESC, Iznos".
    ''' </summary>
    Public Function SortString(kolona As String) As String  'ASC ili DESC
        ' Under Option Compare Text this comparison ignores case, so "datum" counts as the same
        ' column as "Datum" and toggles the direction.
        If MojaKolona <> kolona Then
            sortAsc = True
        Else
            sortAsc = Not sortAsc
        End If
        MojaKolona = kolona

        Dim Ret As String = "Donos DESC"
        If kolona IsNot Nothing AndAlso kolona.Length > 0 Then
            Ret &= ", " & kolona
        End If
        If Not sortAsc Then Ret &= " DESC"
        Return Ret
    End Function
    ''' <summary>
    ''' The three strings persist between calls; Tabla_RowChanged reads the deposit and payout ones,
    ''' so the statistics always follow the last FilterString call.
    ''' </summary>
    Private m_FilterString As String
    Private m_FilterStringUplata As String
    Private m_FilterStringIsplata As String
    ''' <summary>
    ''' Returns the filter for the movement view and, as a side effect, stores the deposit-only and
    ''' payout-only filters. Example with VrstaDokument -1 and all three flags on: the view part
    ''' ends in (VrstaDokument = 0 OR VrstaDokument = 1 OR VrstaDokument = 2 OR VrstaDokument = -2
    ''' OR VrstaDokument = -1), the deposit filter lists 0, 1 and -1, and the payout filter lists 2
    ''' and -2. With VrstaDokument 1, the view part lists only 2 and -2.
    ''' </summary>
    Public Function FilterString() As String

        ' Both bounds are widened to whole days, from midnight of DatumOd to 23:59:59 of DatumDo,
        ' so rows stored with any time on either date still match.
        Dim Datum1 As New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
        Dim Datum2 As New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)
        m_FilterString = "Datum >= " & Vratidatum(Datum1, False, True) & " AND Datum <= " & Vratidatum(Datum2, True, True)

        ' Both narrower filters start from the same date range. The three flags below record, for
        ' each string, whether its opening parenthesis has been written, so later terms join with
        ' OR instead of opening a second group.
        m_FilterStringIsplata = m_FilterString
        m_FilterStringUplata = m_FilterString

        Dim MaloVelikoPREDZAPOCETO As Boolean = False
        Dim MaloVelikoPREDZAPOCETO_uplata As Boolean = False
        Dim UlfakturePREDZAPOCETO_isplata As Boolean = False
        ' Types 0 and 1 go into the view and deposit filters; at this point the deposit string is
        ' still a copy of the view string, so it is simply overwritten.
        If FilterVrstaDokumentIzlazni And _VrstaDokument <= 0 Then
            m_FilterString &= " AND (VrstaDokument = 0 OR VrstaDokument = 1"
            m_FilterStringUplata = m_FilterString
            MaloVelikoPREDZAPOCETO = True
            MaloVelikoPREDZAPOCETO_uplata = True
        End If
        ' Type 2 goes into the view and payout filters; if types 0 and 1 already opened the view
        ' group, it joins it with OR.
        If FilterVrstaDokumentUlazni And _VrstaDokument <> 0 Then
            If MaloVelikoPREDZAPOCETO Then
                m_FilterString &= " OR "
            Else
                m_FilterString &= " AND ("
                MaloVelikoPREDZAPOCETO = True
            End If
            m_FilterString &= " VrstaDokument = 2"
            m_FilterStringIsplata &= " AND (VrstaDokument = 2"
            UlfakturePREDZAPOCETO_isplata = True
        End If
        If FilterVrstaDokumentSlobodniUnos Then       ' uraduju se u svakom filtru
            ' Each of the three strings opens its group here if no earlier type did, otherwise it
            ' continues with OR.
            If MaloVelikoPREDZAPOCETO Then
                m_FilterString &= " OR "
            Else
                m_FilterString &= " AND ("
                MaloVelikoPREDZAPOCETO = True
            End If
            If MaloVelikoPREDZAPOCETO_uplata Then
                m_FilterStringUplata &= " OR "
            Else
                m_FilterStringUplata &= " AND ("
                MaloVelikoPREDZAPOCETO_uplata = True
            End If
            If UlfakturePREDZAPOCETO_isplata Then
                m_FilterStringIsplata &= " OR "
            Else
                m_FilterStringIsplata &= " AND ("
                UlfakturePREDZAPOCETO_isplata = True
            End If


            ' The free-entry codes depend on the kind. -1 adds -1 (deposit) to the deposit filter
            ' and -2 (payout) to the withdrawal filter. 0 adds only -1, and 1 adds only -2.
            Select Case _VrstaDokument
                Case -1 'svi slobodni unosi - uplate i isplate
                    m_FilterString &= " VrstaDokument = -2 OR VrstaDokument = -1"
                    m_FilterStringUplata &= " VrstaDokument = -1"
                    m_FilterStringIsplata &= " VrstaDokument = -2"
                Case 0  ' uplate
                    m_FilterString &= " VrstaDokument = -1"
                    m_FilterStringUplata &= " VrstaDokument = -1"
                Case 1  'isplate
                    m_FilterString &= " VrstaDokument = -2"
                    m_FilterStringIsplata &= " VrstaDokument = -2"
            End Select


        End If
        ' If no type was admitted, AND 1 = 0 makes the date range match nothing, so only the
        ' carry-forward row passes the returned filter.
        If MaloVelikoPREDZAPOCETO Then m_FilterString &= ")" Else m_FilterString &= " AND 1 = 0"
        ' The carry-forward row has no Datum, so the date range alone already leaves it out of
        ' both narrower filters.
        m_FilterStringUplata &= " AND Donos=0)"
        m_FilterStringIsplata &= " AND Donos=0)"

        ' Donos=1 is ORed in ahead of everything else, so the carry-forward row, which has no date
        ' or type, always shows in the view.
        Return "(Donos=1) OR " & m_FilterString
    End Function

    ''' <summary>
    ''' True while PopuniSelektirani or DodajUplatuIsplatu add rows, so the RowChanged handler skips
    ''' its eight Compute calls per row; each of those methods calls the handler once itself when it
    ''' finishes.
    ''' </summary>
    Private _Popunjavam As Boolean
    ''' <summary>
    ''' Recomputes the eight movement statistics over _TablicaPrometi with the stored filters.
    ''' Sender and e are ignored, so the code can also call it with Nothing. When no row matches,
    ''' Compute yields DBNull, the conversion to Decimal throws and the Catch sets the value to 0; a
    ''' filter that Compute cannot parse ends the same way.
    ''' </summary>
    Public Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If _Popunjavam = False Then

            Try
                ' The PrometiUplate values are taken over the m_FilterStringUplata rows (types 0,
                ' 1 and -1). The PrometiIsplate values are taken over the m_FilterStringIsplata
                ' rows (types 2 and -2).
                PrometiUplateSUM = _TablicaPrometi.Compute("SUM(Iznos)", m_FilterStringUplata)
            Catch ex As Exception
                PrometiUplateSUM = 0
            End Try
            Try
                PrometiUplateAVG = _TablicaPrometi.Compute("AVG(Iznos)", m_FilterStringUplata)
            Catch ex As Exception
                PrometiUplateAVG = 0
            End Try
            Try
                PrometiUplateMIN = _TablicaPrometi.Compute("MIN(Iznos)", m_FilterStringUplata)
            Catch ex As Exception
                PrometiUplateMIN = 0
            End Try
            Try
                PrometiUplateMAX = _TablicaPrometi.Compute("MAX(Iznos)", m_FilterStringUplata)
            Catch ex As Exception
                PrometiUplateMAX = 0
            End Try
            Try
                ' Payouts are stored negative, so Abs turns them into positive figures. MIN and
                ' MAX are taken before Abs, so PrometiIsplateMIN ends up holding the largest
                ' payout. Example: payouts -50 and -200 give MIN -200 → 200 and MAX -50 → 50.
                PrometiIsplateSUM = Math.Abs(CDec(_TablicaPrometi.Compute("SUM(Iznos)", m_FilterStringIsplata)))
            Catch ex As Exception
                PrometiIsplateSUM = 0
            End Try
            Try
                PrometiIsplateAVG = Math.Abs(CDec(_TablicaPrometi.Compute("AVG(Iznos)", m_FilterStringIsplata)))
            Catch ex As Exception
                PrometiIsplateAVG = 0
            End Try
            Try
                PrometiIsplateMIN = Math.Abs(CDec(_TablicaPrometi.Compute("MIN(Iznos)", m_FilterStringIsplata)))
            Catch ex As Exception
                PrometiIsplateMIN = 0
            End Try
            Try
                PrometiIsplateMAX = Math.Abs(CDec(_TablicaPrometi.Compute("MAX(Iznos)", m_FilterStringIsplata)))
            Catch ex As Exception
                PrometiIsplateMAX = 0
            End Try
        End If
    End Sub
    Private _TablicaFondArtikli As DataTable
    Public Property TablicaFondArtikli As DataTable
        Get
            Return _TablicaFondArtikli
        End Get
        Set(value As DataTable)
            _TablicaFondArtikli = value
            NotifyPropertyChanged("TablicaFondArtikli")
        End Set
    End Property
    ''' <summary>
    ''' Recomputes twelve totals over every row of kGlavna.TablicaFondovi, because the empty filter
    ''' selects all rows: deposits from Uplata, payouts from Isplata as absolute values, and
    ''' balances from Ukupno. A failed Compute or conversion, such as DBNull on an empty table, sets
    ''' only that one value to 0.
    ''' </summary>
    Public Sub TablaFondovi_RowChanged(sender As Object, e As DataRowChangeEventArgs)

        Try
            FondoviUplateSUM = kGlavna.TablicaFondovi.Compute("SUM(Uplata)", "")
        Catch ex As Exception
            FondoviUplateSUM = 0
        End Try
        Try
            FondoviUplateAVG = kGlavna.TablicaFondovi.Compute("AVG(Uplata)", "")
        Catch ex As Exception
            FondoviUplateAVG = 0
        End Try
        Try
            FondoviUplateMIN = kGlavna.TablicaFondovi.Compute("MIN(Uplata)", "")
        Catch ex As Exception
            FondoviUplateMIN = 0
        End Try
        Try
            FondoviUplateMAX = kGlavna.TablicaFondovi.Compute("MAX(Uplata)", "")
        Catch ex As Exception
            FondoviUplateMAX = 0
        End Try

        Try
            FondoviIsplateSUM = Math.Abs(CDec(kGlavna.TablicaFondovi.Compute("SUM(Isplata)", "")))
        Catch ex As Exception
            FondoviIsplateSUM = 0
        End Try
        Try
            FondoviIsplateAVG = Math.Abs(CDec(kGlavna.TablicaFondovi.Compute("AVG(Isplata)", "")))
        Catch ex As Exception
            FondoviIsplateAVG = 0
        End Try
        Try
            FondoviIsplateMIN = Math.Abs(CDec(kGlavna.TablicaFondovi.Compute("MIN(Isplata)", "")))
        Catch ex As Exception
            FondoviIsplateMIN = 0
        End Try
        Try
            FondoviIsplateMAX = Math.Abs(CDec(kGlavna.TablicaFondovi.Compute("MAX(Isplata)", "")))
        Catch ex As Exception
            FondoviIsplateMAX = 0
        End Try

        Try
            FondoviStanjeSUM = kGlavna.TablicaFondovi.Compute("SUM(Ukupno)", "")
        Catch ex As Exception
            FondoviStanjeSUM = 0
        End Try
        Try
            FondoviStanjeAVG = kGlavna.TablicaFondovi.Compute("AVG(Ukupno)", "")
        Catch ex As Exception
            FondoviStanjeAVG = 0
        End Try
        Try
            FondoviStanjeMIN = kGlavna.TablicaFondovi.Compute("MIN(Ukupno)", "")
        Catch ex As Exception
            FondoviStanjeMIN = 0
        End Try
        Try
            FondoviStanjeMAX = kGlavna.TablicaFondovi.Compute("MAX(Ukupno)", "")
        Catch ex As Exception
            FondoviStanjeMAX = 0
        End Try
    End Sub
    ''' <summary>
    ''' Backing fields for the fund-table statistics. Each public property raises PropertyChanged
    ''' with its own name on every set, even when the value does not change.
    ''' </summary>
    Private _FondoviUplateSUM, _FondoviUplateMAX, _FondoviUplateMIN, _FondoviUplateAVG As Decimal
    Private _FondoviIsplateSUM, _FondoviIsplateMAX, _FondoviIsplateMIN, _FondoviIsplateAVG As Decimal
    Private _FondoviStanjeSUM, _FondoviStanjeMAX, _FondoviStanjeMIN, _FondoviStanjeAVG As Decimal
    Public Property FondoviUplateSUM As Decimal
        Get
            Return _FondoviUplateSUM
        End Get
        Set(value As Decimal)
            _FondoviUplateSUM = value
            NotifyPropertyChanged("FondoviUplateSUM")
        End Set
    End Property
    Public Property FondoviUplateMAX As Decimal
        Get
            Return _FondoviUplateMAX
        End Get
        Set(value As Decimal)
            _FondoviUplateMAX = value
            NotifyPropertyChanged("FondoviUplateMAX")
        End Set
    End Property
    Public Property FondoviUplateMIN As Decimal
        Get
            Return _FondoviUplateMIN
        End Get
        Set(value As Decimal)
            _FondoviUplateMIN = value
            NotifyPropertyChanged("FondoviUplateMIN")
        End Set
    End Property
    Public Property FondoviUplateAVG As Decimal
        Get
            Return _FondoviUplateAVG
        End Get
        Set(value As Decimal)
            _FondoviUplateAVG = value
            NotifyPropertyChanged("FondoviUplateAVG")
        End Set
    End Property

    Public Property FondoviIsplateSUM As Decimal
        Get
            Return _FondoviIsplateSUM
        End Get
        Set(value As Decimal)
            _FondoviIsplateSUM = value
            NotifyPropertyChanged("FondoviIsplateSUM")
        End Set
    End Property
    Public Property FondoviIsplateMAX As Decimal
        Get
            Return _FondoviIsplateMAX
        End Get
        Set(value As Decimal)
            _FondoviIsplateMAX = value
            NotifyPropertyChanged("FondoviIsplateMAX")
        End Set
    End Property
    Public Property FondoviIsplateMIN As Decimal
        Get
            Return _FondoviIsplateMIN
        End Get
        Set(value As Decimal)
            _FondoviIsplateMIN = value
            NotifyPropertyChanged("FondoviIsplateMIN")
        End Set
    End Property
    Public Property FondoviIsplateAVG As Decimal
        Get
            Return _FondoviIsplateAVG
        End Get
        Set(value As Decimal)
            _FondoviIsplateAVG = value
            NotifyPropertyChanged("FondoviIsplateAVG")
        End Set
    End Property

    Public Property FondoviStanjeSUM As Decimal
        Get
            Return _FondoviStanjeSUM
        End Get
        Set(value As Decimal)
            _FondoviStanjeSUM = value
            NotifyPropertyChanged("FondoviStanjeSUM")
        End Set
    End Property
    Public Property FondoviStanjeMAX As Decimal
        Get
            Return _FondoviStanjeMAX
        End Get
        Set(value As Decimal)
            _FondoviStanjeMAX = value
            NotifyPropertyChanged("FondoviStanjeMAX")
        End Set
    End Property
    Public Property FondoviStanjeMIN As Decimal
        Get
            Return _FondoviStanjeMIN
        End Get
        Set(value As Decimal)
            _FondoviStanjeMIN = value
            NotifyPropertyChanged("FondoviStanjeMIN")
        End Set
    End Property
    Public Property FondoviStanjeAVG As Decimal
        Get
            Return _FondoviStanjeAVG
        End Get
        Set(value As Decimal)
            _FondoviStanjeAVG = value
            NotifyPropertyChanged("FondoviStanjeAVG")
        End Set
    End Property
    ''' <summary>
    ''' Backing fields for the movement statistics that Tabla_RowChanged fills.
    ''' </summary>
    Private _PrometiUplateSUM, _PrometiUplateMAX, _PrometiUplateMIN, _PrometiUplateAVG As Decimal
    Private _PrometiIsplateSUM, _PrometiIsplateMAX, _PrometiIsplateMIN, _PrometiIsplateAVG As Decimal
    Public Property PrometiUplateSUM As Decimal
        Get
            Return _PrometiUplateSUM
        End Get
        Set(value As Decimal)
            _PrometiUplateSUM = value
            NotifyPropertyChanged("PrometiUplateSUM")
        End Set
    End Property
    Public Property PrometiUplateMAX As Decimal
        Get
            Return _PrometiUplateMAX
        End Get
        Set(value As Decimal)
            _PrometiUplateMAX = value
            NotifyPropertyChanged("PrometiUplateMAX")
        End Set
    End Property
    Public Property PrometiUplateMIN As Decimal
        Get
            Return _PrometiUplateMIN
        End Get
        Set(value As Decimal)
            _PrometiUplateMIN = value
            NotifyPropertyChanged("PrometiUplateMIN")
        End Set
    End Property
    Public Property PrometiUplateAVG As Decimal
        Get
            Return _PrometiUplateAVG
        End Get
        Set(value As Decimal)
            _PrometiUplateAVG = value
            NotifyPropertyChanged("PrometiUplateAVG")
        End Set
    End Property

    Public Property PrometiIsplateSUM As Decimal
        Get
            Return _PrometiIsplateSUM
        End Get
        Set(value As Decimal)
            _PrometiIsplateSUM = value
            NotifyPropertyChanged("PrometiIsplateSUM")
        End Set
    End Property
    Public Property PrometiIsplateMAX As Decimal
        Get
            Return _PrometiIsplateMAX
        End Get
        Set(value As Decimal)
            _PrometiIsplateMAX = value
            NotifyPropertyChanged("PrometiIsplateMAX")
        End Set
    End Property
    Public Property PrometiIsplateMIN As Decimal
        Get
            Return _PrometiIsplateMIN
        End Get
        Set(value As Decimal)
            _PrometiIsplateMIN = value
            NotifyPropertyChanged("PrometiIsplateMIN")
        End Set
    End Property
    Public Property PrometiIsplateAVG As Decimal
        Get
            Return _PrometiIsplateAVG
        End Get
        Set(value As Decimal)
            _PrometiIsplateAVG = value
            NotifyPropertyChanged("PrometiIsplateAVG")
        End Set
    End Property
    Private _SelektiraniFond As Integer = -1
    ''' <summary>
    ''' Setting a fund ID is the main entry point: it reloads movements and items, then recalculates
    ''' the edit flags. The starting value -1 means no fund, and provjeriPropertyFond then clears
    ''' both flags.
    ''' </summary>
    Public Property SelektiraniFond As Integer
        Get
            Return _SelektiraniFond
        End Get
        Set(value As Integer)
            _SelektiraniFond = value
            NotifyPropertyChanged("SelektiraniFond")
            ' Relies on the tables from InicijalizirajTablice, because the reload clears and
            ' refills them in place.
            PopuniSelektirani()
            provjeriPropertyFond()
        End Set
    End Property
    ''' <summary>
    ''' Returns the IDFond stored for one movement. It returns 0 when the row is missing, the value
    ''' is empty or the query fails, because a VB Integer function that reaches its end without
    ''' Return gives 0; errors are shown in a message box.
    ''' </summary>
    Public Function PrometDajIzvorniFond(_id_promet As Integer) As Integer
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim dbKomanda As New SQLiteCommand("SELECT IDFond FROM FondoviPrometi WHERE ID = " & _id_promet.ToString, cn)
                Dim o As Object = dbKomanda.ExecuteScalar()
                If o IsNot Nothing AndAlso o.ToString.Length > 0 Then Return CInt(o)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Sets the two flags from the selected fund's row in kGlavna.TablicaFondovi. Uvjetan "1"
    ''' enables the fund, and manipulation is allowed only when that fund also has no parent. Every
    ''' other case clears both flags, including no selection, a missing row or a duplicate ID.
    ''' </summary>
    Private Function provjeriPropertyFond() As Byte
        If _SelektiraniFond > -1 Then
            Dim dbRedak As DataRow() = kGlavna.TablicaFondovi.Select("ID = " & _SelektiraniFond)
            If dbRedak.Length = 1 Then
                If dbRedak(0)("Uvjetan").ToString = "1" Then    ' uvjetan
                    FondEnabled = True
                    ' DBNull.ToString is empty, so a null IDFondParent marks a top-level fund.
                    If dbRedak(0)("IDFondParent").ToString.Length = 0 Then  'glavni fond
                        FondManipulacija = True
                    Else    ' pod fond
                        FondManipulacija = False
                    End If
                Else
                    FondEnabled = False : FondManipulacija = False
                End If
            Else
                FondManipulacija = False : FondEnabled = False
            End If
        Else
            FondManipulacija = False : FondEnabled = False
        End If
    End Function
    Private _FondManipulacija As Boolean
    Public Property FondManipulacija As Boolean
        Get
            Return _FondManipulacija
        End Get
        Set(value As Boolean)
            _FondManipulacija = value
            NotifyPropertyChanged("FondManipulacija")
        End Set
    End Property
    Private _FondEnabled As Boolean
    Public Property FondEnabled As Boolean
        Get
            Return _FondEnabled
        End Get
        Set(value As Boolean)
            _FondEnabled = value
            NotifyPropertyChanged("FondEnabled")
        End Set
    End Property
    Private _TablicaPrometi As DataTable
    Public Property TablicaPrometi As DataTable
        Get
            Return _TablicaPrometi
        End Get
        Set(value As DataTable)
            _TablicaPrometi = value
            NotifyPropertyChanged("TablicaPrometi")
        End Set
    End Property
    ''' <summary>
    ''' Moves the given movements to another fund in the database and drops them from the local
    ''' table, which holds only the selected fund's movements. Example: IDs {3, 8} build the list
    ''' (3, 8) and the statement UPDATE ... WHERE ID IN(3, 8). Returns True when at least one
    ''' database row changed. An empty array returns False without opening a connection, and any
    ''' exception becomes False.
    ''' </summary>
    Public Function PrebaciPrometiFond(idijevi() As Integer, _id_fond As Integer) As Boolean
        Dim Uspjeh As Boolean = False
        Dim MultiIDString As String = "("
        If idijevi.Length > 0 Then
            Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim PrviPut As Boolean = False
                    For i = 0 To idijevi.Length - 1
                        ' PrviPut makes the first ID skip the comma. The colon binds PrviPut =
                        ' True to the Else branch, so it is set on the first pass only.
                        If PrviPut Then MultiIDString &= ", " & idijevi(i).ToString Else MultiIDString &= idijevi(i).ToString : PrviPut = True
                    Next
                    If MultiIDString.Length > 0 Then MultiIDString &= ")"
                    cn.Open()
                    Dim dbKomanda As New SQLiteCommand("UPDATE FondoviPrometi SET IDFond = " & _id_fond.ToString & " WHERE ID IN" & MultiIDString, cn)
                    If dbKomanda.ExecuteNonQuery() > 0 Then
                        Uspjeh = True
                        ' The same list text works in DataTable.Select, which supports IN, so
                        ' exactly the updated IDs leave the local table.
                        Dim dbRedak As DataRow() = _TablicaPrometi.Select("ID IN" & MultiIDString)
                        For j As Integer = dbRedak.Length - 1 To 0 Step -1
                            _TablicaPrometi.Rows.Remove(dbRedak(j))
                        Next
                    End If
                Catch ex As Exception
                    Uspjeh = False
                End Try
            End Using
        End If
        Return Uspjeh

    End Function
    ''' <summary>
    ''' Deletes the listed movements in one statement and removes them locally, building the ID list
    ''' the same way as PrebaciPrometiFond. Unlike ObrisiUplatuIsplatu, it matches ID only, so rows
    ''' that name these movements in IDPrometParent stay in the database.
    ''' </summary>
    Public Function BrisiPromete(idijevi() As Integer) As Boolean
        Dim Uspjeh As Boolean = False
        Dim MultiIDString As String = "("
        If idijevi.Length > 0 Then
            Using cn As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try
                    Dim PrviPut As Boolean = False
                    For i = 0 To idijevi.Length - 1
                        If PrviPut Then MultiIDString &= ", " & idijevi(i).ToString Else MultiIDString &= idijevi(i).ToString : PrviPut = True
                    Next
                    If MultiIDString.Length > 0 Then MultiIDString &= ")"
                    cn.Open()
                    Dim dbKomanda As New SQLiteCommand("DELETE FROM FondoviPrometi WHERE ID IN" & MultiIDString, cn)
                    If dbKomanda.ExecuteNonQuery() > 0 Then
                        Uspjeh = True
                        Dim dbRedak As DataRow() = _TablicaPrometi.Select("ID IN" & MultiIDString)
                        For j As Integer = dbRedak.Length - 1 To 0 Step -1
                            _TablicaPrometi.Rows.Remove(dbRedak(j))
                        Next
                    End If
                Catch ex As Exception
                    Uspjeh = False
                End Try
            End Using
        End If
        Return Uspjeh

    End Function
    ''' <summary>
    ''' Reloads the selected fund's movements and assigned items into the two tables, then appends
    ''' the carry-forward row and recomputes the statistics once. BeginLoadData and _Popunjavam hold
    ''' off index upkeep and per-row statistics during the bulk fill. The Finally block ends both
    ''' and still runs when the load fails; the empty Catch otherwise hides that failure.
    ''' </summary>
    Private Function PopuniSelektirani() As Byte
        Dim Rekord As DataRow = Nothing
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim dbReader As SQLiteDataReader = Nothing
            Try
                _Popunjavam = True
                _TablicaPrometi.BeginLoadData()
                _TablicaPrometi.Rows.Clear()
                _TablicaFondArtikli.Rows.Clear()
                cn.Open()
                ' For document types 0, 1 and 2, correlated subqueries fetch the number, date,
                ' extra number and partner name from Fakture, FaktureMalo or UFakture; other types
                ' get NULL. Donos is a constant 0, so loaded rows never count as carry-forward.
                ' The column order must match InicijalizirajTablice, because rows are copied by
                ' position.
                Dim dbKomanda As New SQLiteCommand("SELECT  ID, Datum, VrstaDokument, IDDokument, " &
                                                   "CASE  WHEN VrstaDokument = 0 THEN (SELECT Broj FROM Fakture WHERE ID = IDDokument) " &
                                                   "WHEN VrstaDokument = 1 THEN (SELECT Broj FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Broj FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentBroj, " &
                                                   "CASE  WHEN VrstaDokument = 0 THEN (SELECT Datum FROM Fakture WHERE ID = IDDokument) " &
                                                   "WHEN VrstaDokument = 1 THEN (SELECT Datum FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Datum FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentDatum, " &
                                                   "CASE  WHEN VrstaDokument = 0 THEN (SELECT BrojDodatno FROM Fakture WHERE ID = IDDokument) " &  ' 1.4.0.4
                                                   "WHEN VrstaDokument = 1 THEN (SELECT BrojDodatno FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT DobavljacBroj FROM UFakture WHERE ID = IDDokument) " &   ' 1.4.0.4
                                                   "ELSE NULL END AS DokumentDodatno, " &
                                                   "Iznos, Komentar, 0 AS Donos , IDPrometParent, " &
                                                   "CASE  WHEN VrstaDokument = 0 THEN (SELECT Naziv FROM Fakture INNER JOIN Partneri ON Fakture.Partner = Partneri.ID WHERE Fakture.ID = IDDokument) " &
                                                   "WHEN VrstaDokument = 1 THEN (SELECT Naziv FROM FaktureMalo INNER JOIN Partneri ON FaktureMalo.Partner = Partneri.ID WHERE FaktureMalo.ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Naziv FROM UFakture INNER JOIN Partneri ON UFakture.Partner = Partneri.ID WHERE UFakture.ID = IDDokument) ELSE NULL END AS DokumentPartner " &
                                                   "FROM FondoviPrometi " &
                                                   "WHERE IDFond = @ID", cn)
                dbKomanda.Parameters.AddWithValue("@ID", _SelektiraniFond)
                dbReader = dbKomanda.ExecuteReader
                Dim MojString As String
                Do While dbReader.Read
                    Rekord = _TablicaPrometi.NewRow
                    ' Stopping at FieldCount - 2 copies the first eleven columns, ID through
                    ' IDPrometParent, into the matching table columns. DokumentPartner, the last
                    ' column, has no table column and is read from the reader directly below.
                    For i = 0 To dbReader.FieldCount - 2
                        Rekord.Item(i) = dbReader(i)
                    Next
                    MojString = String.Empty
                    Select Case CInt(Rekord("VrstaDokument"))
                        Case -1 '  slobodni unos - uplata
                            Rekord("Opis") = "Slobodan unos - uplata"
                            ' Veza gets the link marker only for free entries that were created as
                            ' a share or transfer of another movement.
                            If Rekord("IDPrometParent").ToString.Length > 0 Then Rekord("Veza") = ">>>"
                        Case -2   ' slobodni unos - isplata
                            Rekord("Opis") = "Slobodan unos - isplata"
                            If Rekord("IDPrometParent").ToString.Length > 0 Then Rekord("Veza") = ">>>"

                        Case 0, 1   ' racun veleprodaja, maloprodaja 
                            ' All three document values must be present; otherwise Opis and Veza
                            ' stay empty for this row.
                            If Rekord("IDDokument").ToString.Length > 0 AndAlso Rekord("DokumentBroj").ToString.Length > 0 AndAlso Rekord("DokumentDatum").ToString.Length > 0 Then
                                MojString = DajBrojRacuna(0, CInt(Rekord("DokumentBroj")), CDate(Rekord("DokumentDatum")), dbReader("DokumentDodatno").ToString)
                                MojString = "Račun br." & MojString
                                If CInt(Rekord("VrstaDokument")) = 0 Then MojString &= " (veleprodaja)" Else MojString &= " (maloprodaja)"
                                Rekord("Opis") = MojString
                                Rekord("Veza") = ">>>"
                            End If

                        Case 2  ' isplate
                            If Rekord("IDDokument").ToString.Length > 0 AndAlso Rekord("DokumentBroj").ToString.Length > 0 AndAlso Rekord("DokumentDatum").ToString.Length > 0 Then
                                ' Format with 00# pads the number to three digits, so 7 gives 007
                                ' and 1234 stays 1234; the year after the slash comes from
                                ' DokumentDatum.
                                MojString = "Ulaz. račun br." & Format(Rekord("DokumentBroj"), "00#") & "/" & Format(Rekord("DokumentDatum"), "yyyy")

                                If dbReader("DokumentPartner").ToString.Length > 0 Then MojString &= ", " & dbReader("DokumentPartner").ToString

                            End If
                            ' Unlike types 0 and 1, a type 2 row always gets Opis and the link
                            ' marker, with Opis left empty when the document data is missing.
                            Rekord("Opis") = MojString
                            Rekord("Veza") = ">>>"

                    End Select
                    _TablicaPrometi.Rows.Add(Rekord)
                Loop
                dbReader.Close() : dbReader = Nothing
                ' The command and its @ID parameter are reused. The UNION tags each source with
                ' Vrsta 0, 1 or 2 and a label, matching the Vrsta and VrstaString columns. The
                ' query has five columns, so copying covers table columns 0 to 4 and the
                ' auto-increment Rbr fills itself.
                dbKomanda.CommandText = "SELECT ID, Sifra, Naziv, 0, 'Roba' FROM Artikli WHERE IDFond = @ID UNION SELECT ID, Sifra, Naziv, 1, 'Usluga' FROM Usluge WHERE IDFond = @ID UNION SELECT ID, Sifra, Naziv, 2, 'Normativ' FROM NormativPravi WHERE IDFond = @ID  "
                dbReader = dbKomanda.ExecuteReader
                Do While dbReader.Read
                    Rekord = _TablicaFondArtikli.NewRow
                    For i = 0 To dbReader.FieldCount - 1
                        Rekord(i) = dbReader(i)
                    Next
                    _TablicaFondArtikli.Rows.Add(Rekord)
                Loop
                dbReader.Close() : dbReader = Nothing

            Catch Ex As Exception


            Finally
                If dbReader IsNot Nothing Then dbReader.Close()
                ' _Popunjavam is cleared here, so adding the carry-forward row below already
                ' reaches Tabla_RowChanged, and the explicit call at the end covers a load with no
                ' carry-forward row.
                _Popunjavam = False
                Dim iznos As Decimal
                Try
                    ' The carry-forward amount is the sum of all loaded movements dated before
                    ' midnight of DatumOd. Example: earlier rows of 100 and -30 give a row with
                    ' Iznos 70. With no earlier rows, Compute returns DBNull, the conversion
                    ' throws, the empty Catch leaves iznos at 0 and no row is added.
                    iznos = _TablicaPrometi.Compute("SUM(Iznos)", "Datum < " & Vratidatum(New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0), True, True))
                Catch ex As Exception

                End Try
                If iznos <> 0 Then
                    Rekord = _TablicaPrometi.NewRow
                    ' The earlier rows stay in the table: the date range from FilterString hides
                    ' them, while Donos = 1 lets this summary row through.
                    Rekord("Donos") = 1
                    Rekord("Iznos") = iznos
                    Rekord("Opis") = "Donos iz prethodnog razdoblja"
                    _TablicaPrometi.Rows.Add(Rekord)
                End If
                _TablicaPrometi.EndLoadData()
                Call Tabla_RowChanged(Nothing, Nothing)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Creates the three tables once, from the constructor. The column order of Prometi and
    ''' FondArtikli is part of the contract with PopuniSelektirani, which fills rows by index. Opis
    ''' and Veza are display columns built in code and are never loaded from the database.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaPrometi = New DataTable("Prometi")
        With _TablicaPrometi.Columns
            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("VrstaDokument", GetType(Integer))
            .Add("IDDokument", GetType(Integer))
            .Add("DokumentBroj", GetType(Integer))
            .Add("DokumentDatum", GetType(DateTime))
            .Add("DokumentDodatno", GetType(String))
            .Add("Iznos", GetType(Decimal))
            .Add("Komentar", GetType(String))
            .Add("Donos", GetType(Integer))
            .Add("IDPrometParent", GetType(Integer))
            .Add("Opis", GetType(String))
            .Add("Veza", GetType(String))
        End With
        _TablicaFondArtikli = New DataTable("FondArtikli")
        With _TablicaFondArtikli.Columns
            .Add("ID", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Vrsta", GetType(Integer))
            .Add("VrstaString", GetType(String))
            .Add("Rbr", GetType(Integer))
            ' Rbr gives each item row a key unique within this table. BrisiArtikal looks rows up
            ' by Rbr rather than ID, because the three source tables can hold the same ID value.
            .Item("Rbr").AutoIncrement = True
            .Item("Rbr").AllowDBNull = False
        End With

        ' Only the movements table is wired to Tabla_RowChanged, so every added, changed or
        ' removed movement row recomputes its statistics unless _Popunjavam is set.
        AddHandler _TablicaPrometi.RowChanged, AddressOf Tabla_RowChanged

        _TablicaVrstaDokument = New DataTable("VrstaPrometa")
        With _TablicaVrstaDokument.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' IDs -1, 0 and 1 are the values FilterString expects in VrstaDokument.
        _TablicaVrstaDokument.Rows.Add(-1, "Svi prometi")
        _TablicaVrstaDokument.Rows.Add(0, "Uplate")
        _TablicaVrstaDokument.Rows.Add(1, "Isplate")
    End Function

    ''' <summary>
    ''' Detaches one item from the selected fund by pointing its IDFond at the fund whose Uvjetan is
    ''' -2; Vrsta chooses the Artikli, Usluge or NormativPravi table. The local row is then removed.
    ''' Returns True also when no row has that Rbr, because the lookup miss goes straight to Return
    ''' True; database errors return False.
    ''' </summary>
    Public Function BrisiArtikal(_Rbr As Integer) As Boolean
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim dbRedak As DataRow() = _TablicaFondArtikli.Select("Rbr = " & _Rbr.ToString)
                If dbRedak.Length = 1 Then
                    cn.Open()
                    Dim dbKomanda As New SQLiteCommand(String.Empty, cn)
                    Select Case CInt(dbRedak(0)("Vrsta"))
                        Case 0
                            dbKomanda.CommandText = "UPDATE Artikli SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE ID = " & dbRedak(0)("ID").ToString
                        Case 1
                            dbKomanda.CommandText = "UPDATE Usluge SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE ID = " & dbRedak(0)("ID").ToString
                        Case 2
                            dbKomanda.CommandText = "UPDATE NormativPravi SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE ID = " & dbRedak(0)("ID").ToString
                    End Select
                    dbKomanda.ExecuteNonQuery()
                    _TablicaFondArtikli.Rows.Remove(dbRedak(0))
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Does the same detachment for several Rbr values inside one transaction. The code commits
    ''' when every UPDATE ran and rolls back after the first exception, which is also shown in a
    ''' message box. The local rows are not removed here.
    ''' </summary>
    Public Function BrisiArtikal(indexi() As Integer) As Boolean
        Dim Uspjeh As Boolean = False
        If indexi.Length > 0 Then
            Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Dim tr As SQLiteTransaction = Nothing
                Dim dbRedak As DataRow()
                Try
                    cn.Open()
                    tr = cn.BeginTransaction
                    Dim dbKomanda As New SQLiteCommand(String.Empty, cn)
                    ' The parameter is added once and only its value changes per row, while
                    ' CommandText switches with Vrsta.
                    dbKomanda.Parameters.Add("@ID", DbType.Int32)
                    For i = 0 To indexi.Length - 1
                        dbRedak = _TablicaFondArtikli.Select("Rbr = " & indexi(i).ToString)
                        If dbRedak.Length = 1 Then
                            Select Case CInt(dbRedak(0)("Vrsta"))
                                Case 0
                                    dbKomanda.CommandText = "UPDATE Artikli SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE ID= @ID"
                                Case 1
                                    dbKomanda.CommandText = "UPDATE Usluge SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE ID= @ID"
                                Case 2
                                    dbKomanda.CommandText = "UPDATE NormativPravi SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE ID= @ID"
                            End Select
                        End If
                        dbKomanda.Parameters("@ID").Value = dbRedak(0)("ID")
                        dbKomanda.ExecuteNonQuery()
                    Next
                    Uspjeh = True
                Catch ex As Exception
                    MsgBox(ex.Message)
                    Uspjeh = False
                Finally
                    If tr IsNot Nothing Then
                        If Uspjeh = True Then
                            tr.Commit()
                        Else
                            tr.Rollback()
                        End If
                    End If
                End Try
            End Using
        End If
        Return Uspjeh

    End Function

    Public Function DodajArtikle(_NovaTablica As DataTable) As Boolean
        Dim Uspjeh As Boolean = False
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim tr As SQLiteTransaction = Nothing
            Try
                _TablicaFondArtikli = _NovaTablica.Copy
                cn.Open()
                tr = cn.BeginTransaction
                ' Three statements share one command text and run in sequence on ExecuteNonQuery,
                ' all using the same @ID value.
                Dim dbKomanda As New SQLiteCommand("UPDATE Artikli SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE IDFond = @ID;UPDATE Usluge SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE IDFond = @ID;UPDATE NormativPravi SET IDFond = (SELECT ID FROM Fondovi WHERE Uvjetan = -2) WHERE IDFond = @ID", cn)
                dbKomanda.Parameters.AddWithValue("@ID", _SelektiraniFond)
                ' The transaction is set on this one command object, which is then reused for the
                ' three assignment updates below; @ID keeps _SelektiraniFond throughout.
                dbKomanda.Transaction = tr
                dbKomanda.ExecuteNonQuery()
                Dim dbRedak As DataRow()
                dbRedak = _TablicaFondArtikli.Select("Vrsta  =" & 0)
                If dbRedak.Length > 0 Then
                    dbKomanda.CommandText = "UPDATE Artikli SET IDFond = @ID WHERE ID IN ("
                    For i = 0 To dbRedak.Length - 1
                        dbRedak(i)("VrstaString") = "Roba"
                        If i > 0 Then dbKomanda.CommandText &= ", "
                        dbKomanda.CommandText &= dbRedak(i)("ID").ToString
                    Next
                    dbKomanda.CommandText &= ")"
                    dbKomanda.ExecuteNonQuery()
                End If
                dbRedak = _TablicaFondArtikli.Select("Vrsta  =" & 1)
                If dbRedak.Length > 0 Then
                    dbKomanda.CommandText = "UPDATE Usluge SET IDFond = @ID WHERE ID IN ("
                    For i = 0 To dbRedak.Length - 1
                        dbRedak(i)("VrstaString") = "Usluga"
                        If i > 0 Then dbKomanda.CommandText &= ", "
                        dbKomanda.CommandText &= dbRedak(i)("ID").ToString
                    Next
                    dbKomanda.CommandText &= ")"
                    dbKomanda.ExecuteNonQuery()
                End If
                dbRedak = _TablicaFondArtikli.Select("Vrsta  =" & 2)
                If dbRedak.Length > 0 Then
                    dbKomanda.CommandText = "UPDATE NormativPravi SET IDFond = @ID WHERE ID IN ("
                    For i = 0 To dbRedak.Length - 1
                        dbRedak(i)("VrstaString") = "Normativ"
                        If i > 0 Then dbKomanda.CommandText &= ", "
                        dbKomanda.CommandText &= dbRedak(i)("ID").ToString
                    Next
                    dbKomanda.CommandText &= ")"
                    dbKomanda.ExecuteNonQuery()
                End If
                Uspjeh = True
            Catch ex As Exception
                Uspjeh = False
            Finally
                If tr IsNot Nothing Then
                    If Uspjeh = True Then
                        tr.Commit()
                    Else
                        tr.Rollback()
                    End If
                End If
            End Try
        End Using
        Return Uspjeh
    End Function
    ''' <summary>
    ''' Records a free-entry deposit (type -1, positive amount) or payout (type -2, negative amount)
    ''' for the selected fund, whatever sign m_Iznos has. A deposit can also be split among child
    ''' funds, and a payout from a child fund is copied up the parent chain. Only the new main row
    ''' is added locally. The handler runs once in Finally, followed by kGlavna.RefreshFond. Returns
    ''' True once the main row is stored, even if a share or transfer row fails afterwards.
    ''' </summary>
    Public Function DodajUplatuIsplatu(m_Datum As DateTime, m_Iznos As Decimal, m_Opis As String, _Uplata As Boolean, _RaspodijeliUPodFondove As Boolean) As Boolean
        Dim Uspjeh As Boolean = False
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Holds off statistics while the local row is added, because Finally recomputes
                ' them once.
                _Popunjavam = True
                cn.Open()
                ' last_insert_rowid in the same command text returns the new ID through
                ' ExecuteScalar. The helpers reuse this command and change only some of its
                ' parameters, so Datum, VrstaDokument, IDDokument and, for transfers, Iznos carry
                ' over from this insert.
                Dim dbKomanda As New SQLiteCommand("INSERT INTO FondoviPrometi(IDFond, IDDokument, VrstaDokument, Datum, Iznos, Komentar, IDPrometParent) VALUES (@IDFond, @IDDokument, @VrstaDokument, @Datum, @Iznos, @Komentar, @IDPrometParent);SELECT last_insert_rowid()", cn)
                With dbKomanda.Parameters
                    .AddWithValue("@IDFond", _SelektiraniFond)
                    .AddWithValue("@IDDokument", -1)    ' slobodni unos
                    If _Uplata = True Then 'uplata
                        .AddWithValue("@VrstaDokument", -1)
                    Else    'ZA ISPLATU
                        .AddWithValue("@VrstaDokument", -2)
                    End If
                    .AddWithValue("@Datum", m_Datum)
                    If _Uplata = True Then 'uplata
                        .AddWithValue("@Iznos", Math.Abs(m_Iznos))
                    Else    'ZA ISPLATU
                        .AddWithValue("@Iznos", -Math.Abs(m_Iznos))
                    End If
                    .AddWithValue("@Komentar", m_Opis)
                    ' A top-level entry has no parent; the share and transfer rows inserted later
                    ' set IDPrometParent to this entry's ID.
                    .AddWithValue("@IDPrometParent", DBNull.Value)
                End With

                Dim Odgovor As Object = dbKomanda.ExecuteScalar       '   nije  napravljen rollback
                Dim id_prometa = -1
                If Odgovor IsNot Nothing AndAlso Not Odgovor.Equals(DBNull.Value) Then
                    id_prometa = CInt(Odgovor)
                Else : Throw New Exception("Unos prometa nije uspio !!!" & vbCrLf & "Baza je vratila -1")
                End If
                If id_prometa > -1 Then

                    Dim dbRedak As DataRow = _TablicaPrometi.NewRow
                    Uspjeh = True
                    dbRedak("ID") = id_prometa
                    dbRedak("Datum") = m_Datum
                    If _Uplata = True Then 'uplata
                        dbRedak("VrstaDokument") = -1
                    Else    'ZA isplatu
                        dbRedak("VrstaDokument") = -2
                    End If
                    dbRedak("IDDokument") = -1
                    If _Uplata = True Then 'uplata
                        dbRedak("Iznos") = Math.Abs(m_Iznos)
                    Else
                        dbRedak("Iznos") = -Math.Abs(m_Iznos)
                    End If
                    dbRedak("Komentar") = m_Opis
                    dbRedak("Donos") = 0
                    If _Uplata = True Then 'uplata
                        dbRedak("Opis") = "Slobodan unos - uplata"
                    Else
                        dbRedak("Opis") = "Slobodan unos - isplata"
                    End If
                    ' Only this row goes into the local table; share and transfer rows belong to
                    ' other funds and are stored in the database only.
                    _TablicaPrometi.Rows.Add(dbRedak)
                    ' OVDJE SE EVENTUALNO DIJELI PO PODFONDOVIMA AKO JE TO ZAHTIJEVANO
                    If _Uplata And _RaspodijeliUPodFondove Then
                        ' Children of the selected fund are taken in RbrFondParent order. The
                        ' order matters, because later children receive only what earlier ones
                        ' left under the cap in DodajPODUplatuIsplatu.
                        Dim dbRetci As DataRow() = kGlavna.TablicaFondovi.Select("IDFondParent  =" & _SelektiraniFond.ToString, "RbrFondParent")
                        If dbRetci.Length > 0 Then
                            Dim Uplaceno As Decimal = 0
                            For i As Integer = 0 To dbRetci.Length - 1
                                ' Uplaceno accumulates what earlier children received, so the
                                ' running total never exceeds the deposit amount.
                                Uplaceno += DodajPODUplatuIsplatu(dbKomanda, dbRetci(i), Math.Abs(m_Iznos), Uplaceno, id_prometa, m_Datum)
                            Next
                        End If
                    End If
                    If Not _Uplata Then
                        Dim dbRedak2() As DataRow = kGlavna.TablicaFondovi.Select("ID  =" & _SelektiraniFond.ToString)
                        ' Only a fund that has a parent passes the payout up; pom_str starts as
                        ' this fund's own name for the transfer comment.
                        If dbRedak2.Length = 1 AndAlso dbRedak2(0)("IDFondParent").ToString.Length > 0 Then
                            Dim pom_str = dbRedak2(0)("Naziv").ToString
                            dbRedak2 = kGlavna.TablicaFondovi.Select("ID  =" & dbRedak2(0)("IDFondParent").ToString)
                            If dbRedak2.Length > 0 Then
                                DodajNADUplatuIsplatu(dbKomanda, dbRedak2(0), id_prometa, pom_str)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                _Popunjavam = False
                Call Tabla_RowChanged(Nothing, Nothing)
                kGlavna.RefreshFond(_SelektiraniFond, True)

            End Try
        End Using
        Return Uspjeh
    End Function
    ''' <summary>
    ''' Inserts a copy of a child-fund payout into the given parent fund and then into each further
    ''' ancestor. It reuses the insert command, so amount, date and type stay those of the original
    ''' payout. Every copy gets IDPrometParent set to the original movement, so ObrisiUplatuIsplatu
    ''' removes the whole chain. Example: a payout from B under A under R inserts into A with B in
    ''' the comment, then into R with the path A &gt; B. An error is swallowed and ends the climb.
    ''' </summary>
    Private Function DodajNADUplatuIsplatu(dbKomanda As SQLiteCommand, redak As DataRow, _ID_Promet_Parent As Integer, str_fond_parent_ime As String) As Byte
        Try
            With dbKomanda.Parameters
                .Item("@IDFond").Value = redak("ID")
                .Item("@Komentar").Value = "Prenos uplate iz pod fonda """ & str_fond_parent_ime & """"
                .Item("@IDPrometParent").Value = _ID_Promet_Parent
            End With

            Dim Odgovor As Object = dbKomanda.ExecuteScalar         '   nije napravljen rollback
            Dim id_prometa As Integer = -1
            If Odgovor IsNot Nothing AndAlso Not Odgovor.Equals(DBNull.Value) Then
                id_prometa = CInt(Odgovor)
            Else : Throw New Exception("Unos prometa nije uspio !!!" & vbCrLf & "Baza je vratila -1")
            End If
            If id_prometa > -1 Then
                If redak("IDFondParent").ToString.Length > 0 Then
                    Dim dbRedak As DataRow() = kGlavna.TablicaFondovi.Select("ID  =" & redak("IDFondParent").ToString)
                    If dbRedak.Length = 1 Then
                        ' The path grows by putting the current fund's name in front, so the top
                        ' ancestor's comment shows the full route down to the paying fund.
                        str_fond_parent_ime = redak("Naziv").ToString & " > " & str_fond_parent_ime
                        DodajNADUplatuIsplatu(dbKomanda, dbRedak(0), _ID_Promet_Parent, str_fond_parent_ime)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    Private Function DodajPODUplatuIsplatu(dbKomanda As SQLiteCommand, redak As DataRow, _Iznos As Decimal, Uplaceno As Decimal, _ID_Promet_Parent As Integer, inDatum As Date) As Decimal
        'PODFOND UVIJEK IMA UPLACENO >=0, JER SE MAX IZNOS ODREĐUJE SA PROCENTUALNOM ŠTIKLOM GLAVNOG FONDA !!!!
        '   VRACA DJECU IZNOS KOJI JE STIGAO AKO JE OGRANIČEN ROODITELJSKOM RASPODJELOM
        Try
            ' Posto is the child's percentage from its fund row; a missing or non-numeric value
            ' throws here and the empty Catch returns without inserting anything.
            Dim Posto As Decimal = redak("Posto")
            ' The share is Posto percent of _Iznos, capped below at what is left after Uplaceno.
            ' Math.Round on Decimal rounds halves to even by default: 10.05 at 50 percent is 5.025
            ' and is stored as 5.02. Example of the cap: 1000 split among children at 60 and 50
            ' percent gives 600, then 500 capped to 400.
            DodajPODUplatuIsplatu = Math.Round(_Iznos / 100 * Posto, 2)
            If (_Iznos - Uplaceno) < DodajPODUplatuIsplatu Then DodajPODUplatuIsplatu = _Iznos - Uplaceno

            With dbKomanda.Parameters
                .Item("@IDFond").Value = redak("ID")
                .Item("@Iznos").Value = DodajPODUplatuIsplatu
                ' The comment names the base the percentage was taken from; for nested children
                ' that base is the parent's share, not the original deposit.
                .Item("@Komentar").Value = FormatNumber(Posto, 2) & "%  od iznosa uplate (" & FormatirajIznosValuta(_Iznos, 2, inDatum) & ")"
                ' Every nested share keeps the top-level deposit's ID as parent, so deleting that
                ' deposit through ObrisiUplatuIsplatu removes all levels at once.
                .Item("@IDPrometParent").Value = _ID_Promet_Parent
            End With

            Dim Odgovor As Object = dbKomanda.ExecuteScalar     '   nije napravljen rollback
            Dim id_prometa As Integer = -1

            If Odgovor IsNot Nothing AndAlso Not Odgovor.Equals(DBNull.Value) Then

                id_prometa = CInt(Odgovor)
            Else : Throw New Exception("Unos prometa nije uspio !!!" & vbCrLf & "Baza je vratila -1")
            End If

            If id_prometa > -1 Then

                Dim dbRedak As DataRow() = kGlavna.TablicaFondovi.Select("IDFondParent  =" & redak("ID").ToString)
                If dbRedak.Length > 0 Then
                    Dim Uplaceno_ovdje As Decimal = 0.00
                    For i As Integer = 0 To dbRedak.Length - 1
                        ' The child's own share becomes the base amount for its children, with a
                        ' fresh running total for that level.
                        Uplaceno_ovdje += DodajPODUplatuIsplatu(dbKomanda, dbRedak(i), DodajPODUplatuIsplatu, Uplaceno_ovdje, _ID_Promet_Parent, inDatum)
                    Next
                End If
            End If
        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' Deletes a movement and every row whose IDPrometParent points to it, meaning the shares and
    ''' transfer copies made by DodajUplatuIsplatu, in one statement. Only the given row leaves the
    ''' local table, because the others belong to other funds. Returns True when something was
    ''' deleted. It returns False, the default, when nothing matched or the call failed, and a
    ''' failure is also shown in a message box.
    ''' </summary>
    Public Function ObrisiUplatuIsplatu(redak As DataRow) As Boolean
        Using cn As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                cn.Open()
                Dim dbKomanda As New SQLiteCommand("DELETE FROM FondoviPrometi WHERE ID = " & redak("ID").ToString & " OR IDPrometParent = " & redak("ID").ToString, cn)
                If dbKomanda.ExecuteNonQuery > 0 Then
                    _TablicaPrometi.Rows.Remove(redak)
                    ObrisiUplatuIsplatu = True
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                cn.Close()
            End Try
        End Using
    End Function


    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Private disposedValue As Boolean
    ''' <summary>
    ''' Disposes the movement and type tables and clears kFondoviPrometi, the shared reference the
    ''' constructor set. disposedValue makes every later call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _TablicaPrometi.Dispose()
                _TablicaVrstaDokument.Dispose()
            End If
            _TablicaPrometi = Nothing
            _TablicaVrstaDokument = Nothing
            kFondoviPrometi = Nothing
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Registers the instance in kFondoviPrometi, sets the default range from the start of the
    ''' current year to the end of today, and builds the tables. The fields are assigned directly,
    ''' so no FilterPromijenjen is raised during construction. The 00:00:01 start time does not
    ''' narrow anything, because FilterString and the carry-forward calculation both reset the start
    ''' to midnight.
    ''' </summary>
    Public Sub New()
        kFondoviPrometi = Me
        ' podesimo filter datum
        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)    ' početak tekuće godine
        _DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)    ' tekući datum
        ' instanciramo tablice
        InicijalizirajTablice()
    End Sub
End Class
