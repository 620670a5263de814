' Builds an in-memory ledger of fund movements from the SQLite wholesale, retail and purchase
' invoice tables, lets a bound view filter and summarise it, and writes it back to FondoviPrometi.
' The constructor creates the movement, intervention and lookup tables. PopuniPromete then clears
' them, seeds the movement IDs, runs the loaders chosen by the Izracun options and ends with one
' Tabla_RowChanged pass that recomputes the deposit, payout and balance figures. Those figures use
' filters that only FilterString builds, so it must run first. IntervencijaSrediRedak later edits
' single intervention rows, and SpremiFondove replaces the stored movements in one transaction.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports BazaPodataka
Imports Tipovi.DataType
Imports Jezici.Jezik

''' <summary>
''' Implements INotifyPropertyChanged so every figure and option can be data-bound, and IDisposable
''' so its DataTables can be released.
''' </summary>
Public Class RekapitulacijaFond
    Implements INotifyPropertyChanged

    Implements IDisposable


    ''' <summary>
    ''' True only while PopuniPromete is filling the tables. Tabla_RowChanged does nothing while it
    ''' is set, so no added row triggers the nine Compute calls. The Finally block clears it before
    ''' running one recompute.
    ''' </summary>
    Private _Popunjavam As Boolean
    ''' <summary>
    ''' Set True by every calculation-option setter below, so a view can tell that the loaded
    ''' movements no longer match the options. PopuniPromete clears the backing field directly,
    ''' which raises no change notification.
    ''' </summary>
    Public Property OpcijaPromijenjena As Boolean
        Get
            Return _OpcijaPromijenjena
        End Get
        Set(value As Boolean)
            _OpcijaPromijenjena = value

            NotifyPropertyChanged("OpcijaPromijenjena")
        End Set
    End Property
    ''' <summary>
    ''' Raised to True by PopuniIntervancije whenever the intervention table ends up with rows.
    ''' Nothing in this class sets it back to False.
    ''' </summary>
    Public Property IntervencijaPotrebna As Boolean
        Get
            Return _IntervencijaPotrebna
        End Get
        Set(value As Boolean)
            _IntervencijaPotrebna = value
            NotifyPropertyChanged("IntervencijaPotrebna")
        End Set
    End Property
    Public Property IzracunProdaja As Boolean
        Get
            Return _IzracunProdaja
        End Get
        Set(value As Boolean)
            _IzracunProdaja = value
            NotifyPropertyChanged("IzracunProdaja")
            ' NotIzracunProdaja's getter derives from _IzracunProdaja, so this assignment only
            ' raises its change notification. The setter of NotIzracunProdaja stores nothing.
            NotIzracunProdaja = True
            OpcijaPromijenjena = True
        End Set
    End Property
    ''' <summary>
    ''' Always the negation of IzracunProdaja; it has no backing field of its own.
    ''' </summary>
    Public Property NotIzracunProdaja As Boolean
        Get
            Return Not _IzracunProdaja
        End Get
        Set(value As Boolean)
            NotifyPropertyChanged("NotIzracunProdaja")
        End Set
    End Property
    ''' <summary>
    ''' PopuniPromete reads this only when IzracunProdaja is False. In that case the sales movements
    ''' saved in FondoviPrometi are reloaded instead of being recomputed from invoices.
    ''' </summary>
    Public Property IzracunProdajaOstavi As Boolean
        Get
            Return _IzracunProdajaOstavi
        End Get
        Set(value As Boolean)
            _IzracunProdajaOstavi = value
            NotifyPropertyChanged("IzracunProdajaOstavi")
            OpcijaPromijenjena = True
        End Set
    End Property
    ''' <summary>
    ''' When True, PopuniPromete reloads the saved manual entries (negative VrstaDokument) from
    ''' FondoviPrometi. When False, they are absent from the rebuilt table.
    ''' </summary>
    Public Property IzracunSlobodniUnosOstavi As Boolean
        Get
            Return _IzracunSlobodniUnosOstavi
        End Get
        Set(value As Boolean)
            _IzracunSlobodniUnosOstavi = value
            NotifyPropertyChanged("IzracunSlobodniUnosOstavi")
            OpcijaPromijenjena = True
        End Set
    End Property
    ''' <summary>
    ''' Gates both PopuniNabava and PopuniIntervancije. When it is False, neither purchase movements
    ''' nor intervention rows are loaded.
    ''' </summary>
    Public Property IzracunNabava As Boolean
        Get
            Return _IzracunNabava
        End Get
        Set(value As Boolean)
            _IzracunNabava = value
            NotifyPropertyChanged("IzracunNabava")
            OpcijaPromijenjena = True
        End Set
    End Property
    ''' <summary>
    ''' Chooses where PopuniNabava books purchase tax. 0 sends each tax amount to the fund whose
    ''' IDPorez matches the tax, 1 to the article fund of the lines it came from, and 2 to the fund
    ''' with Uvjetan = -3. Any other value makes PopuniNabava write no tax rows.
    ''' </summary>
    Public Property IzracunNabavaFondPorez As Integer
        Get
            Return _IzracunNabavaFondPorez
        End Get
        Set(value As Integer)
            _IzracunNabavaFondPorez = value
            NotifyPropertyChanged("IzracunNabavaFondPorez")
            OpcijaPromijenjena = True
        End Set
    End Property
    ''' <summary>
    ''' When True, PopuniNabava sums the purchase value of a whole invoice into one row on the fund
    ''' with Uvjetan = -3. When False, it writes one row per run of consecutive lines that share an
    ''' article fund, booked to that fund.
    ''' </summary>
    Public Property IzracunaNabavaRobaNabava As Boolean
        Get
            Return _IzracunaNabavaRobaNabava
        End Get
        Set(value As Boolean)
            _IzracunaNabavaRobaNabava = value
            NotifyPropertyChanged("IzracunaNabavaRobaNabava")
            OpcijaPromijenjena = True
        End Set
    End Property

    Public Event IntervencijaFilterPromijenjen()
    ''' <summary>
    ''' Returns a row filter for the intervention table. -1 or anything lower gives an empty string,
    ''' so nothing is filtered. 0 keeps rows whose nonzero tax has no fund or whose purchase value
    ''' has no fund. Any positive value keeps rows whose nonzero tax has a fund and whose purchase
    ''' value has none. A row with IDPorezFond 7, PorezIznos 5 and IDFond null matches both 0 and 1.
    ''' </summary>
    Public Function IntervencijaFilter() As String
        IntervencijaFilter = String.Empty
        If _IntervencijePrikaz > -1 Then
            If _IntervencijePrikaz = 0 Then
                IntervencijaFilter = "(IDPorezFond IS NULL AND PorezIznos <>0) OR IDFond IS NULL"
            Else
                IntervencijaFilter = "(IDPorezFond IS NOT NULL AND PorezIznos <>0) AND IDFond IS NULL"
            End If
        End If
    End Function

    Public Property TablicaIntervencije As DataTable
        Get
            Return _TablicaIntervencije
        End Get
        Set(value As DataTable)
            _TablicaIntervencije = value
            NotifyPropertyChanged("TablicaIntervencije")


        End Set
    End Property
    ''' <summary>
    ''' Takes the IDs of _IntervencijePrikazTablica (-1, 0, 1). Besides PropertyChanged it raises
    ''' IntervencijaFilterPromijenjen, so a listener can reapply IntervencijaFilter.
    ''' </summary>
    Public Property IntervencijePrikaz As Integer
        Get
            Return _IntervencijePrikaz
        End Get
        Set(value As Integer)
            _IntervencijePrikaz = value

            NotifyPropertyChanged("IntervencijePrikaz")
            RaiseEvent IntervencijaFilterPromijenjen()


        End Set
    End Property
    ''' <summary>
    ''' Source for the intervention view selector, filled once in InicijalizirajTablice. Assigned
    ''' values are ignored.
    ''' </summary>
    Public Property IntervencijePrikazTablica As DataTable
        Get
            Return _IntervencijePrikazTablica
        End Get
        Set(value As DataTable)


        End Set
    End Property
    Public Property IntervencijePrikazFondString As String
        Get
            Return _IntervencijePrikazFondString
        End Get
        Set(value As String)
            _IntervencijePrikazFondString = value
            NotifyPropertyChanged("IntervencijePrikazFondString")
        End Set
    End Property

    ''' <summary>
    ''' Assigning a table here does not attach Tabla_RowChanged to it; that handler is attached only
    ''' to the table created in InicijalizirajTablice. The loaders, IntervencijaSrediRedak and
    ''' SpremiFondove all work on whatever table this holds.
    ''' </summary>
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
    ''' Fund whose movements FilterString selects and whose total Tabla_RowChanged puts in
    ''' StanjeFonda. It starts at -1, which FilterString writes literally as IDFond = -1.
    ''' </summary>
    Public Property SelektiraniFond As Integer
        Get
            Return _SelektiraniFond
        End Get
        Set(value As Integer)
            _SelektiraniFond = value
            NotifyPropertyChanged("SelektiraniFond")

            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' Written by Tabla_RowChanged as the sum of every loaded movement of the selected fund. It
    ''' ignores the date range and document-type choices that the other figures respect.
    ''' </summary>
    Public Property StanjeFonda As Decimal
        Get
            Return _StanjeFonda
        End Get
        Set(value As Decimal)
            _StanjeFonda = value
            NotifyPropertyChanged("StanjeFonda")
        End Set
    End Property
    ''' <summary>
    ''' Takes the IDs of _TablicaVrstaDokument: -1 all movements, 0 deposits, 1 payouts. Its setter
    ''' raises FilterPromijenjen but, unlike the date setters, no PropertyChanged.
    ''' </summary>
    Public Property VrstaDokument As Integer
        Get
            Return _VrstaDokument
        End Get
        Set(value As Integer)
            _VrstaDokument = value

            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' FilterString uses only the date part, starting from 00:00:00. The one-second start time the
    ''' constructor gives it therefore has no effect on filtering.
    ''' </summary>
    Public Property DatumOd As Date
        Get
            Return _DatumOd
        End Get
        Set(value As Date)
            _DatumOd = value

            NotifyPropertyChanged("DatumOd")
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' Likewise only its date part counts; FilterString extends it to 23:59:59 of that day.
    ''' </summary>
    Public Property DatumDo As Date
        Get
            Return _DatumDo
        End Get
        Set(value As Date)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' Only stored and announced here; nothing in this class computes it.
    ''' </summary>
    Public Property FondoviStanje As Decimal
        Get
            Return _FondoviStanje
        End Get
        Set(value As Decimal)
            _FondoviStanje = value
            NotifyPropertyChanged("FondoviStanje")
        End Set
    End Property

    ''' <summary>
    ''' Raised by the setters of fund, document type, date range and the three document-type
    ''' switches, so listeners know to call FilterString again.
    ''' </summary>
    Public Event FilterPromijenjen()

    ''' <summary>
    ''' Last list filter built by FilterString. The function rebuilds it from scratch on each call.
    ''' </summary>
    Dim m_FilterString As String
    ''' <summary>
    ''' Builds three filters in one pass from the same fund and date clause. The returned one is for
    ''' the visible list, _FilterUplata for deposit figures and _FilterIsplata for payout figures.
    ''' Sales invoices (0, 1) belong to deposits and purchase invoices (2) to payouts. Manual
    ''' entries -1 go to deposits and -2 to payouts. Each filter opens its parenthesised type list
    ''' once, tracked by its own flag, and later groups join it with OR.
    ''' </summary>
    Public Function FilterString() As String
        FilterString = String.Empty

        ' Truncating to midnight and extending to 23:59:59 makes both ends whole days. A DatumDo
        ' of 15 March 10:30 still includes a movement at 15 March 18:00.
        Dim m_DatumOd As Date = New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
        Dim m_DatumDo As Date = New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)

        ' Vratidatum turns the bounds into filter literals; the fund ID is inserted as a plain
        ' number.
        m_FilterString = "IDFond = " & _SelektiraniFond.ToString & " AND Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)

        _FilterUplata = m_FilterString
        _FilterIsplata = m_FilterString

        ' Each flag records whether its filter already has its opening " AND (": m_Zagrada_I for
        ' the list, m_Zagrada_I2 for payouts, m_Zagrada_U for deposits. The flag decides between
        ' opening a parenthesis and joining with " OR ".
        Dim m_Zagrada_I As Boolean
        Dim m_Zagrada_I2 As Boolean
        Dim m_Zagrada_U As Boolean
        ' VrstaDokument -1 (all) or 0 (deposits) lets sales invoices in. With 1 (payouts) they are
        ' left out even when the switch is on.
        If _FilterVrstaDokumentIzlazni And _VrstaDokument <= 0 Then
            m_FilterString = m_FilterString & " AND (VrstaDokument = 0 OR VrstaDokument = 1"
            ' _FilterUplata is copied here, so document types 0 and 1 count on the deposit side.
            ' _FilterIsplata keeps only fund and date at this point.
            _FilterUplata = m_FilterString
            m_Zagrada_I = True
            m_Zagrada_U = True
        End If
        ' Purchase invoices (type 2) are shown only for "all" or "payouts", and they count on the
        ' payout side.
        If _FilterVrstaDokumentUlazni And _VrstaDokument <> 0 Then
            ' The list may already hold the sales clause, so purchases join it with OR. The payout
            ' filter never has a parenthesis yet at this point, so it opens one.
            If m_Zagrada_I Then
                m_FilterString = m_FilterString & " OR "
            Else
                m_FilterString = m_FilterString & " AND ("
                m_Zagrada_I = True
            End If
            m_FilterString = m_FilterString & " VrstaDokument = 2"
            _FilterIsplata = _FilterIsplata & " AND (VrstaDokument = 2"
            m_Zagrada_I2 = True

        End If
        ' Manual entries are included for every document-type choice; the Select below decides
        ' which of the two kinds each filter receives.
        If _FilterVrstaDokumentSlobodniUnos Then
            If m_Zagrada_I Then
                m_FilterString = m_FilterString & " OR "
            Else
                m_FilterString = m_FilterString & " AND ("
                m_Zagrada_I = True
            End If

            ' The three filters open or extend their parentheses independently, because each may
            ' or may not have received an earlier group.
            If m_Zagrada_I2 Then
                _FilterIsplata = _FilterIsplata & " OR "
            Else
                _FilterIsplata = _FilterIsplata & " AND ("
                m_Zagrada_I2 = True
            End If

            If m_Zagrada_U Then
                _FilterUplata = _FilterUplata & " OR "
            Else
                _FilterUplata = _FilterUplata & " AND ("
                m_Zagrada_U = True
            End If

            ' Manual deposits (-1) go to the deposit filter and manual payouts (-2) to the payout
            ' filter. With _VrstaDokument 0 the shown list gets only -1, and with 1 only -2.
            Select Case _VrstaDokument
                Case -1
                    m_FilterString = m_FilterString & " VrstaDokument = -2 OR VrstaDokument = -1"
                    _FilterIsplata = _FilterIsplata & " VrstaDokument = -2"
                    _FilterUplata = _FilterUplata & " VrstaDokument = -1"
                Case 0
                    m_FilterString = m_FilterString & " VrstaDokument = -1"
                    _FilterUplata = _FilterUplata & " VrstaDokument = -1"
                Case 1
                    m_FilterString = m_FilterString & " VrstaDokument = -2"
                    _FilterIsplata = _FilterIsplata & " VrstaDokument = -2"
            End Select
        End If
        ' With no group included, " AND 1 = 0" replaces the type list and the list shows no rows.
        ' For example, all three switches off yields the fund and date clause followed by AND 1 =
        ' 0.
        If m_Zagrada_I Then m_FilterString = m_FilterString & ")" Else m_FilterString = m_FilterString & " AND 1 = 0"
        _FilterUplata = _FilterUplata & ")"
        _FilterIsplata = _FilterIsplata & ")"


        ' Example with fund 3, VrstaDokument -1 and all switches on. The list gets (VrstaDokument
        ' = 0 OR VrstaDokument = 1 OR VrstaDokument = 2 OR VrstaDokument = -2 OR VrstaDokument =
        ' -1). Deposits get (VrstaDokument = 0 OR VrstaDokument = 1 OR VrstaDokument = -1).
        ' Payouts get (VrstaDokument = 2 OR VrstaDokument = -2). Each follows the same fund and
        ' date clause.
        Return m_FilterString
    End Function
    Public Property TablicaVrstaDokument As DataTable
        Get
            Return _TablicaVrstaDokument
        End Get
        Set(value As DataTable)
            _TablicaVrstaDokument = value
            NotifyPropertyChanged("TablicaVrstaDokument")
        End Set
    End Property


    ''' <summary>
    ''' Switch for purchase invoices (VrstaDokument 2) in FilterString; it raises only
    ''' FilterPromijenjen, not PropertyChanged.
    ''' </summary>
    Public Property FilterVrstaDokumentUlazni As Boolean
        Get
            Return _FilterVrstaDokumentUlazni
        End Get
        Set(value As Boolean)
            _FilterVrstaDokumentUlazni = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' Switch for sales invoices (VrstaDokument 0 and 1) in FilterString; it too raises only
    ''' FilterPromijenjen.
    ''' </summary>
    Public Property FilterVrstaDokumentIzlazni As Boolean
        Get
            Return _FilterVrstaDokumentIzlazni
        End Get
        Set(value As Boolean)
            _FilterVrstaDokumentIzlazni = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    ''' <summary>
    ''' Switch for manual entries (VrstaDokument -1 and -2) in FilterString; it too raises only
    ''' FilterPromijenjen.
    ''' </summary>
    Public Property FilterVrstaDokumentSlobodniUnos As Boolean
        Get
            Return _FilterVrstaDokumentSlobodniUnos
        End Get
        Set(value As Boolean)
            _FilterVrstaDokumentSlobodniUnos = value
            RaiseEvent FilterPromijenjen()
        End Set
    End Property

    ''' <summary>
    ''' Deposit and payout filters, written only by FilterString and read by Tabla_RowChanged. Until
    ''' FilterString has run they hold Nothing.
    ''' </summary>
    Dim _FilterUplata As String
    Dim _FilterIsplata As String
    ''' <summary>
    ''' Recomputes the deposit and payout statistics and the fund balance from the whole movement
    ''' table. It handles RowChanged of the table built in InicijalizirajTablice, and PopuniPromete
    ''' also calls it with Nothing once loading ends. While _Popunjavam is True it does nothing.
    ''' Each Compute sits in its own Try, so one failure zeroes only that figure. One such failure
    ''' is an aggregate over no rows, which returns DBNull that cannot become Decimal.
    ''' </summary>
    Public Sub Tabla_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If _Popunjavam Then

        Else
            Try
                PrometiUplateSUM = _TablicaPrometi.Compute("SUM(Iznos)", _FilterUplata)
            Catch ex As Exception
                PrometiUplateSUM = 0
            End Try
            Try
                ' AVG divides by the number of matching movements: deposits of 100, 200 and 600
                ' give 300.
                PrometiUplateAVG = _TablicaPrometi.Compute("AVG(Iznos)", _FilterUplata)
            Catch ex As Exception
                PrometiUplateAVG = 0
            End Try

            Try
                PrometiUplateMIN = _TablicaPrometi.Compute("MIN(Iznos)", _FilterUplata)
            Catch ex As Exception
                PrometiUplateMIN = 0
            End Try
            Try
                PrometiUplateMAX = _TablicaPrometi.Compute("MAX(Iznos)", _FilterUplata)
            Catch ex As Exception
                PrometiUplateMAX = 0
            End Try

            Try
                ' PopuniNabava, IntervencijaSrediRedak and PopuniPeriodicnaPlacanja write purchase
                ' payments as negated amounts. Math.Abs turns the payout figures into magnitudes.
                PrometiIsplateSUM = Math.Abs(CDec(_TablicaPrometi.Compute("SUM(Iznos)", _FilterIsplata)))
            Catch ex As Exception
                PrometiIsplateSUM = 0
            End Try
            Try
                PrometiIsplateAVG = Math.Abs(CDec(_TablicaPrometi.Compute("AVG(Iznos)", _FilterIsplata)))
            Catch ex As Exception
                PrometiIsplateAVG = 0
            End Try

            Try
                ' With negative payouts, MIN picks the largest payout. For payouts -50 and -200,
                ' MIN(Iznos) is -200 and becomes 200, while MAX is -50 and becomes 50.
                PrometiIsplateMIN = Math.Abs(CDec(_TablicaPrometi.Compute("MIN(Iznos)", _FilterIsplata)))
            Catch ex As Exception
                PrometiIsplateMIN = 0
            End Try
            Try
                PrometiIsplateMAX = Math.Abs(CDec(_TablicaPrometi.Compute("MAX(Iznos)", _FilterIsplata)))
            Catch ex As Exception
                PrometiIsplateMAX = 0
            End Try
            Try
                ' The balance filter has only the fund clause, so it ignores dates and types. A
                ' fund with +500 in January and -200 in March shows 300 whatever range is
                ' selected.
                StanjeFonda = _TablicaPrometi.Compute("SUM(Iznos)", "IDFond = " & _SelektiraniFond.ToString)
            Catch ex As Exception
                StanjeFonda = 0
            End Try
        End If
    End Sub

    'Property za ukupne iznose prometa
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

    ''' <summary>
    ''' Assigns a fund to one intervention row and keeps the movement table in step. sta 0 handles
    ''' the row's purchase value (fund in IDFond, link in ID); any other sta handles its tax
    ''' (IDPorezFond, link in IDPrometPorez). Any previously linked movement is removed and the fund
    ''' and its name are written to the row. When _novi_fond is zero or more, a new movement is
    ''' added and its ID linked back. A _novi_fond of -1 only clears the assignment.
    ''' </summary>
    Public Function IntervencijaSrediRedak(redak As DataRow, _novi_fond As Integer, sta As Integer) As Byte
        Dim m_Redci As DataRow() = Nothing
        Dim m_NazivFonda As String = Nothing

        If sta = 0 Then
            ' An empty amount means there is nothing to book, so the row and the movements stay as
            ' they are.
            If redak.Item("NabavaIznos").ToString.Length = 0 Then Return 0
        Else
            If redak.Item("PorezIznos").ToString.Length = 0 Then Return 0
        End If

        If sta = 0 Then
            ' The link column holds the ID of the movement created by an earlier call. Rows
            ' freshly loaded by PopuniIntervancije have it empty, so their first assignment
            ' removes nothing.
            If redak.Item("ID").ToString.Length > 0 Then m_Redci = _TablicaPrometi.Select("ID = " & redak.Item("ID").ToString)
        ElseIf redak.Item("IDPrometPorez").ToString.Length > 0 Then
            m_Redci = _TablicaPrometi.Select("ID = " & redak.Item("IDPrometPorez").ToString)
        End If
        If m_Redci IsNot Nothing AndAlso m_Redci.Length > 0 Then
            For K = 0 To m_Redci.Length - 1
                _TablicaPrometi.Rows.Remove(m_Redci(K))
            Next
        End If

        ' m_NazivFonda stays Nothing when _novi_fond is -1 or lower, and that is what the name
        ' column receives.
        If _novi_fond > -1 Then m_NazivFonda = kGlavna.FondDajImeZaKombo(_novi_fond)

        If sta = 0 Then
            If _novi_fond > -1 Then
                redak.Item("IDFond") = _novi_fond
            Else
                redak.Item("IDFond") = DBNull.Value
            End If
            redak.Item("FondNabavaNaziv") = m_NazivFonda
        Else
            If _novi_fond > -1 Then
                redak.Item("IDPorezFond") = _novi_fond
            Else
                redak.Item("IDPorezFond") = DBNull.Value
            End If
            redak.Item("FondPorezNaziv") = m_NazivFonda
        End If

        ' The new movement is typed 2, so FilterString counts it with payouts. It is dated to the
        ' document date and carries the amount negated: a NabavaIznos of 120.50 becomes Iznos
        ' -120.50. Adding it raises RowChanged, so outside loading the figures refresh at once.
        If _novi_fond > -1 Then
            Dim m_NRow As DataRow = _TablicaPrometi.NewRow
            m_NRow.Item("IDFond") = _novi_fond
            m_NRow.Item("Datum") = redak.Item("DokumentDatum")
            m_NRow.Item("VrstaDokument") = 2
            m_NRow.Item("IDDokument") = redak.Item("IDDokument")
            m_NRow.Item("DokumentBroj") = redak.Item("DokumentBroj")
            m_NRow.Item("DokumentDatum") = redak.Item("DokumentDatum")
            m_NRow.Item("DokumentDodatno") = redak.Item("DokumentDodatno")
            m_NRow.Item("Opis") = redak.Item("Opis")
            m_NRow.Item("Komentar") = redak.Item("NazivArtikal")
            m_NRow.Item("Donos") = 0
            If sta = 0 Then
                m_NRow.Item("Iznos") = -CDec(redak.Item("NabavaIznos"))
            Else
                m_NRow.Item("Iznos") = -CDec(redak.Item("PorezIznos"))
            End If
            _TablicaPrometi.Rows.Add(m_NRow)
            If sta = 0 Then
                ' The AutoIncrement column generated this ID when the row was created, from the
                ' seed DajIDPrometiFondovi set above every stored ID. Saving it lets a later call
                ' find and remove this movement.
                redak.Item("ID") = m_NRow.Item("ID")
            Else
                redak.Item("IDPrometPorez") = m_NRow.Item("ID")
            End If
        End If
    End Function

    'Popunujem podatke u tabele o prometima i intervencijama
    Public Function PopuniPromete() As Byte


        Using m_Konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Set before anything is added, so Tabla_RowChanged skips each new row; the
                ' Finally resets it.
                _Popunjavam = True
                m_Konekcija.Open()
                ' BeginLoadData turns off notifications, index maintenance and constraints until
                ' EndLoadData in the Finally.
                _TablicaPrometi.BeginLoadData()
                ' Clearing rows does not reset the AutoIncrement seed; DajIDPrometiFondovi sets it
                ' just below.
                _TablicaPrometi.Rows.Clear()
                _TablicaIntervencije.BeginLoadData()
                _TablicaIntervencije.Rows.Clear()
                ' One command object is shared by every loader, each of which replaces CommandText
                ' before use.
                Dim m_dbKomanda As New SQLiteCommand(String.Empty, m_Konekcija)
                DajIDPrometiFondovi(m_dbKomanda) 'Postavljam IDPrimaroKljuc

                ' A True IzracunProdaja recomputes sales from invoices and takes precedence over
                ' IzracunProdajaOstavi. With both False, no sales movements are loaded.
                If _IzracunProdaja = True Then
                    PopuniProdaju(m_dbKomanda)
                ElseIf _IzracunProdajaOstavi Then
                    PopuniTrenutnuProdaju(m_dbKomanda)
                End If
                If _IzracunSlobodniUnosOstavi Then
                    PopuniSlobodneUnose(m_dbKomanda)
                End If


                If _IzracunNabava Then
                    PopuniNabava(m_dbKomanda)
                    PopuniIntervancije(m_dbKomanda)
                End If
                ' Not gated by any option, so payments on unpaid invoices are present after every
                ' rebuild that reaches this point.
                PopuniPeriodicnaPlacanja(m_dbKomanda)

            Catch ex As Exception
            Finally
                _TablicaPrometi.EndLoadData()
                _TablicaIntervencije.EndLoadData()
                _Popunjavam = False
                ' The backing field is cleared directly, so no PropertyChanged for
                ' OpcijaPromijenjena is raised here.
                _OpcijaPromijenjena = False
                ' One full recompute now that loading is over. The handler does not use its two
                ' arguments, so passing Nothing is harmless.
                Tabla_RowChanged(Nothing, Nothing)
            End Try

        End Using

    End Function
    'Funkcija punjenja prometa prodaje, ne treba nam neki fer izračun, nego samo uzmemo prodaje gdje imamo fonda, 
    'Zato radimo test po fakturama koji je fond bitniji prodaja ili porez
    Private Function PopuniProdaju(dbKomanda As SQLiteCommand) As Boolean
        Try
            Dim m_IDFaktura As Integer = -1
            Dim m_IDFond As Integer = -1
            Dim m_NRow As DataRow


            'U hashtable uzmemo vrijednosti poreza i nabavnih iznosa. ProdajaPorezi koristim za čuvanje poreza po dokumentu, kad se promjeni dokument prepišemo na prometi. ProdajaNabavnaVrijednost koristimo ovako:
            'tu čuvamo nabavnu vrijednost, bilo da je porez na nabavnu vrijednsot dodan na nju tu je čuvamo, a ako idemo računati porez na prodajnu vrijednost tu čuvamo nabavnu vrijednost.
            Dim m_ProdajaPorezi As New Hashtable
            Dim m_ProdajaNabavnaVrijednost As Decimal
            Dim m_ProdajaZaradaVrijednost As Decimal
            Dim m_Postoji As Boolean


            Dim m_FakNumb As Integer
            Dim m_FakDatum As Date
            Dim m_FakVrsta As Integer
            Dim m_DokumentDodatno As String
            Dim m_FakPartner As String


            ' One slot per tax ID in kGlavna.TablaPorezi, starting at 0. The slots collect tax per
            ' invoice and are set back to 0 as they are booked.
            For K = 0 To kGlavna.TablaPorezi.Rows.Count - 1
                m_ProdajaPorezi.Add(CInt(kGlavna.TablaPorezi.Rows.Item(K).Item("ID")), 0.0)
            Next

            'Za puniti prodaju prvo sve fakture u maloj fari 
            dbKomanda.CommandText = "SELECT T2.ID AS IDDokument, T2.Broj AS DokumentBroj, T2.Datum AS DokumentDatum, BrojDodatno AS DokumentDodatno, CASE artikal WHEN 0 THEN (SELECT IDFond FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT IDFond FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDFond FROM NormativPravi WHERE ID = IDArtikal) END AS IDFond, T3.Naziv AS DokumentPartner, T1.TBP AS IDPorez, SUM(PorezIznos) AS PorezIznos, SUM(CijenaNabava * Kolicina) AS NabavaIznos, SUM((Cijena - CIjenaNabava)* Kolicina) AS ZaradaIznos, 0 AS DokumentVrsta FROM FakturaArtikli T1 LEFT OUTER JOIN Fakture T2 ON T1.IDFaktura = T2.ID LEFT OUTER JOIN Partneri T3 ON T2.Partner = T3.ID WHERE storno = 0 AND Placeno = 1 AND IDFond IS NOT NULL GROUP BY T2.ID, T2.Broj, T2.Datum, IDFond, T3.Naziv , T1.TBP UNION SELECT T2.ID AS IDDokument, T2.Broj AS DokumentBroj, T2.Datum AS DokumentDatum, BrojDodatno AS DokumentDodatno, CASE artikal WHEN 0 THEN (SELECT IDFond FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT IDFond FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT IDFond FROM NormativPravi WHERE ID = IDArtikal) END AS IDFond, T3.Naziv AS DokumentPartner, T1.TBP AS IDPorez, SUM(PorezIznos) AS PorezIznos, SUM(CijenaNabava * Kolicina) AS NabavaIznos, SUM((Cijena - CIjenaNabava)* Kolicina) AS ZaradaIznos, 1 AS DokumentVrsta FROM FakturaArtikliMalo T1 LEFT OUTER JOIN FaktureMalo T2 ON T1.IDFaktura = T2.ID LEFT OUTER JOIN Partneri T3 ON T2.Partner = T3.ID WHERE storno = 0 AND Placeno = 1 AND IDFond IS NOT NULL GROUP BY T2.ID, T2.Broj, T2.Datum, IDFond, T3.Naziv , T1.TBP  ORDER BY T2.ID, IDFond"

            ' ZaradaIznos is (Cijena - CijenaNabava) * Kolicina summed per group, the margin
            ' booked to the article fund; NabavaIznos is CijenaNabava * Kolicina.
            Dim m_Citac As SQLiteDataReader = dbKomanda.ExecuteReader()

            While m_Citac.Read

                ' The first row only loads the running state. Nothing can be booked until a later
                ' row shows whether the invoice or fund changes.
                If m_Postoji = False Then
                    m_IDFaktura = CInt(m_Citac.Item("IDDokument"))
                    m_IDFond = CInt(m_Citac.Item("IDFond"))

                    m_ProdajaNabavnaVrijednost = CDec(m_Citac.Item("NabavaIznos"))
                    m_ProdajaZaradaVrijednost = CDec(m_Citac.Item("ZaradaIznos"))

                    m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = CDec(m_Citac.Item("PorezIznos"))
                    m_FakDatum = CDate(m_Citac.Item("DokumentDatum"))
                    m_FakNumb = CInt(m_Citac.Item("DokumentBroj"))
                    m_FakVrsta = CInt(m_Citac.Item("DokumentVrsta"))
                    m_DokumentDodatno = m_Citac.Item("DokumentDodatno").ToString
                    m_FakPartner = m_Citac.Item("DokumentPartner").ToString
                    m_Postoji = True
                Else
                    ' Same invoice: the purchase value and each tax keep accumulating across all
                    ' its funds, rounded to cents at each step. The margin accumulates only while
                    ' the fund stays the same.
                    If CInt(m_Citac.Item("IDDokument")) = m_IDFaktura Then
                        m_ProdajaNabavnaVrijednost = Math.Round(CDec(m_Citac.Item("NabavaIznos")) + m_ProdajaNabavnaVrijednost, 2)
                        m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = Math.Round(CDec(m_Citac.Item("PorezIznos")) + CDec(m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez")))), 2)

                        If CInt(m_Citac.Item("IDFond")) = m_IDFond Then
                            m_ProdajaZaradaVrijednost = Math.Round(CDec(m_Citac.Item("ZaradaIznos")) + m_ProdajaZaradaVrijednost, 2)
                        Else
                            ' Fund changed within the invoice: the margin gathered so far is
                            ' booked to the previous fund, whatever its sign, and the new fund
                            ' starts from this row's margin. The purchase value and taxes wait for
                            ' the invoice break.
                            m_NRow = _TablicaPrometi.NewRow
                            m_NRow.Item("IDFond") = m_IDFond
                            m_NRow.Item("Datum") = m_FakDatum
                            m_NRow.Item("VrstaDokument") = m_FakVrsta
                            m_NRow.Item("IDDokument") = m_IDFaktura
                            m_NRow.Item("DokumentBroj") = m_FakNumb
                            m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                            m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                            ' The description is "Račun br." plus DajBrojRacuna's text, a
                            ' wholesale or retail marker chosen by VrstaDokument, and the partner
                            ' name when there is one.
                            Dim m_FakString As String = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_DokumentDodatno)
                            m_FakString = "Račun br." & m_FakString
                            If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                                m_FakString = m_FakString & " (veleprodaja)"
                            Else
                                m_FakString = m_FakString & " (maloprodaja)"
                            End If
                            If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner

                            m_NRow.Item("Iznos") = m_ProdajaZaradaVrijednost
                            m_NRow.Item("Donos") = 0
                            m_NRow.Item("Opis") = m_FakString
                            m_NRow.Item("Veza") = ">>>"
                            _TablicaPrometi.Rows.Add(m_NRow)

                            ' Child funds of the booked fund, in RbrFondParent order, each take
                            ' their Posto share through DodajPodUplatuIsplatu. Every call gets
                            ' Uplaceno 0, so each share is capped only by the whole margin. With a
                            ' margin of 200 and children at 30 and 50 percent, they get 60 and
                            ' 100.
                            Dim m_Redci_Fondovi As DataRow() = kGlavna.TablicaFondovi.Select("IDFondParent = " & m_IDFond.ToString, "RbrFondParent")
                            If m_Redci_Fondovi.Length > 0 Then
                                For K = 0 To m_Redci_Fondovi.Length - 1
                                    DodajPodUplatuIsplatu(m_Redci_Fondovi(K), m_ProdajaZaradaVrijednost, 0, m_NRow)
                                Next
                            End If


                            m_IDFond = CInt(m_Citac.Item("IDFond"))
                            m_ProdajaZaradaVrijednost = CDec(m_Citac.Item("ZaradaIznos"))
                        End If
                    Else
                        ' Invoice changed: everything of the previous invoice is flushed. Its last
                        ' fund's margin is booked only when positive, then come the purchase value
                        ' and the taxes. The state is then reloaded from this row, which belongs
                        ' to the new invoice.
                        If m_ProdajaZaradaVrijednost > 0 Then
                            m_NRow = _TablicaPrometi.NewRow
                            m_NRow.Item("IDFond") = m_IDFond
                            m_NRow.Item("Datum") = m_FakDatum
                            m_NRow.Item("VrstaDokument") = m_FakVrsta
                            m_NRow.Item("IDDokument") = m_IDFaktura
                            m_NRow.Item("DokumentBroj") = m_FakNumb
                            m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                            m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                            Dim m_FakString As String = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_Citac.Item("DokumentDodatno").ToString)
                            m_FakString = "Račun br." & m_FakString
                            If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                                m_FakString = m_FakString & " (veleprodaja)"
                            Else
                                m_FakString = m_FakString & " (maloprodaja)"
                            End If
                            If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                            m_NRow.Item("Iznos") = m_ProdajaZaradaVrijednost
                            m_NRow.Item("Donos") = 0
                            m_NRow.Item("Opis") = m_FakString
                            m_NRow.Item("Veza") = ">>>"
                            _TablicaPrometi.Rows.Add(m_NRow)

                            Dim m_Redci_Fondovi As DataRow() = kGlavna.TablicaFondovi.Select("IDFondParent = " & m_IDFond.ToString, "RbrFondParent")
                            If m_Redci_Fondovi.Length > 0 Then
                                For K = 0 To m_Redci_Fondovi.Length - 1
                                    DodajPodUplatuIsplatu(m_Redci_Fondovi(K), m_ProdajaZaradaVrijednost, 0, m_NRow)
                                Next
                            End If
                        End If

                        If m_ProdajaNabavnaVrijednost > 0 Then
                            ' If no fund has Uvjetan = -3, indexing the empty Select result
                            ' throws. The outer Catch then ends the loader, so later invoices get
                            ' no rows.
                            Dim m_IDFondNaziv As Integer = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                            'Dodajemo fond plaćanje dobavljaču
                            m_NRow = _TablicaPrometi.NewRow
                            m_NRow.Item("IDFond") = m_IDFondNaziv
                            m_NRow.Item("Datum") = m_FakDatum
                            m_NRow.Item("VrstaDokument") = m_FakVrsta
                            m_NRow.Item("IDDokument") = m_IDFaktura
                            m_NRow.Item("DokumentBroj") = m_FakNumb
                            m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                            m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                            Dim m_FakString As String = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_Citac.Item("DokumentDodatno").ToString)
                            m_FakString = "Račun br." & m_FakString
                            If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                                m_FakString = m_FakString & " (veleprodaja)"
                            Else
                                m_FakString = m_FakString & " (maloprodaja)"
                            End If
                            If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                            m_NRow.Item("Iznos") = m_ProdajaNabavnaVrijednost
                            m_NRow.Item("Komentar") = "Nabavna vrijednost prodane robe"
                            m_NRow.Item("Donos") = 0
                            m_NRow.Item("Opis") = m_FakString
                            m_NRow.Item("Veza") = ">>>"
                            _TablicaPrometi.Rows.Add(m_NRow)

                        End If

                        ' A copy is enumerated because the loop writes 0 back into
                        ' m_ProdajaPorezi, and changing a Hashtable while enumerating it throws.
                        ' Only positive tax amounts are booked.
                        For Each DeIt As DictionaryEntry In New Hashtable(m_ProdajaPorezi)
                            If CDec(DeIt.Value) > 0 Then

                                m_NRow = _TablicaPrometi.NewRow
                                ' The tax fund is the first fund whose IDPorez equals this tax ID.
                                ' If there is none, the indexing throws and the loader stops.
                                m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("IDPorez = " & DeIt.Key.ToString)(0).Item("ID")
                                m_NRow.Item("Datum") = m_FakDatum
                                m_NRow.Item("VrstaDokument") = m_FakVrsta
                                m_NRow.Item("IDDokument") = m_IDFaktura
                                m_NRow.Item("DokumentBroj") = m_FakNumb
                                m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                Dim m_FakString As String = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_DokumentDodatno)
                                m_FakString = "Račun br." & m_FakString
                                If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                                    m_FakString = m_FakString & " (veleprodaja)"
                                Else
                                    m_FakString = m_FakString & " (maloprodaja)"
                                End If
                                If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                m_NRow.Item("Iznos") = CDec(DeIt.Value)
                                m_NRow.Item("Donos") = 0
                                m_NRow.Item("Opis") = m_FakString
                                m_NRow.Item("Veza") = ">>>"
                                _TablicaPrometi.Rows.Add(m_NRow)
                                m_ProdajaPorezi.Item(DeIt.Key) = 0
                            End If
                        Next
                        m_IDFaktura = CInt(m_Citac.Item("IDDokument"))

                        m_IDFond = CInt(m_Citac.Item("IDFond"))
                        m_ProdajaNabavnaVrijednost = CDec(m_Citac.Item("NabavaIznos"))
                        m_ProdajaZaradaVrijednost = CDec(m_Citac.Item("ZaradaIznos"))

                        m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = CDec(m_Citac.Item("PorezIznos"))
                        m_FakDatum = CDate(m_Citac.Item("DokumentDatum"))
                        m_FakNumb = CInt(m_Citac.Item("DokumentBroj"))
                        m_FakVrsta = CInt(m_Citac.Item("DokumentVrsta"))
                        m_DokumentDodatno = m_Citac.Item("DokumentDodatno").ToString
                        m_FakPartner = m_Citac.Item("DokumentPartner").ToString

                    End If

                End If

            End While


            m_Citac.Close()
            m_Citac = Nothing
            ' The loop books an invoice only when the next one starts, so the last invoice is
            ' flushed here the same way, provided any row was read.
            If m_Postoji Then
                If m_ProdajaZaradaVrijednost > 0 Then
                    m_NRow = _TablicaPrometi.NewRow
                    m_NRow.Item("IDFond") = m_IDFond
                    m_NRow.Item("Datum") = m_FakDatum
                    m_NRow.Item("VrstaDokument") = m_FakVrsta
                    m_NRow.Item("IDDokument") = m_IDFaktura
                    m_NRow.Item("DokumentBroj") = m_FakNumb
                    m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                    m_NRow.Item("DokumentDodatno") = m_DokumentDodatno

                    Dim m_FakString As String = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_DokumentDodatno)
                    m_FakString = "Račun br." & m_FakString
                    If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                        m_FakString = m_FakString & " (veleprodaja)"
                    Else
                        m_FakString = m_FakString & " (maloprodaja)"
                    End If
                    If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner


                    m_NRow.Item("Iznos") = m_ProdajaZaradaVrijednost
                    m_NRow.Item("Donos") = 0
                    m_NRow.Item("Opis") = m_FakString
                    m_NRow.Item("Veza") = ">>>"
                    _TablicaPrometi.Rows.Add(m_NRow)

                    Dim m_Redci_Fondovi As DataRow() = kGlavna.TablicaFondovi.Select("IDFondParent = " & m_IDFond.ToString, "RbrFondParent")
                    If m_Redci_Fondovi.Length > 0 Then
                        For K = 0 To m_Redci_Fondovi.Length - 1
                            DodajPodUplatuIsplatu(m_Redci_Fondovi(K), m_ProdajaZaradaVrijednost, 0, m_NRow)
                        Next
                    End If
                End If

                If m_ProdajaNabavnaVrijednost > 0 Then
                    Dim m_IDFondNaziv As Integer = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                    'Dodajemo fond plaćanje dobavljaču
                    m_NRow = _TablicaPrometi.NewRow
                    m_NRow.Item("IDFond") = m_IDFondNaziv
                    m_NRow.Item("Datum") = m_FakDatum
                    m_NRow.Item("VrstaDokument") = m_FakVrsta
                    m_NRow.Item("IDDokument") = m_IDFaktura
                    m_NRow.Item("DokumentBroj") = m_FakNumb
                    m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                    m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                    Dim m_FakString As String = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_DokumentDodatno)
                    m_FakString = "Račun br." & m_FakString
                    If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                        m_FakString = m_FakString & " (veleprodaja)"
                    Else
                        m_FakString = m_FakString & " (maloprodaja)"
                    End If
                    If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                    m_NRow.Item("Iznos") = m_ProdajaNabavnaVrijednost
                    m_NRow.Item("Komentar") = "Nabavna vrijednost prodane robe"
                    m_NRow.Item("Donos") = 0
                    m_NRow.Item("Opis") = m_FakString
                    m_NRow.Item("Veza") = ">>>"
                    _TablicaPrometi.Rows.Add(m_NRow)
                End If

                ' Enumerated directly this time: DeIt is a copy of the entry, so DeIt.Value = 0
                ' changes the copy, not the Hashtable, and the enumeration stays valid.
                For Each DeIt As DictionaryEntry In m_ProdajaPorezi
                    If CDec(DeIt.Value) > 0 Then

                        m_NRow = _TablicaPrometi.NewRow
                        m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("IDPorez = " & DeIt.Key.ToString)(0).Item("ID")
                        m_NRow.Item("Datum") = m_FakDatum
                        m_NRow.Item("VrstaDokument") = m_FakVrsta
                        m_NRow.Item("IDDokument") = m_IDFaktura
                        m_NRow.Item("DokumentBroj") = m_FakNumb
                        m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                        m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                        Dim m_FakString As String = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_DokumentDodatno)
                        m_FakString = "Račun br." & m_FakString
                        If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                            m_FakString = m_FakString & " (veleprodaja)"
                        Else
                            m_FakString = m_FakString & " (maloprodaja)"
                        End If
                        If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                        m_NRow.Item("Iznos") = CDec(DeIt.Value)
                        m_NRow.Item("Donos") = 0
                        m_NRow.Item("Opis") = m_FakString
                        m_NRow.Item("Veza") = ">>>"
                        _TablicaPrometi.Rows.Add(m_NRow)
                        DeIt.Value = 0
                    End If
                Next

            End If
        Catch ex As Exception
        End Try
    End Function
    'Dodajem podatke u redak prometa za fond , tako da odbijemo iznos od parenta i dodamo fondu ostali dio (ako je iznos namjenski raspoređen onda ni jedna svota ne prelazi namijenjeni iznos)
    Private Function DodajPodUplatuIsplatu(redakFond As DataRow, _Iznos As Decimal, Uplaceno As Decimal, _Redak_Parent As DataRow) As Decimal

        ' An error ends the call silently. The caller receives whatever share had been computed,
        ' or 0 if the failure came before that, for example a DBNull Posto.
        Try
            Dim m_PostoFond As Decimal = CDec(redakFond.Item("Posto"))
            DodajPodUplatuIsplatu = Math.Round(_Iznos / 100 * m_PostoFond, 2)
            If _Iznos - Uplaceno < DodajPodUplatuIsplatu Then DodajPodUplatuIsplatu = _Iznos - Uplaceno
            ' A zero or negative share adds no row and skips the children, so a fully used amount
            ' stops the chain.
            If DodajPodUplatuIsplatu > 0 Then

                Dim m_Redak As DataRow = _TablicaPrometi.NewRow
                m_Redak.Item("IDFond") = redakFond.Item("ID")
                ' Date, type and document fields come from the parent row, so the share lands in
                ' the same filters as the amount it was taken from.
                m_Redak.Item("Datum") = _Redak_Parent.Item("Datum")
                m_Redak.Item("VrstaDokument") = _Redak_Parent.Item("VrstaDokument")
                m_Redak.Item("IDDokument") = _Redak_Parent.Item("IDDokument")
                m_Redak.Item("DokumentBroj") = _Redak_Parent.Item("DokumentBroj")
                m_Redak.Item("DokumentDatum") = m_Redak.Item("Datum")
                m_Redak.Item("DokumentDodatno") = _Redak_Parent.Item("DokumentDodatno")
                m_Redak.Item("Iznos") = DodajPodUplatuIsplatu
                m_Redak.Item("Donos") = 0
                m_Redak.Item("Opis") = _Redak_Parent.Item("Opis")
                m_Redak.Item("Veza") = ">>>"
                ' Recursive calls pass the same _Redak_Parent, so every level of shares links
                ' IDPrometParent to the top movement rather than to the intermediate share row.
                m_Redak.Item("IDPrometParent") = _Redak_Parent.Item("ID")
                _TablicaPrometi.Rows.Add(m_Redak)
                Dim m_Redci As DataRow() = kGlavna.TablicaFondovi.Select("IDFondParent  =" & redakFond.Item("ID").ToString, "RbrFondParent")
                If m_Redci.Length > 0 Then
                    ' Running total of what this child's children have taken. It is passed as
                    ' Uplaceno so later siblings get only what remains of this share.
                    Dim m_UplataVeza As Decimal = 0
                    For K = 0 To m_Redci.Length - 1
                        m_UplataVeza += DodajPodUplatuIsplatu(m_Redci(K), DodajPodUplatuIsplatu, m_UplataVeza, _Redak_Parent)
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
    End Function
    'Postavalajm primarni ključ za fondove
    Private Function DajIDPrometiFondovi(dbKomanda As SQLiteCommand) As Byte
        ' Seeds the AutoIncrement ID at one more than the largest stored ID, so rows added now
        ' never collide with the stored IDs the other loaders reload. IFNULL turns an empty table
        ' into 0, giving seed 1; a stored maximum of 457 makes the next new row 458.
        dbKomanda.CommandText = "SELECT IFNULL(MAX(ID),0) FROM FondoviPrometi"
        Dim m_maxRowID As Object = dbKomanda.ExecuteScalar
        If m_maxRowID IsNot Nothing Then _TablicaPrometi.Columns.Item("ID").AutoIncrementSeed = CInt(m_maxRowID) + 1
    End Function

    ''' <summary>
    ''' Loads purchase-invoice lines with IDArtikal = -1 into the intervention table, grouped per
    ''' line and tax. The user can then assign their purchase value and tax to funds through
    ''' IntervencijaSrediRedak. Errors return False, and in either case the Finally sets
    ''' IntervencijaPotrebna when rows exist.
    ''' </summary>
    Private Function PopuniIntervancije(dbKomanda As SQLiteCommand) As Boolean

        Try
            dbKomanda.CommandText = "SELECT NULL, T2.ID AS IDArtikal, T2.Naziv AS NazivArtikla, T1.ID AS IDDokument, T1.Broj AS DokumentBroj, T1.Datum AS DokumentDatum, DobavljacBroj AS DokumentDodatno, T4.Naziv AS DokumentPartner,  T2.tbp AS IDPorez, (SELECT ID FROM Fondovi WHERE ID = T2.tbp) AS IDFondPorez, ROUND(SUM(PorezNabava),2) AS PorezIznos, NULL, ROUND(SUM(T2.NabCijena * T2.Kolicina),2) AS NabavaIznos FROM UFakture T1 LEFT OUTER JOIN UFaktureArtikli T2 ON T1.ID = T2.IDUfaktura  INNER JOIN Partneri T4 ON T1.Partner = T4.ID WHERE storno = 0 AND Placeno = 1 AND IDArtikal = -1 GROUP BY T2.ID, T2.Naziv, T1.ID, T1.Broj , T1.Datum, DobavljacBroj, T4.Naziv, T2.tbp ORDER BY T1.ID, T1.Datum, T2.tbp"

            Dim m_NRow As DataRow
            Dim m_FakNaziv As String

            Dim m_Citac As SQLiteDataReader = dbKomanda.ExecuteReader
            Do While m_Citac.Read
                m_NRow = _TablicaIntervencije.NewRow
                ' Columns are copied by position starting at 1, skipping the leading NULL so ID
                ' stays empty, so the SELECT order must match the table. IDArtikal through
                ' PorezIznos come first, then the second NULL goes into IDFond, then NabavaIznos.
                ' The line's own ID lands in IDArtikal.
                For K = 1 To m_Citac.FieldCount - 1
                    m_NRow.Item(K) = m_Citac.Item(K)
                Next

                ' The description is "Ulaz. račun br." plus the number padded to at least three
                ' digits, then "/" and the four-digit document year. Number 7 becomes "007";
                ' number 1234 stays "1234".
                m_FakNaziv = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                If m_Citac.Item("DokumentPartner").ToString.Length > 0 Then m_FakNaziv = m_FakNaziv & ", " & m_Citac.Item("DokumentPartner").ToString
                m_NRow.Item("Opis") = m_FakNaziv
                ' When the query found a tax fund, its displayed name is whatever
                ' kGlavna.DajImeParentFond returns for it. Rows without one keep FondPorezNaziv
                ' empty.
                If m_NRow.Item("IDPorezFond").ToString.Length > 0 Then
                    m_FakNaziv = String.Empty
                    m_FakNaziv = kGlavna.DajImeParentFond(CInt(m_NRow.Item("IDPorezFond")), m_FakNaziv)
                    m_NRow.Item("FondPorezNaziv") = m_FakNaziv
                End If


                _TablicaIntervencije.Rows.Add(m_NRow)
            Loop

            m_Citac.Close()
            m_Citac = Nothing

            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Runs after an error too, so rows read before a failure still raise the flag.
            If _TablicaIntervencije.Rows.Count > 0 Then IntervencijaPotrebna = True

        End Try


    End Function
    'ID fonda, Datum terećenja, Iznos nabave, Komentar idfaktura
    Private Function PopuniNabava(dbKomanda As SQLiteCommand) As Boolean
        Try
            Dim m_IDFaktura As Integer = -1
            Dim m_IDFond As Integer = -1
            Dim m_ProdajaNabavnaVrijednost As Decimal
            Dim m_Postoji As Boolean
            Dim m_NRow As DataRow
            Dim m_ProdajaPorezi As New Hashtable
            Dim m_FakDatum As Date
            Dim m_FakNumb As Integer
            Dim m_DokumentDodatno As String
            Dim m_FakPartner As String

            For K = 0 To kGlavna.TablaPorezi.Rows.Count - 1
                m_ProdajaPorezi.Add(CInt(kGlavna.TablaPorezi.Rows.Item(K).Item("ID")), 0.0)
            Next

            Dim m_FakString As String
            dbKomanda.CommandText = "SELECT T1.ID AS IDDokument, T1.Broj AS DokumentBroj, T1.Datum AS DokumentDatum, DobavljacBroj AS DokumentDodatno, T4.Naziv AS DokumentPartner, IDFond,  T2.tbp AS IDPorez, ROUND(SUM(PorezNabava),2) AS PorezIznos, ROUND(SUM(T2.NabCijena * T2.Kolicina),2) AS NabavaIznos FROM UFakture T1 LEFT OUTER JOIN UFaktureArtikli T2 ON T1.ID = T2.IDUfaktura  INNER JOIN Artikli T3 ON T2.IDArtikal = T3.ID INNER JOIN Partneri T4 ON T1.Partner = T4.ID WHERE storno = 0 AND Placeno = 1 AND IDArtikal IS NOT NULL AND IDArtikal >-1 GROUP BY T1.ID, T1.Broj , T1.Datum, DobavljacBroj, T4.Naziv, IDFond,  T2.tbp ORDER BY T1.ID, T1.Datum, T2.tbp"
            Dim m_Citac As SQLiteDataReader = dbKomanda.ExecuteReader()


            ' Example with IzracunaNabavaRobaNabava False and tax mode 0. Invoice 10 has (fund 4,
            ' value 100, tax 25) then (fund 5, value 40, tax 10), both with tax 1. The second row
            ' books -100 to fund 4 and restarts the value at 40, while tax 1 grows to 35. At the
            ' next invoice, fund 5 gets -40 and the fund of tax 1 gets -35.
            While m_Citac.Read

                If m_Postoji = False Then
                    m_IDFaktura = CInt(m_Citac.Item("IDDokument"))
                    m_IDFond = CInt(m_Citac.Item("IDFond"))

                    m_ProdajaNabavnaVrijednost = CDec(m_Citac.Item("NabavaIznos"))

                    m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = CDec(m_Citac.Item("PorezIznos"))
                    m_FakDatum = CDate(m_Citac.Item("DokumentDatum"))
                    m_FakNumb = CInt(m_Citac.Item("DokumentBroj"))

                    m_DokumentDodatno = m_Citac.Item("DokumentDodatno").ToString
                    m_FakPartner = m_Citac.Item("DokumentPartner").ToString

                    m_Postoji = True
                Else
                    If CInt(m_Citac.Item("IDDokument")) = m_IDFaktura Then
                        ' Per-fund mode: the value accumulates while the fund repeats, and a fund
                        ' change books the previous fund's value at once.
                        If IzracunaNabavaRobaNabava = False Then
                            If CInt(m_Citac.Item("IDFond")) = m_IDFond Then
                                m_ProdajaNabavnaVrijednost = Math.Round(CDec(m_Citac.Item("NabavaIznos")) + m_ProdajaNabavnaVrijednost, 2)
                            Else
                                m_NRow = _TablicaPrometi.NewRow
                                m_NRow.Item("IDFond") = m_IDFond
                                m_NRow.Item("Datum") = m_FakDatum
                                m_NRow.Item("VrstaDokument") = 2
                                m_NRow.Item("IDDokument") = m_IDFaktura
                                m_NRow.Item("DokumentBroj") = m_FakNumb
                                m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                m_NRow.Item("Iznos") = -m_ProdajaNabavnaVrijednost
                                m_NRow.Item("Komentar") = "Plaćanje nabavne vrijednosti robe"
                                m_NRow.Item("Donos") = 0
                                m_NRow.Item("Opis") = m_FakString
                                m_NRow.Item("Veza") = ">>>"
                                _TablicaPrometi.Rows.Add(m_NRow)
                                m_ProdajaNabavnaVrijednost = CDec(m_Citac.Item("NabavaIznos"))
                            End If
                        Else
                            ' Whole-invoice mode: the value accumulates regardless of fund and is
                            ' booked only at the invoice break.
                            m_ProdajaNabavnaVrijednost = Math.Round(CDec(m_Citac.Item("NabavaIznos")) + m_ProdajaNabavnaVrijednost, 2)
                        End If

                        ' Tax modes 0 and 2 gather each tax over the whole invoice. Mode 1 gathers
                        ' per fund run: on a fund change it first books all pending taxes to the
                        ' previous fund, then starts the new run with this row's tax.
                        Select Case IzracunNabavaFondPorez
                            Case 0
                                m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = Math.Round(CDec(m_Citac.Item("PorezIznos")) + CDec(m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez")))), 2)
                            Case 1
                                If CInt(m_Citac.Item("IDFond")) = m_IDFond Then
                                    m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = Math.Round(CDec(m_Citac.Item("PorezIznos")) + CDec(m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez")))), 2)
                                Else
                                    For Each DeIt As DictionaryEntry In New Hashtable(m_ProdajaPorezi)
                                        If CDec(DeIt.Value) > 0 Then

                                            m_NRow = _TablicaPrometi.NewRow
                                            m_NRow.Item("IDFond") = m_IDFond
                                            m_NRow.Item("Datum") = m_FakDatum
                                            m_NRow.Item("VrstaDokument") = 2
                                            m_NRow.Item("IDDokument") = m_IDFaktura
                                            m_NRow.Item("DokumentBroj") = m_FakNumb
                                            m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                            m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                            m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                            If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                            m_NRow.Item("Iznos") = -CDec(DeIt.Value)
                                            ' The tax name in Komentar comes from the TablaPorezi
                                            ' row with this ID; if there is none the indexing
                                            ' throws and the loader stops.
                                            m_NRow.Item("Komentar") = "Plaćanje poreza " & kGlavna.TablaPorezi.Select("ID = " & DeIt.Key.ToString)(0).Item("Naziv").ToString & " na nabavnu vrijednost robe"
                                            m_NRow.Item("Donos") = 0
                                            m_NRow.Item("Opis") = m_FakString
                                            m_NRow.Item("Veza") = ">>>"
                                            _TablicaPrometi.Rows.Add(m_NRow)
                                            m_ProdajaPorezi.Item(DeIt.Key) = 0
                                        End If
                                    Next
                                    m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = Math.Round(CDec(m_Citac.Item("PorezIznos")) + CDec(m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez")))), 2)

                                End If

                            Case 2
                                m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = Math.Round(CDec(m_Citac.Item("PorezIznos")) + CDec(m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez")))), 2)
                        End Select

                        ' Updated only after the tax step, because mode 1 still needs the previous
                        ' fund, both to compare with and to book to.
                        m_IDFond = CInt(m_Citac.Item("IDFond"))

                    Else
                        ' Invoice break: the pending purchase value is booked to the last fund or,
                        ' in whole-invoice mode, to the fund with Uvjetan = -3. The taxes follow
                        ' according to the mode, and then the state is reloaded from this row.
                        If IzracunaNabavaRobaNabava = False Then
                            m_NRow = _TablicaPrometi.NewRow
                            m_NRow.Item("IDFond") = m_IDFond
                            m_NRow.Item("Datum") = m_FakDatum
                            m_NRow.Item("VrstaDokument") = 2
                            m_NRow.Item("IDDokument") = m_IDFaktura
                            m_NRow.Item("DokumentBroj") = m_FakNumb
                            m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                            m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                            m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                            If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                            m_NRow.Item("Iznos") = -m_ProdajaNabavnaVrijednost
                            m_NRow.Item("Komentar") = "Plaćanje nabavne vrijednosti robe"
                            m_NRow.Item("Donos") = 0
                            m_NRow.Item("Opis") = m_FakString
                            m_NRow.Item("Veza") = ">>>"
                            _TablicaPrometi.Rows.Add(m_NRow)
                        Else
                            m_NRow = _TablicaPrometi.NewRow
                            ' The summed value goes to the Uvjetan = -3 fund. If there is none,
                            ' the indexing throws and the loader stops.
                            m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                            m_NRow.Item("Datum") = m_FakDatum
                            m_NRow.Item("VrstaDokument") = 2
                            m_NRow.Item("IDDokument") = m_IDFaktura
                            m_NRow.Item("DokumentBroj") = m_FakNumb
                            m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                            m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                            m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                            If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                            m_NRow.Item("Iznos") = -m_ProdajaNabavnaVrijednost
                            m_NRow.Item("Komentar") = "Plaćanje nabavne vrijednosti robe"
                            m_NRow.Item("Donos") = 0
                            m_NRow.Item("Opis") = m_FakString
                            m_NRow.Item("Veza") = ">>>"
                            _TablicaPrometi.Rows.Add(m_NRow)

                        End If
                        Select Case IzracunNabavaFondPorez
                            Case 0
                                For Each DeIt As DictionaryEntry In New Hashtable(m_ProdajaPorezi)
                                    If CDec(DeIt.Value) > 0 Then

                                        m_NRow = _TablicaPrometi.NewRow
                                        ' Mode 0: each tax goes to the fund whose IDPorez matches
                                        ' it.
                                        m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("IDPorez = " & DeIt.Key.ToString)(0).Item("ID")
                                        m_NRow.Item("Datum") = m_FakDatum
                                        m_NRow.Item("VrstaDokument") = 2
                                        m_NRow.Item("IDDokument") = m_IDFaktura
                                        m_NRow.Item("DokumentBroj") = m_FakNumb
                                        m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                        m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                        m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                        If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                        m_NRow.Item("Iznos") = -CDec(DeIt.Value)
                                        m_NRow.Item("Komentar") = "Plaćanje poreza " & kGlavna.TablaPorezi.Select("ID = " & DeIt.Key.ToString)(0).Item("Naziv").ToString & " na nabavnu vrijednost robe"
                                        m_NRow.Item("Donos") = 0
                                        m_NRow.Item("Opis") = m_FakString
                                        m_NRow.Item("Veza") = ">>>"
                                        _TablicaPrometi.Rows.Add(m_NRow)
                                        m_ProdajaPorezi.Item(DeIt.Key) = 0

                                    End If
                                Next
                            Case 1

                                For Each DeIt As DictionaryEntry In New Hashtable(m_ProdajaPorezi)
                                    If CDec(DeIt.Value) > 0 Then

                                        m_NRow = _TablicaPrometi.NewRow
                                        ' Mode 1: taxes still pending go to the invoice's last
                                        ' fund run.
                                        m_NRow.Item("IDFond") = m_IDFond
                                        m_NRow.Item("Datum") = m_FakDatum
                                        m_NRow.Item("VrstaDokument") = 2
                                        m_NRow.Item("IDDokument") = m_IDFaktura
                                        m_NRow.Item("DokumentBroj") = m_FakNumb
                                        m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                        m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                        m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                        If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                        m_NRow.Item("Iznos") = -CDec(DeIt.Value)
                                        m_NRow.Item("Komentar") = "Plaćanje poreza " & kGlavna.TablaPorezi.Select("ID = " & DeIt.Key.ToString)(0).Item("Naziv").ToString & " na nabavnu vrijednost robe"
                                        m_NRow.Item("Donos") = 0
                                        m_NRow.Item("Opis") = m_FakString
                                        m_NRow.Item("Veza") = ">>>"
                                        _TablicaPrometi.Rows.Add(m_NRow)
                                        m_ProdajaPorezi.Item(DeIt.Key) = 0

                                    End If
                                Next
                            Case 2

                                For Each DeIt As DictionaryEntry In New Hashtable(m_ProdajaPorezi)
                                    If CDec(DeIt.Value) > 0 Then

                                        m_NRow = _TablicaPrometi.NewRow
                                        ' Mode 2: every tax goes to the Uvjetan = -3 fund.
                                        m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                                        m_NRow.Item("Datum") = m_FakDatum
                                        m_NRow.Item("VrstaDokument") = 2
                                        m_NRow.Item("IDDokument") = m_IDFaktura
                                        m_NRow.Item("DokumentBroj") = m_FakNumb
                                        m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                        m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                        m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                        If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                        m_NRow.Item("Iznos") = -CDec(DeIt.Value)
                                        m_NRow.Item("Komentar") = "Plaćanje poreza " & kGlavna.TablaPorezi.Select("ID = " & DeIt.Key.ToString)(0).Item("Naziv").ToString & " na nabavnu vrijednost robe"
                                        m_NRow.Item("Donos") = 0
                                        m_NRow.Item("Opis") = m_FakString
                                        m_NRow.Item("Veza") = ">>>"
                                        _TablicaPrometi.Rows.Add(m_NRow)
                                        m_ProdajaPorezi.Item(DeIt.Key) = 0

                                    End If
                                Next
                        End Select


                        m_IDFaktura = CInt(m_Citac.Item("IDDokument"))

                        m_IDFond = CInt(m_Citac.Item("IDFond"))
                        m_ProdajaNabavnaVrijednost = CDec(m_Citac.Item("NabavaIznos"))

                        m_ProdajaPorezi.Item(CInt(m_Citac.Item("IDPorez"))) = CDec(m_Citac.Item("PorezIznos"))
                        m_FakDatum = CDate(m_Citac.Item("DokumentDatum"))
                        m_FakNumb = CInt(m_Citac.Item("DokumentBroj"))

                        m_DokumentDodatno = m_Citac.Item("DokumentDodatno").ToString
                        m_FakPartner = m_Citac.Item("DokumentPartner").ToString

                    End If

                End If

            End While


            m_Citac.Close()
            m_Citac = Nothing
            ' The last invoice is flushed as at an invoice break. The tax loops here enumerate the
            ' Hashtable directly, since assigning DeIt.Value changes only the entry copy.
            If m_Postoji = True Then
                If IzracunaNabavaRobaNabava = False Then
                    m_NRow = _TablicaPrometi.NewRow
                    m_NRow.Item("IDFond") = m_IDFond
                    m_NRow.Item("Datum") = m_FakDatum
                    m_NRow.Item("VrstaDokument") = 2
                    m_NRow.Item("IDDokument") = m_IDFaktura
                    m_NRow.Item("DokumentBroj") = m_FakNumb
                    m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                    m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                    m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                    If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                    m_NRow.Item("Iznos") = -m_ProdajaNabavnaVrijednost
                    m_NRow.Item("Komentar") = "Plaćanje nabavne vrijednosti robe"
                    m_NRow.Item("Donos") = 0
                    m_NRow.Item("Opis") = m_FakString
                    m_NRow.Item("Veza") = ">>>"
                    _TablicaPrometi.Rows.Add(m_NRow)
                Else
                    m_NRow = _TablicaPrometi.NewRow
                    m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                    m_NRow.Item("Datum") = m_FakDatum
                    m_NRow.Item("VrstaDokument") = 2
                    m_NRow.Item("IDDokument") = m_IDFaktura
                    m_NRow.Item("DokumentBroj") = m_FakNumb
                    m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                    m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                    m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                    If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                    m_NRow.Item("Iznos") = -m_ProdajaNabavnaVrijednost
                    m_NRow.Item("Komentar") = "Plaćanje nabavne vrijednosti robe"
                    m_NRow.Item("Donos") = 0
                    m_NRow.Item("Opis") = m_FakString
                    m_NRow.Item("Veza") = ">>>"
                    _TablicaPrometi.Rows.Add(m_NRow)

                End If
                Select Case IzracunNabavaFondPorez
                    Case 0
                        For Each DeIt As DictionaryEntry In m_ProdajaPorezi
                            If CDec(DeIt.Value) > 0 Then

                                m_NRow = _TablicaPrometi.NewRow
                                m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("IDPorez = " & DeIt.Key.ToString)(0).Item("ID")
                                m_NRow.Item("Datum") = m_FakDatum
                                m_NRow.Item("VrstaDokument") = 2
                                m_NRow.Item("IDDokument") = m_IDFaktura
                                m_NRow.Item("DokumentBroj") = m_FakNumb
                                m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                m_NRow.Item("Iznos") = -CDec(DeIt.Value)
                                m_NRow.Item("Komentar") = "Plaćanje poreza " & kGlavna.TablaPorezi.Select("ID = " & DeIt.Key.ToString)(0).Item("Naziv").ToString & " na nabavnu vrijednost robe"
                                m_NRow.Item("Donos") = 0
                                m_NRow.Item("Opis") = m_FakString
                                m_NRow.Item("Veza") = ">>>"
                                _TablicaPrometi.Rows.Add(m_NRow)
                                DeIt.Value = 0

                            End If
                        Next
                    Case 1

                        For Each DeIt As DictionaryEntry In m_ProdajaPorezi
                            If CDec(DeIt.Value) > 0 Then

                                m_NRow = _TablicaPrometi.NewRow
                                m_NRow.Item("IDFond") = m_IDFond
                                m_NRow.Item("Datum") = m_FakDatum
                                m_NRow.Item("VrstaDokument") = 2
                                m_NRow.Item("IDDokument") = m_IDFaktura
                                m_NRow.Item("DokumentBroj") = m_FakNumb
                                m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                m_NRow.Item("Iznos") = -CDec(DeIt.Value)
                                m_NRow.Item("Komentar") = "Plaćanje poreza " & kGlavna.TablaPorezi.Select("ID = " & DeIt.Key.ToString)(0).Item("Naziv").ToString & " na nabavnu vrijednost robe"
                                m_NRow.Item("Donos") = 0
                                m_NRow.Item("Opis") = m_FakString
                                m_NRow.Item("Veza") = ">>>"
                                _TablicaPrometi.Rows.Add(m_NRow)
                                DeIt.Value = 0

                            End If
                        Next
                    Case 2

                        For Each DeIt As DictionaryEntry In m_ProdajaPorezi
                            If CDec(DeIt.Value) > 0 Then

                                m_NRow = _TablicaPrometi.NewRow
                                m_NRow.Item("IDFond") = kGlavna.TablicaFondovi.Select("Uvjetan = -3")(0).Item("ID")
                                m_NRow.Item("Datum") = m_FakDatum
                                m_NRow.Item("VrstaDokument") = 2
                                m_NRow.Item("IDDokument") = m_IDFaktura
                                m_NRow.Item("DokumentBroj") = m_FakNumb
                                m_NRow.Item("DokumentDatum") = m_NRow.Item("Datum")
                                m_NRow.Item("DokumentDodatno") = m_DokumentDodatno
                                m_FakString = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                                If m_FakPartner.Length > 0 Then m_FakString = m_FakString & ", " & m_FakPartner
                                m_NRow.Item("Iznos") = -CDec(DeIt.Value)
                                m_NRow.Item("Komentar") = "Plaćanje poreza " & kGlavna.TablaPorezi.Select("ID = " & DeIt.Key.ToString)(0).Item("Naziv").ToString
                                m_NRow.Item("Donos") = 0
                                m_NRow.Item("Opis") = m_FakString
                                m_NRow.Item("Veza") = ">>>"
                                _TablicaPrometi.Rows.Add(m_NRow)
                                DeIt.Value = 0

                            End If
                        Next
                End Select

            End If

        Catch ex As Exception
        End Try

    End Function
    'Popunjavam prometie od periodicnih placanja
    Private Function PopuniPeriodicnaPlacanja(dbKomanda As SQLiteCommand) As Boolean


        ' Adds payments recorded on invoices not yet marked paid, from wholesale, retail and
        ' purchase invoices. Every payment goes to the fund with Uvjetan = -1, or to no fund if
        ' there is none. Purchase payouts are negated, as DodajIsplatu books them. UNION drops rows
        ' identical in every column, so two payments on one invoice with the same date and amount
        ' appear once. Errors are shown in a message box.
        Try
            dbKomanda.CommandText = "SELECT NULL, (SELECT ID FROM Fondovi WHERE Uvjetan = -1), FakturePlacanje.Datum,  0, Fakture.ID,  Broj,  Fakture.Datum, BrojDodatno AS DokumentDodatno, FakturePlacanje.Iznos, Naziv AS DokumentPartner  FROM FakturePlacanje INNER JOIN Fakture ON IDFakture = Fakture.ID INNER JOIN Partneri ON Partner = Partneri.ID WHERE storno = 0 AND Placeno = 0 UNION SELECT NULL, (SELECT ID FROM Fondovi WHERE Uvjetan = -1), T1.Datum,  1, T2.ID,  Broj,  T2.Datum, BrojDodatno AS DokumentDodatno, T1.Iznos, Naziv AS DokumentPartner  FROM FaktureMaloPlacanje T1 INNER JOIN FaktureMalo T2 ON IDFakture = T2.ID  INNER JOIN Partneri ON Partner = Partneri.ID WHERE storno = 0 AND Placeno = 0 UNION SELECT NULL, (SELECT ID FROM Fondovi WHERE Uvjetan = -1), UFakturePlacanje.Datum, 2, UFakture.ID,  Broj,  UFakture.Datum, DobavljacBroj AS DokumentDodatno, 0 - UFakturePlacanje.Iznos, Naziv AS DokumentPartner  FROM UFakturePlacanje INNER JOIN UFakture ON IDUFakture = UFakture.ID INNER JOIN Partneri ON Partner = Partneri.ID WHERE storno = 0 AND Placeno = 0 "


            Dim m_NRow As DataRow
            Dim m_FakNaziv As String

            Dim m_Citac As SQLiteDataReader = dbKomanda.ExecuteReader
            Do While m_Citac.Read
                m_NRow = _TablicaPrometi.NewRow
                ' Columns 1 to FieldCount - 2 map by position to IDFond, Datum, VrstaDokument,
                ' IDDokument, DokumentBroj, DokumentDatum, DokumentDodatno and Iznos. The movement
                ' is therefore dated by the payment, while DokumentDatum keeps the invoice date.
                ' The leading NULL leaves ID to the AutoIncrement column, and the last column, the
                ' partner, is read by name instead.
                For K = 1 To m_Citac.FieldCount - 2
                    m_NRow.Item(K) = m_Citac.Item(K)
                Next

                m_FakNaziv = String.Empty
                Select Case CInt(m_NRow.Item("VrstaDokument"))
                    Case -1
                        m_NRow.Item("Opis") = "Slobodan unos - uplata"
                        If m_NRow.Item("IDPrometParent").ToString.Length > 0 Then m_NRow.Item("Veza") = ">>>"
                    Case -2
                        m_NRow.Item("Opis") = "Slobodan unos - isplata"
                        If m_NRow.Item("IDPrometParent").ToString.Length > 0 Then m_NRow.Item("Veza") = ">>>"
                    Case 0, 1
                        ' The description needs a document ID, number and date. If any is missing,
                        ' Opis and Veza stay empty for sales payments.
                        If m_NRow.Item("IDDokument").ToString.Length > 0 AndAlso m_NRow.Item("DokumentBroj").ToString.Length > 0 AndAlso m_NRow.Item("DokumentDatum").ToString.Length > 0 Then
                            m_FakNaziv = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_Citac.Item("DokumentDodatno").ToString)
                            m_FakNaziv = "Račun br." & m_FakNaziv
                            If m_FakNaziv.Length > 0 Then
                                If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                                    m_FakNaziv = m_FakNaziv & " (velepr.)"
                                Else
                                    m_FakNaziv = m_FakNaziv & " (malopr.)"
                                End If
                            End If

                            If m_Citac.Item("DokumentPartner").ToString.Length > 0 Then m_FakNaziv = m_FakNaziv & ", " & m_Citac.Item("DokumentPartner").ToString
                            m_NRow.Item("Opis") = m_FakNaziv
                            m_NRow.Item("Veza") = ">>>"
                        End If
                    Case 2
                        If m_NRow.Item("IDDokument").ToString.Length > 0 AndAlso m_NRow.Item("DokumentBroj").ToString.Length > 0 AndAlso m_NRow.Item("DokumentDatum").ToString.Length > 0 Then
                            m_FakNaziv = "Ulaz. račun br." & Format(m_NRow.Item("DokumentBroj"), "00#") & "/" & Format(m_NRow.Item("DokumentDatum"), "yyyy")

                            If m_Citac.Item("DokumentPartner").ToString.Length > 0 Then m_FakNaziv = m_FakNaziv & ", " & m_Citac.Item("DokumentPartner").ToString
                        End If
                        ' Unlike the sales branch, Opis and Veza are set even when the description
                        ' could not be built, leaving Opis empty.
                        m_NRow.Item("Opis") = m_FakNaziv
                        m_NRow.Item("Veza") = ">>>"

                End Select

                ' Every movement row built in this class gets Donos 0.
                m_NRow.Item("Donos") = 0
                _TablicaPrometi.Rows.Add(m_NRow)
            Loop

            m_Citac.Close()
            m_Citac = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Reloads the stored sales movements (types 0 and 1) from FondoviPrometi with their stored
    ''' IDs. This is used when sales are kept instead of recomputed. The part-payment fund's rows
    ''' are left out, as PopuniPeriodicnaPlacanja rebuilds them. Errors are shown in a message
    ''' box and return False.
    ''' </summary>
    Private Function PopuniTrenutnuProdaju(dbKomanda As SQLiteCommand) As Boolean
        Try

            dbKomanda.CommandText = "SELECT  ID, IDFond, Datum, VrstaDokument, IDDokument, CASE  WHEN VrstaDokument = 0 THEN (SELECT Broj FROM Fakture WHERE ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT Broj FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Broj FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentBroj, CASE  WHEN VrstaDokument = 0 THEN (SELECT Datum FROM Fakture WHERE ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT Datum FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Datum FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentDatum, CASE  WHEN VrstaDokument = 0 THEN (SELECT BrojDodatno FROM Fakture WHERE ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT BrojDodatno FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT DobavljacBroj FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentDodatno, Iznos, Komentar, 0 AS Donos , IDPrometParent, CASE  WHEN VrstaDokument = 0 THEN (SELECT Naziv FROM Fakture INNER JOIN Partneri ON Fakture.Partner = Partneri.Naziv WHERE Fakture.ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT Naziv FROM FaktureMalo INNER JOIN Partneri ON FaktureMalo.Partner = Partneri.Naziv WHERE FaktureMalo.ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Naziv FROM UFakture INNER JOIN Partneri ON UFakture.Partner = Partneri.Naziv WHERE UFakture.ID = IDDokument) ELSE NULL END AS DokumentPartner FROM FondoviPrometi WHERE VrstaDokument IN (0,1) AND IDFond IS NOT (SELECT ID FROM Fondovi WHERE Uvjetan = -1)"

            Dim m_NRow As DataRow
            Dim m_FakNaziv As String

            Dim m_Citac As SQLiteDataReader = dbKomanda.ExecuteReader
            Do While m_Citac.Read
                m_NRow = _TablicaPrometi.NewRow
                ' Columns 0 to FieldCount - 2 map by position, ID through IDPrometParent, so the
                ' stored ID and parent link are kept and the trailing DokumentPartner is not
                ' copied. DajIDPrometiFondovi has already seeded new IDs above these.
                For K = 0 To m_Citac.FieldCount - 2
                    m_NRow.Item(K) = m_Citac.Item(K)
                Next
                ' A movement whose invoice no longer exists gets a null DokumentBroj from the
                ' subquery, so CInt throws. The message box then shows the error, and rows read so
                ' far stay in the table.
                m_FakNaziv = DajBrojRacuna(0, CInt(m_NRow.Item("DokumentBroj")), CDate(m_NRow.Item("DokumentDatum")), m_Citac.Item("DokumentDodatno").ToString)
                m_FakNaziv = "Račun br." & m_FakNaziv
                If CInt(m_NRow.Item("VrstaDokument")) = 0 Then
                    m_FakNaziv = m_FakNaziv & " (veleprodaja)"
                Else
                    m_FakNaziv = m_FakNaziv & " (maloprodaja)"
                End If
                m_NRow.Item("Opis") = m_FakNaziv


                _TablicaPrometi.Rows.Add(m_NRow)
            Loop

            m_Citac.Close()
            m_Citac = Nothing
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reloads the manual entries (VrstaDokument below 0) saved in FondoviPrometi, keeping their
    ''' stored IDs, parent links and comments, and labels each by kind. Errors show a message box
    ''' and return False.
    ''' </summary>
    Private Function PopuniSlobodneUnose(dbKomanda As SQLiteCommand) As Boolean


        Try

            dbKomanda.CommandText = "SELECT  ID, IDFond, Datum, VrstaDokument, IDDokument, CASE  WHEN VrstaDokument = 0 THEN (SELECT Broj FROM Fakture WHERE ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT Broj FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Broj FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentBroj, CASE  WHEN VrstaDokument = 0 THEN (SELECT Datum FROM Fakture WHERE ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT Datum FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Datum FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentDatum, CASE  WHEN VrstaDokument = 0 THEN (SELECT BrojDodatno FROM Fakture WHERE ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT BrojDodatno FROM FaktureMalo WHERE ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT DobavljacBroj FROM UFakture WHERE ID = IDDokument) ELSE NULL END AS DokumentDodatno, Iznos, Komentar, 0 AS Donos , IDPrometParent, CASE  WHEN VrstaDokument = 0 THEN (SELECT Naziv FROM Fakture INNER JOIN Partneri ON Fakture.Partner = Partneri.Naziv WHERE Fakture.ID = IDDokument) WHEN VrstaDokument = 1 THEN (SELECT Naziv FROM FaktureMalo INNER JOIN Partneri ON FaktureMalo.Partner = Partneri.Naziv WHERE FaktureMalo.ID = IDDokument) WHEN VrstaDokument = 2 THEN (SELECT Naziv FROM UFakture INNER JOIN Partneri ON UFakture.Partner = Partneri.Naziv WHERE UFakture.ID = IDDokument) ELSE NULL END AS DokumentPartner FROM FondoviPrometi WHERE VrstaDokument < 0"

            Dim m_NRow As DataRow
            Dim m_FakNaziv As String

            Dim m_Citac As SQLiteDataReader = dbKomanda.ExecuteReader
            Do While m_Citac.Read
                m_NRow = _TablicaPrometi.NewRow
                ' Same positional copy as PopuniTrenutnuProdaju, ID through IDPrometParent.
                For K = 0 To m_Citac.FieldCount - 2
                    m_NRow.Item(K) = m_Citac.Item(K)
                Next
                m_FakNaziv = String.Empty
                Select Case CInt(m_NRow.Item("VrstaDokument"))
                    Case -1
                        m_NRow.Item("Opis") = "Slobodan unos - uplata"
                        ' Veza ">>>" marks an entry that has a parent movement.
                        If m_NRow.Item("IDPrometParent").ToString.Length > 0 Then m_NRow.Item("Veza") = ">>>"
                    Case -2
                        m_NRow.Item("Opis") = "Slobodan unos - isplata"
                        If m_NRow.Item("IDPrometParent").ToString.Length > 0 Then m_NRow.Item("Veza") = ">>>"
                End Select

                _TablicaPrometi.Rows.Add(m_NRow)
            Loop

            m_Citac.Close()
            m_Citac = Nothing
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the movement and intervention tables and the two selector lists. Column order
    ''' matters, because the loaders copy reader columns into these tables by position. The
    ''' constructor calls it before any other member touches the tables.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaPrometi = New DataTable("Prometi")
        With _TablicaPrometi.Columns
            .Add("ID", GetType(Integer))
            ' Seed 1 holds only until PopuniPromete reseeds from the largest stored ID.
            .Item("ID").AutoIncrementSeed = 1
            .Item("ID").AutoIncrement = True
            .Add("IDFond", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("VrstaDokument", GetType(Integer))
            .Add("IDDokument", GetType(Integer))
            .Add("DokumentBroj", GetType(Integer))
            .Add("DokumentDatum", GetType(Date))
            .Add("DokumentDodatno", GetType(String))
            .Add("Iznos", GetType(Decimal))
            .Add("Komentar", GetType(String))
            .Add("Donos", GetType(Integer))
            .Add("IDPrometParent", GetType(Integer))
            .Add("Opis", GetType(String))
            .Add("Veza", GetType(String))
        End With
        ' From here on, every row added or changed outside loading recomputes the figures. This is
        ' how movements added by IntervencijaSrediRedak refresh them.
        AddHandler _TablicaPrometi.RowChanged, AddressOf Tabla_RowChanged

        _TablicaIntervencije = New DataTable("Intervencije")
        With _TablicaIntervencije.Columns
            .Add("ID", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("NazivArtikal", GetType(String))
            .Add("IDDokument", GetType(Integer))
            .Add("DokumentBroj", GetType(Integer))
            .Add("DokumentDatum", GetType(Date))
            .Add("DokumentDodatno", GetType(String))
            .Add("DokumentPartner", GetType(String))
            .Add("IDPorez", GetType(Integer))
            .Add("IDPorezFond", GetType(Integer))
            .Add("PorezIznos", GetType(Decimal))
            .Add("IDFond", GetType(Integer))
            .Add("NabavaIznos", GetType(Decimal))
            .Add("IDPrometPorez", GetType(Integer))
            .Add("FondPorezNaziv", GetType(String))
            .Add("FondNabavaNaziv", GetType(String))
            .Add("Opis", GetType(String))
        End With

        _IntervencijePrikazTablica = New DataTable("IntervencijePrikaz")
        With _IntervencijePrikazTablica.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' IDs are the values IntervencijaFilter interprets: -1 no filter, 0 open, 1 closed.
        _IntervencijePrikazTablica.Rows.Add(-1, "Sve stavke")
        _IntervencijePrikazTablica.Rows.Add(0, "Otvorene stavke")
        _IntervencijePrikazTablica.Rows.Add(1, "Zatvorene stavke")


        _TablicaVrstaDokument = New DataTable("VrstaPrometa")
        With _TablicaVrstaDokument.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' IDs are the VrstaDokument values FilterString interprets: -1 all, 0 deposits, 1 payouts.
        _TablicaVrstaDokument.Rows.Add(-1, "Svi prometi")
        _TablicaVrstaDokument.Rows.Add(0, "Uplate")
        _TablicaVrstaDokument.Rows.Add(1, "Isplate")


    End Function

    'Varijabli potrebiti za spremanje u bazu podataka
    Private _IntervencijaPotrebna As Boolean
    ''' <summary>
    ''' Defaults choose a full recompute of sales and purchases, with tax mode 0 and purchase value
    ''' summed per whole invoice.
    ''' </summary>
    Private _IzracunProdaja As Boolean = True
    Private _IzracunProdajaOstavi As Boolean = True
    Private _IzracunSlobodniUnosOstavi As Boolean = True
    Private _IzracunNabava As Boolean = True
    Private _IzracunNabavaFondPorez As Integer
    Private _IzracunaNabavaRobaNabava As Boolean = True
    Private _TablicaIntervencije As DataTable
    ''' <summary>
    ''' -1 starts the intervention view unfiltered.
    ''' </summary>
    Private _IntervencijePrikaz As Integer = -1
    Private _IntervencijePrikazTablica As DataTable
    Private _IntervencijePrikazFondString As String = "Svi"
    Private _TablicaPrometi As DataTable
    Private _SelektiraniFond As Integer = -1
    Private _StanjeFonda As Decimal
    Private _VrstaDokument As Integer = -1
    Private _DatumOd As Date
    Private _DatumDo As Date
    Private _FondoviStanje As Decimal


    Private _TablicaVrstaDokument As DataTable

    ''' <summary>
    ''' All three document-type switches start on, so FilterString initially includes every type.
    ''' </summary>
    Private _FilterVrstaDokumentUlazni As Boolean = True
    Private _FilterVrstaDokumentIzlazni As Boolean = True
    Private _FilterVrstaDokumentSlobodniUnos As Boolean = True
    ''' <summary>
    ''' Starts True, so a new instance reports that the options differ from its still empty tables.
    ''' </summary>
    Private _OpcijaPromijenjena As Boolean = True
    Private _PrometiUplateSUM As Decimal
    Private _PrometiUplateMAX As Decimal
    Private _PrometiUplateMIN As Decimal
    Private _PrometiUplateAVG As Decimal
    Private _PrometiIsplateSUM As Decimal
    Private _PrometiIsplateMAX As Decimal
    Private _PrometiIsplateMIN As Decimal
    Private _PrometiIsplateAVG As Decimal

#Region "PROGRES"
    ''' <summary>
    ''' The progress properties are driven by SpremiFondove for a bound progress display.
    ''' </summary>
    Public Property ProgresVisible As Boolean
        Get
            Return _ProgresVisible
        End Get
        Set(value As Boolean)
            _ProgresVisible = value
            NotifyPropertyChanged("ProgresVisible")
        End Set
    End Property
    Public Property TrenutniProgres As Integer
        Get
            Return _TrenutniProgres
        End Get
        Set(value As Integer)
            _TrenutniProgres = value
            NotifyPropertyChanged("TrenutniProgres")
        End Set
    End Property
    Public Property ProgresMaximum As Integer
        Get
            Return _ProgresMaximum
        End Get
        Set(value As Integer)
            _ProgresMaximum = value
            NotifyPropertyChanged("ProgresMaximum")
        End Set
    End Property
    Public Property ProgresOpis As String
        Get
            Return _ProgresOpis
        End Get
        Set(value As String)
            _ProgresOpis = value
            NotifyPropertyChanged("ProgresOpis")
        End Set
    End Property

    Private _ProgresVisible As Boolean
    Private _TrenutniProgres As Integer
    Private _ProgresMaximum As Integer
    Private _ProgresOpis As String
#End Region

    ''' <summary>
    ''' Replaces the stored fund movements with the in-memory table. One transaction deletes every
    ''' FondoviPrometi row and inserts each movement with its in-memory ID and parent link. Only the
    ''' eight stored columns are written; descriptions and document details are rebuilt on reload.
    ''' The result is True only if every statement succeeded, and the Finally commits or rolls back
    ''' on that result, so a failed save leaves the previous rows in place.
    ''' </summary>
    Public Function SpremiFondove() As Boolean

        Using m_Konekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim m_Transakcija As SQLiteTransaction = Nothing
            Try
                ProgresVisible = True
                ' One step for the delete plus one per row, matching the increments below.
                ProgresMaximum = _TablicaPrometi.Rows.Count + 1
                TrenutniProgres = 0
                ProgresOpis = "Brišem trenutne promete po fondovima u bazi podataka"

                m_Konekcija.Open()
                m_Transakcija = m_Konekcija.BeginTransaction
                Dim m_dbKomanda As New SQLiteCommand("DELETE FROM FondoviPrometi", m_Konekcija)
                ' The same command is reused for the inserts, so attaching the transaction once
                ' covers every statement.
                m_dbKomanda.Transaction = m_Transakcija
                m_dbKomanda.ExecuteNonQuery()
                TrenutniProgres += 1

                ProgresOpis = "Spremam promete po fondovima u bazu podataka"

                m_dbKomanda.CommandText = "INSERT INTO FondoviPrometi(ID, IDFond, IDDokument, VrstaDokument, Datum, Iznos, Komentar, IDPrometParent) VALUES (@ID, @IDFond, @IDDokument, @VrstaDokument, @Datum, @Iznos, @Komentar, @IDPrometParent)"
                ' Parameters are declared once; only their values change per row.
                With m_dbKomanda.Parameters
                    .Add("@ID", DbType.Int32)
                    .Add("@IDFond", DbType.Int32)
                    .Add("@IDDokument", DbType.Int32)
                    .Add("@VrstaDokument", DbType.Int32)
                    .Add("@Datum", DbType.DateTime)
                    .Add("@Iznos", DbType.Decimal)
                    .Add("@Komentar", DbType.String)
                    .Add("@IDPrometParent", DbType.Int32)
                End With
                For K = 0 To _TablicaPrometi.Rows.Count - 1
                    With m_dbKomanda.Parameters
                        .Item("@ID").Value = _TablicaPrometi.Rows(K).Item("ID")
                        .Item("@IDFond").Value = _TablicaPrometi.Rows(K).Item("IDFond")
                        .Item("@IDDokument").Value = _TablicaPrometi.Rows(K).Item("IDDokument")

                        .Item("@VrstaDokument").Value = _TablicaPrometi.Rows(K).Item("VrstaDokument")
                        .Item("@Datum").Value = _TablicaPrometi.Rows(K).Item("Datum")
                        .Item("@Iznos").Value = _TablicaPrometi.Rows(K).Item("Iznos")
                        .Item("@Komentar").Value = _TablicaPrometi.Rows(K).Item("Komentar")
                        ' A movement without a parent passes its DBNull through, which stores
                        ' NULL.
                        .Item("@IDPrometParent").Value = _TablicaPrometi.Rows(K).Item("IDPrometParent")
                    End With
                    m_dbKomanda.ExecuteNonQuery()
                    TrenutniProgres += 1
                Next
                SpremiFondove = True
            Catch ex As Exception
                SpremiFondove = False
            Finally
                ' m_Transakcija is Nothing only when the failure came before BeginTransaction.
                ' Then there is nothing to end, and the function returns False.
                If m_Transakcija IsNot Nothing Then
                    If SpremiFondove = True Then
                        m_Transakcija.Commit()
                        ProgresOpis = "Gotovo"
                    Else
                        m_Transakcija.Rollback()
                    End If

                End If
            End Try

        End Using
    End Function

    ''' <summary>
    ''' Builds the tables first, since every property and loader works on them. It then sets the
    ''' default range from the first day of the current year to the end of today.
    ''' </summary>
    Public Sub New()

        InicijalizirajTablice()

        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _TablicaPrometi.Dispose()
                _IntervencijePrikazTablica.Dispose()
                _TablicaIntervencije.Dispose()
            End If
            _TablicaPrometi = Nothing
            _IntervencijePrikazTablica = Nothing
            _TablicaIntervencije = Nothing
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
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given name. Every notifying setter passes its own property
    ''' name as a literal, so renaming a property means updating its string too.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub


End Class
