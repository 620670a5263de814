' Lists installment sales or periodic records, chosen by SelektiranaManipulacija, in
' TablaDokumenti, and loads the selected record's schedule into TablaRate and its items into
' TablaArtikli. Mode 0 reads ProdajaRate with its Rate rows; any other mode reads Periodicni with
' PeriodicniIzvrseno. Setting SelektiraniID calls PopuniSelektiraniID to load one record. Later
' edits to schedule options go through property setters, which recompute the unexecuted rows and
' set OpcijaPromijenjena. SpremiPromijeneRate or SpremiPromijenePeriodicni writes the record back
' in one SQLite transaction. The shared _mjenjam flag is True during loads and recalculations, so
' setters then skip reloads, recalculation and change marking; the constructor must build the
' tables before the first PopuniDokumente.
Imports System.ComponentModel
Imports System.Data.SQLite

Public Class PeriodicniDokuemnti
    Implements INotifyPropertyChanged, IDisposable

#Region "Proeprties"
    ''' <summary>
    ''' Date filter choice used by PopuniDokumente: 0 compares the record's own Datum with the
    ''' range, any other value compares the latest executed date (MAX DatumIzvrsen or MAX
    ''' PeriodicniIzvrseno.Datum), so records with nothing executed drop out.
    ''' </summary>
    Private _OpcijaFilterDatum As Byte
    Public Property OpcijaFilterDatum As Byte
        Get
            Return _OpcijaFilterDatum
        End Get
        Set(value As Byte)
            _OpcijaFilterDatum = value
            ' Reloads the list on every assignment, even when the value is unchanged or _mjenjam
            ' is set, and the reload clears the current selection field.
            PopuniDokumente()
        End Set
    End Property

    Private _PanelEnabled As Boolean
    ''' <summary>
    ''' The assigned value is not used: the stored value is True only when _SelektiraniID &gt; -1.
    ''' Assigning True after the selection is reset to -1 therefore disables the panel, and
    ''' PropertyChanged is raised on every assignment.
    ''' </summary>
    Public Property PanelEnabled As Boolean
        Get
            Return _PanelEnabled
        End Get
        Set(value As Boolean)
            'Nakon manipulacije
            _PanelEnabled = If(_SelektiraniID > -1, True, False)
            NotifyPropertyChanged("PanelEnabled")
        End Set
    End Property
    Private _OpcijaPromijenjena As Boolean
    ''' <summary>
    ''' Change flag for the selected record. Option setters raise it only when _mjenjam is False,
    ''' and the SelektiraniID and SelektiranaManipulacija setters reset it after a load.
    ''' </summary>
    Public Property OpcijaPromijenjena As Boolean
        'Property koji se mjenjao samo u ovom equals obliku u stvarnom
        'hocu evidentirati i da je PERIODIKA promijenjena, tako da prilikom
        'zavrsetka dokumenta i s ovog ekrana mogu spremiti
        Get
            Return _OpcijaPromijenjena
        End Get
        Set(value As Boolean)
            _OpcijaPromijenjena = value
            NotifyPropertyChanged("OpcijaPromijenjena")
        End Set
    End Property
    ''' <summary>
    ''' Result rows of PopuniDokumente, one per record, with the columns defined in
    ''' InicijalizirajTablicu.
    ''' </summary>
    Private _TablaDokumenti As DataTable
    Private _TablaArtikli As DataTable
    ''' <summary>
    ''' Exposes the items table built in InicijalizirajTablicu. The setter stores nothing, and
    ''' _TablaArtikli is assigned nowhere else, so this property returns that same table.
    ''' </summary>
    Public Property TablicaArtikli As DataTable
        Get
            Return _TablaArtikli
        End Get
        Set(value As DataTable)

        End Set
    End Property
    ''' <summary>
    ''' Schedule rows of the selected record. In mode 0 they are Rate rows. Otherwise they are
    ''' PeriodicniIzvrseno rows, possibly preceded by a placeholder row.
    ''' </summary>
    Private _TablaRate As DataTable

    Private _DatumOd As Date
    Private _DatumDo As Date
    Private _IDPartner As Integer = -1
    ''' <summary>
    ''' _StariDatumOd and _StariDatumDo hold the dates last used for a reload, so the DatumOd and
    ''' DatumDo setters query again only when a value really changes.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date
    Private _StariIDPartner As Integer = -1
    ''' <summary>
    ''' 0 means ProdajaRate/Rate mode; any other value means Periodicni/PeriodicniIzvrseno mode in
    ''' every query and save below.
    ''' </summary>
    Private _SelektiranaManipulacija As Integer
    Private _MjenjamRate As Boolean
    ''' <summary>
    ''' Rule for the next scheduled date: 0 or 3 is monthly on day _SvakogDatumaUMjesecu, 1 is every
    ''' _SvakihBrojDana units of _SvakihBrojDanaValuta, and 2 is the n-th weekday of the next month
    ''' (DajDatumDanaUMjesecu). Other values leave dates unchanged.
    ''' </summary>
    Private _OpcijaRate As Integer
    Private _BoolArtikalNaziv As Boolean
    ''' <summary>
    ''' Holds the TrenutniStatus column. After a successful save it is copied into the Status cell
    ''' of the matching list row.
    ''' </summary>
    Private _Status As Integer
    ''' <summary>
    ''' -1 means no record is selected. PanelEnabled and SpremiPromijeneRate both test for &gt; -1.
    ''' </summary>
    Private _SelektiraniID As Integer = -1

    Private _BrojRata As Integer = 12
    Private _MinBrojRata As Integer = 0

    Private _UkupnoIznosRacuna As Decimal
    ''' <summary>
    ''' Day of the month used by schedule options 0 and 3. It must be a valid day of each target
    ''' month, or the Date constructor in OpcijaDatumaPromijenjena throws.
    ''' </summary>
    Private _SvakogDatumaUMjesecu As Integer = 0
    Private _SvakihBrojDana As Integer = 30
    ''' <summary>
    ''' Unit for _SvakihBrojDana: 0 days, 1 weeks (times 7), 2 months, 3 years. Any other value
    ''' leaves the date unchanged.
    ''' </summary>
    Private _SvakihBrojDanaValuta As Integer = -1
    ''' <summary>
    ''' Zero-based occurrence of the weekday within the month (0 is the first), paired with
    ''' _SvakogDanaUMjesecuDan, where 0 to 4 is Monday to Friday.
    ''' </summary>
    Private _SvakogDanaUMjesecuKoji As Integer = -1
    Private _SvakogDanaUMjesecuDan As Integer = -1
    Private _IznosProdajeRate As Decimal
    ''' <summary>
    ''' Starts from bOpcijeTvrtka.DodajUArtikalNazivTekst when the object is created, and is
    ''' replaced by DodatniTekstArtikli from the loaded record when that column is not null.
    ''' </summary>
    Private _DodatniTekstArtikli As String = bOpcijeTvrtka.DodajUArtikalNazivTekst
    ''' <summary>
    ''' Re-entrancy guard shared by all setters. While it is True, setters store values without
    ''' reloading, recomputing dates or marking changes, and the items RowChanged handler clears the
    ''' items flag.
    ''' </summary>
    Private _mjenjam As Boolean
    ''' <summary>
    ''' Saved as Periodicni.DatumDo. Loading overwrites it only when the stored column is not null.
    ''' </summary>
    Private _DatumTrajanjeDo As Date = Date.MaxValue

    Private _OpcijaZavrsetak As Integer
    ''' <summary>
    ''' Saved as Periodicni.BrojIzvrsiti. Only the periodic save writes it.
    ''' </summary>
    Private _BrojPutaIzvrsiti As Integer = 12
    ''' <summary>
    ''' Public so callers can set several values without the setters reacting.
    ''' m_TablaArtikli_RowChanged also reads it to tell user edits from loading.
    ''' </summary>
    Public Property Mjenjam As Boolean
        Get
            Return _mjenjam
        End Get
        Set(value As Boolean)
            _mjenjam = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the id, updates PanelEnabled, then loads the record under _mjenjam so the option
    ''' setters it calls do not recompute or mark changes. If _mjenjam is already True, only the id
    ''' is stored. OpcijaPromijenjena is cleared in both cases.
    ''' </summary>
    Public Property SelektiraniID As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(value As Integer)
            _SelektiraniID = value
            PanelEnabled = True
            ' Setting -1 still runs PopuniSelektiraniID. That clears both detail tables and the
            ' options, and the queries for id -1 return no rows.
            If Not _mjenjam Then
                _mjenjam = True
                PopuniSelektiraniID()
                _mjenjam = False
            End If
            OpcijaPromijenjena = False
        End Set
    End Property

    ''' <summary>
    ''' Switching mode first rebuilds the list with the new queries, then deselects. The order
    ''' matters: PopuniDokumente ends with _mjenjam False, so SelektiraniID = -1 really runs
    ''' PopuniSelektiraniID and empties the detail tables.
    ''' </summary>
    Public Property SelektiranaManipulacija As Integer
        Get
            Return _SelektiranaManipulacija
        End Get
        Set(value As Integer)
            _SelektiranaManipulacija = value
            If Not _mjenjam Then
                PopuniDokumente()
                SelektiraniID = -1
            End If
            OpcijaPromijenjena = False
        End Set
    End Property
    Public Property DatumOd As Date
        Get
            Return _DatumOd
        End Get
        Set(value As Date)
            _DatumOd = value
            ' Assigning the same date twice queries only once, because _StariDatumOd is updated
            ' only when a reload happens. Assignments made while _mjenjam is True change the value
            ' without reloading or updating _StariDatumOd.
            If Not _mjenjam And _StariDatumOd <> _DatumOd Then
                _StariDatumOd = _DatumOd
                PopuniDokumente()
            End If

        End Set
    End Property
    Public Property DatumDo As Date
        Get
            Return _DatumDo
        End Get
        Set(value As Date)
            _DatumDo = value
            ' Same rule as DatumOd: a reload happens only when the new value differs from
            ' _StariDatumDo and _mjenjam is False.
            If Not _mjenjam And _StariDatumDo <> _DatumDo Then
                _StariDatumDo = _DatumDo
                PopuniDokumente()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Does not reload. A value above -1 adds an IDPartner condition on the next PopuniDokumente,
    ''' and -1 removes it.
    ''' </summary>
    Public Property PartnerID As Integer
        Get
            Return _IDPartner
        End Get
        Set(value As Integer)
            _IDPartner = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the value; nothing else in this class reads _StariIDPartner.
    ''' </summary>
    Public Property StariPartnerID As Integer
        Get
            Return _StariIDPartner
        End Get
        Set(value As Integer)
            _StariIDPartner = value
        End Set
    End Property

    ''' <summary>
    ''' Picks one of four statements (mode times date filter option), adds the optional partner
    ''' condition and fills _TablaDokumenti row by row. It returns the default Byte value, and any
    ''' exception stops reading silently.
    ''' </summary>
    Public Function PopuniDokumente() As Byte
        Using konekcija = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                konekcija.Open()
                ' The field is set, not the property, so clearing the selection here does not
                ' trigger a detail load.
                _SelektiraniID = -1
                _mjenjam = True
                ' BeginLoadData suspends notifications, indexes and constraints while the table is
                ' emptied and refilled. EndLoadData in Finally restores them.
                _TablaDokumenti.BeginLoadData()
                _TablaDokumenti.Rows.Clear()
                Dim naredba As String = String.Empty
                If _SelektiranaManipulacija = 0 Then
                    If _OpcijaFilterDatum = 0 Then
                        ' The LEFT OUTER JOIN with Rate gives one row per rate, so the GROUP BY
                        ' added below is what reduces the result to one row per ProdajaRate.ID.
                        ' The subqueries sum and take the latest date only over rates with both a
                        ' document and an execution date.
                        naredba = "SELECT ProdajaRate.ID, Datum, Naziv, (SELECT SUM(Rate.Iznos) FROM Rate WHERE IDProdajaRate = ProdajaRate.ID AND IDDokument IS NOT NULL AND DatumIzvrsen IS NOT NULL) AS NaplaceniIznos, RateOsnovni.Sveukupno, TrenutniStatus, (SELECT MAX(DatumIzvrsen) FROM Rate WHERE IDProdajaRate = ProdajaRate.ID AND IDDokument IS NOT NULL AND DatumIzvrsen IS NOT NULL) AS ZadnjiDatum FROM ProdajaRate INNER JOIN RateOsnovni ON ProdajaRate.ID = RateOsnovni.IDProdajaRate INNER JOIN Partneri ON IDPartner = Partneri.ID  LEFT OUTER JOIN Rate ON ProdajaRate.ID = Rate.IDProdajaRate WHERE Datum  >= @DatumOd AND Datum <= @DatumDo"
                    Else
                        ' A sale with no executed rate gives a NULL maximum; both comparisons are
                        ' then not true, so the sale is left out under this filter.
                        naredba = "SELECT ProdajaRate.ID, Datum, Naziv, (SELECT SUM(Rate.Iznos) FROM Rate WHERE IDProdajaRate = ProdajaRate.ID AND IDDokument IS NOT NULL AND DatumIzvrsen IS NOT NULL) AS NaplaceniIznos, RateOsnovni.Sveukupno, TrenutniStatus, (SELECT MAX(DatumIzvrsen) FROM Rate WHERE IDProdajaRate = ProdajaRate.ID AND IDDokument IS NOT NULL AND DatumIzvrsen IS NOT NULL) AS ZadnjiDatum FROM ProdajaRate INNER JOIN RateOsnovni ON ProdajaRate.ID = RateOsnovni.IDProdajaRate INNER JOIN Partneri ON IDPartner = Partneri.ID  LEFT OUTER JOIN Rate ON ProdajaRate.ID = Rate.IDProdajaRate WHERE  (SELECT MAX(DatumIzvrsen) FROM Rate WHERE IDProdajaRate = ProdajaRate.ID AND DatumIzvrsen IS NOT NULL) >= @DatumOd AND  (SELECT MAX(DatumIzvrsen) FROM Rate WHERE IDProdajaRate = ProdajaRate.ID AND DatumIzvrsen IS NOT NULL) <= @DatumDo"
                    End If

                    ' Appended before GROUP BY because the WHERE clause must come before grouping.
                    ' The value is bound as @IDPartner below.
                    If _IDPartner > -1 Then
                        naredba &= " AND IDPartner=@IDPartner"
                    End If
                    naredba &= " GROUP BY ProdajaRate.ID, Datum, Naziv, RateOsnovni.Sveukupno order by Datum"
                Else
                    If _OpcijaFilterDatum = 0 Then
                        ' Columns 3 and 4 are unnamed sums of Sveukupno over wholesale
                        ' (VrstaDokumenta 1) and retail (VrstaDokumenta 2) documents linked
                        ' through PeriodicniIzvrseno, so the reader accesses them by ordinal.
                        naredba = "SELECT Periodicni.ID, Periodicni.Datum, Naziv,(SELECT SUM(Sveukupno) FROM Fakture WHERE ID IN (SELECT IDDokument FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID AND VrstaDokumenta =1)), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE ID IN (SELECT IDDokument FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID AND VrstaDokumenta =2)), TrenutniStatus, (SELECT MAX(Datum) FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID) AS ZadnjiDatum FROM Periodicni INNER JOIN PeriodOsnovni ON PeriodOsnovni.IDPeriod = Periodicni.ID INNER JOIN Partneri ON IDPartner = Partneri.ID WHERE Periodicni.Datum >= @DatumOd AND Periodicni.Datum <= @DatumDo"
                    Else
                        ' Uses the latest PeriodicniIzvrseno date. Records that were never
                        ' executed have a NULL maximum and are excluded.
                        naredba = "SELECT Periodicni.ID, Periodicni.Datum, Naziv,(SELECT SUM(Sveukupno) FROM Fakture WHERE ID IN (SELECT IDDokument FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID AND VrstaDokumenta =1)), (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE ID IN (SELECT IDDokument FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID AND VrstaDokumenta =2)), TrenutniStatus, (SELECT MAX(Datum) FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID) AS ZadnjiDatum FROM Periodicni INNER JOIN PeriodOsnovni ON PeriodOsnovni.IDPeriod = Periodicni.ID INNER JOIN Partneri ON IDPartner = Partneri.ID WHERE (SELECT MAX(Datum) FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID) >= @DatumOd AND (SELECT MAX(Datum) FROM PeriodicniIzvrseno WHERE IDPeriodicni = Periodicni.ID) <= @DatumDo"
                    End If

                    If _IDPartner > -1 Then
                        naredba &= " AND IDPartner=@IDPartner"
                    End If
                    naredba &= " GROUP BY Periodicni.ID, Periodicni.Datum, Naziv, TrenutniStatus ORDER BY Periodicni.Datum"
                End If

                Dim cmd As New SQLiteCommand(naredba, konekcija)
                ' The range covers whole days, from midnight of DatumOd to 23:59:59 of DatumDo.
                ' The comparisons are inclusive, so a value exactly on either bound is included.
                cmd.Parameters.AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                cmd.Parameters.AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                ' The parameter is added only when the statement contains @IDPartner, matching the
                ' condition used when building the text.
                If _IDPartner > -1 Then
                    cmd.Parameters.AddWithValue("@IDPartner", _IDPartner)
                End If
                ' CloseConnection closes the connection together with the reader; the Using block
                ' also disposes it afterwards.
                Dim citac As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Dim red As DataRow = Nothing
                With citac
                    While .Read
                        red = _TablaDokumenti.NewRow
                        ' Ordinals follow the SELECT list, which begins with ID, Datum and Naziv
                        ' in all four statements.
                        red("ID") = .Item(0)
                        red("Datum") = .Item(1)
                        red("Kupac") = .Item(2)
                        If _SelektiranaManipulacija = 0 Then
                            ' In mode 0 a NULL sum or date is copied as DBNull. The target columns
                            ' allow null.
                            red("NaplaceniIznos") = .Item(3)
                            red("IznosUkupno") = .Item(4)
                            red("Status") = .Item(5)
                            red("ZadnjiDatum") = .Item("ZadnjiDatum")
                        Else
                            ' The two document sums are added, with NULL counted as 0. For
                            ' example, wholesale 100 and retail NULL gives 100. That total goes
                            ' into both NaplaceniIznos and IznosUkupno.
                            Dim multicount As Decimal = 0
                            If Not .IsDBNull(3) Then
                                multicount = CType(.Item(3), Decimal)
                            End If
                            If Not .IsDBNull(4) Then
                                multicount += CType(.Item(4), Decimal)
                            End If
                            red("NaplaceniIznos") = multicount
                            red("IznosUkupno") = multicount
                            red("Status") = .Item(5)
                            red("ZadnjiDatum") = .Item("ZadnjiDatum")
                        End If
                        _TablaDokumenti.Rows.Add(red)
                    End While
                    .Close()
                End With
                citac = Nothing
            Catch ex As Exception
            Finally
                ' Finally runs even after a swallowed exception, so the table keeps whatever rows
                ' were read before the failure. AcceptChanges marks all of them Unchanged, and
                ' _mjenjam is released.
                _TablaDokumenti.EndLoadData()
                _mjenjam = False
                _TablaDokumenti.AcceptChanges()

            End Try
        End Using
    End Function

    ''' <summary>
    ''' Creates the three tables once. This must run before PopuniDokumente or PopuniSelektiraniID,
    ''' which both use these fields without checking for Nothing.
    ''' </summary>
    Private Function InicijalizirajTablicu() As Byte
        _TablaDokumenti = New DataTable("TablaDokumenti")
        With _TablaDokumenti.Columns
            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Kupac", GetType(String))
            ' NaplaceniIznos and IznosUkupno are Decimal. The periodic branch writes a Decimal
            ' total, and mode 0 copies the sums as read.
            .Add("NaplaceniIznos", GetType(Decimal))
            .Add("IznosUkupno", GetType(Decimal))
            .Add("Status", GetType(Integer))
            .Add("ZadnjiDatum", GetType(Date))
        End With

        ' Opis is display text built while loading from the linked document's number and date. It
        ' is never saved.
        _TablaRate = New DataTable("TablaRate")
        With _TablaRate.Columns
            .Add("ID", GetType(Integer))
            .Add("Rata", GetType(Integer))
            .Add("DatumZadan", GetType(Date))
            .Add("DatumIzvrsen", GetType(Date))
            .Add("IDDokument", GetType(Integer))
            .Add("VrstaDokumenta", GetType(Integer))
            .Add("Iznos", GetType(Decimal))
            .Add("Opis", GetType(String))
            .Add("DatumDokumenta", GetType(Date))
        End With


        ' In mode 0, PopuniSelektiraniID copies reader fields into this table by ordinal. The 15
        ' columns below must therefore stay in the same order as that query's 15 selected
        ' expressions.
        _TablaArtikli = New DataTable("Artikli")
        With _TablaArtikli.Columns
            .Add("ID", GetType(Integer))
            .Add("IDArtikal", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("DodatniTekst", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("NabCijena", GetType(Decimal))
            .Add("RabatPosto", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("PorezIznos", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            ' Rows added without rbr get the next number automatically. Loaded rows set rbr
            ' explicitly, and the save inserts rows sorted by it.
            .Item("rbr").AutoIncrement = True
            .Item("rbr").AutoIncrementStep = 1
            .Add("artikal", GetType(Integer))


            ' These columns reject null. Adding a row whose item lookup returned NULL (for example
            ' an unknown IDArtikal) throws, and PopuniSelektiraniID then clears everything.
            ' Kolicina defaults to 1 and RabatPosto to 0 for new rows.
            .Item("IDArtikal").AllowDBNull = False
            .Item("Sifra").AllowDBNull = False
            .Item("Naziv").AllowDBNull = False
            .Item("Kolicina").AllowDBNull = False
            .Item("Kolicina").DefaultValue = 1
            .Item("NabCijena").AllowDBNull = False
            .Item("RabatPosto").AllowDBNull = False
            .Item("RabatPosto").DefaultValue = 0
            .Item("Rabat").AllowDBNull = False
            .Item("artikal").AllowDBNull = False
        End With
        ' Adding, editing and deleting rows all go to one handler, so any user change to the items
        ' marks them for rewriting on save.
        AddHandler _TablaArtikli.RowChanged, AddressOf m_TablaArtikli_RowChanged
        AddHandler _TablaArtikli.RowDeleted, AddressOf m_TablaArtikli_RowChanged


    End Function
    ''' <summary>
    ''' Replacing the table here also changes what SpremiPromijeneRate reads, since it selects rows
    ''' through this property.
    ''' </summary>
    Public Property TablaRate As DataTable
        Get
            Return _TablaRate
        End Get
        Set(value As DataTable)
            _TablaRate = value
        End Set
    End Property


    ''' <summary>
    ''' The list table that PopuniDokumente fills and the save methods search by ID to refresh
    ''' Status.
    ''' </summary>
    Public Property TablaDokumenti As DataTable
        Get
            Return _TablaDokumenti
        End Get
        Set(value As DataTable)
            _TablaDokumenti = value
        End Set
    End Property

    Public Property DodatniTekstArtikli As String
        Get
            Return _DodatniTekstArtikli
        End Get
        Set(value As String)
            ' Raises PropertyChanged first, then marks the record changed only for user edits, not
            ' while a record is loading.
            _DodatniTekstArtikli = value
            NotifyPropertyChanged("DodatniTekstArtikli")
            If Not _mjenjam Then OpcijaPromijenjena = True
        End Set
    End Property
    Public Property BoolArtikalNaziv As Boolean
        Get
            Return _BoolArtikalNaziv
        End Get
        Set(value As Boolean)
            _BoolArtikalNaziv = value
            NotifyPropertyChanged("BoolArtikalNaziv")
            If Not _mjenjam Then OpcijaPromijenjena = True
        End Set
    End Property

    ''' <summary>
    ''' In mode 0 a new rule immediately recomputes the dates of the undocumented rows. In the other
    ''' mode only the change flag is set.
    ''' </summary>
    Public Property OpcijaRate As Integer
        Get
            Return _OpcijaRate
        End Get
        Set(value As Integer)
            _OpcijaRate = value
            If Not _mjenjam Then
                _mjenjam = True
                If _SelektiranaManipulacija = 0 Then OpcijaDatumaPromijenjena()
                _mjenjam = False
                OpcijaPromijenjena = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' PopuniSelektiraniID sets this to the number of executed rows, or to BrojRata when none are
    ''' executed.
    ''' </summary>
    Public Property MinBrojRata As Integer
        Get
            Return _MinBrojRata
        End Get
        Set(value As Integer)
            _MinBrojRata = value
        End Set
    End Property

    ''' <summary>
    ''' The total that BrojRataPromijenjen splits across rates. Loading copies it from the list
    ''' row's IznosUkupno.
    ''' </summary>
    Public Property IznosProdajeRate As Decimal
        Get
            Return _IznosProdajeRate
        End Get
        Set(value As Decimal)
            _IznosProdajeRate = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other schedule parameters, it notifies first, then recomputes dates (only in mode
    ''' 0, inside OpcijaDatumaPromijenjena) and marks the record changed, all under _mjenjam so the
    ''' recomputation cannot re-enter a setter.
    ''' </summary>
    Public Property SvakogDanaUMjesecuDan As Integer
        Get
            Return _SvakogDanaUMjesecuDan
        End Get
        Set(value As Integer)
            _SvakogDanaUMjesecuDan = value
            NotifyPropertyChanged("SvakogDanaUMjesecuDan")
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                OpcijaPromijenjena = True
                _mjenjam = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Occurrence index used only by schedule option 2. Changing it reschedules all undocumented
    ''' rows at once.
    ''' </summary>
    Public Property SvakogDanaUMjesecuKoji As Integer
        Get
            Return _SvakogDanaUMjesecuKoji
        End Get
        Set(value As Integer)
            _SvakogDanaUMjesecuKoji = value
            NotifyPropertyChanged("SvakogDanaUMjesecuKoji")
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                OpcijaPromijenjena = True
                _mjenjam = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' The unit change is applied to all undocumented rows right away, for example switching from
    ''' days to weeks multiplies each step by 7.
    ''' </summary>
    Public Property SvakihBrojDanaValuta As Integer
        Get
            Return _SvakihBrojDanaValuta
        End Get
        Set(value As Integer)
            _SvakihBrojDanaValuta = value
            NotifyPropertyChanged("SvakihBrojDanaValuta")
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                OpcijaPromijenjena = True
                _mjenjam = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Step size for option 1. A value of 0 makes every undocumented row get the date of the
    ''' preceding documented row.
    ''' </summary>
    Public Property SvakihBrojDana As Integer
        Get
            Return _SvakihBrojDana
        End Get
        Set(value As Integer)
            _SvakihBrojDana = value
            NotifyPropertyChanged("SvakihBrojDana")
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                OpcijaPromijenjena = True
                _mjenjam = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting an invalid day (for example 31 when a target month has 30 days) makes the
    ''' recomputation throw part-way. Rows already processed keep their new dates and the rest keep
    ''' their old ones.
    ''' </summary>
    Public Property SvakogDatumaUMjesecu As Integer
        Get
            Return _SvakogDatumaUMjesecu
        End Get
        Set(value As Integer)
            _SvakogDatumaUMjesecu = value
            NotifyPropertyChanged("SvakogDatumaUMjesecu")
            If Not _mjenjam Then
                _mjenjam = True
                OpcijaDatumaPromijenjena()
                OpcijaPromijenjena = True
                _mjenjam = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Saved as TrenutniStatus. Loading a periodic record with status 1 also adds the placeholder
    ''' row in TablaRate.
    ''' </summary>
    Public Property Status As Integer
        Get
            Return _Status
        End Get
        Set(value As Integer)
            _Status = value
            If Not Mjenjam Then OpcijaPromijenjena = True
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds all unexecuted rows with the new count in both modes, then raises PropertyChanged
    ''' even when _mjenjam suppressed the rebuild.
    ''' </summary>
    Public Property BrojRata As Integer
        Get
            Return _BrojRata
        End Get
        Set(value As Integer)
            _BrojRata = value
            If Not Mjenjam Then
                _mjenjam = True
                BrojRataPromijenjen()
                _mjenjam = False
                OpcijaPromijenjena = True
            End If
            NotifyPropertyChanged("BrojRata")
        End Set
    End Property

    ''' <summary>
    ''' Walks rows in table order. A row with a document keeps its DatumZadan and becomes the
    ''' anchor; each row without one gets the next date after the previous row's date. If the first
    ''' row has no document, the chain starts from Date.MinValue.
    ''' </summary>
    Private Function OpcijaDatumaPromijenjena() As Byte
        If _SelektiranaManipulacija = 0 Then
            Try
                Dim red As DataRow = Nothing
                Dim datum As Date = Date.MinValue

                For i As Integer = 0 To _TablaRate.Rows.Count - 1
                    red = _TablaRate.Rows(i)
                    ' With option 0, an anchor on day 10 and _SvakogDatumaUMjesecu 15, the next
                    ' undocumented row gets day 15 of the anchor's month plus one month. The
                    ' following row continues from that new date.
                    If Not red("IDDokument").Equals(DBNull.Value) Then
                        datum = CDate(red("DatumZadan"))
                    Else
                        Select Case _OpcijaRate
                            Case 0, 3
                                ' Throws when _SvakogDatumaUMjesecu is 0, negative or past the end
                                ' of the month. The outer Catch then stops the walk, leaving the
                                ' remaining rows unchanged.
                                If datum.Day <> _SvakogDatumaUMjesecu Then datum = New Date(datum.Year, datum.Month, _SvakogDatumaUMjesecu)
                                datum = datum.AddMonths(1)
                            Case 1
                                ' The step repeats from the previous computed date, so with unit 1
                                ' and _SvakihBrojDana 2 the rows fall 14, 28, 42 days after the
                                ' anchor.
                                Select Case _SvakihBrojDanaValuta
                                    Case 0
                                        datum = datum.AddDays(_SvakihBrojDana)
                                    Case 1
                                        datum = datum.AddDays(_SvakihBrojDana * 7)
                                    Case 2
                                        datum = datum.AddMonths(_SvakihBrojDana)
                                    Case 3
                                        datum = datum.AddYears(_SvakihBrojDana)
                                End Select
                            Case 2
                                ' Option 2 always lands in the month after the previous date, on
                                ' the weekday occurrence chosen by the two SvakogDanaUMjesecu
                                ' fields.
                                datum = DajDatumDanaUMjesecu(datum)
                        End Select
                        red("DatumZadan") = datum
                    End If
                Next
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Updates the Periodicni row and, only if the user touched the items, replaces its
    ''' PeriodOsnovniArtikli rows, all in one transaction. It returns False and rolls back when no
    ''' row has ID _SelektiraniID or a statement fails. The mode is not checked.
    ''' </summary>
    Public Function SpremiPromijenePeriodicni() As Boolean
        Dim uspjesnoSpremanje As Boolean
        Using konekcija = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim trans As SQLiteTransaction = Nothing
            Try
                konekcija.Open()
                trans = konekcija.BeginTransaction
                Dim cmdEditPeriodicni As SQLiteCommand = New SQLiteCommand("UPDATE Periodicni SET BrojIzvrsiti=@BrojIzvrsiti, OpcijaRate=@OpcijaRate, SDUM=@SDUM, SBD=@SBD, SBDV=@SBDV, SDUMK=@SDUMK, SDUMD=@SDUMD, BoolArtikliTekst=@BoolArtikliTekst, DodatniTekstArtikli=@DodatniTekstArtikli, DatumDo=@DatumDo, OpcijaZavrsetak=@OpcijaZavrsetak, TrenutniStatus=@TrenutniStatus WHERE ID=@ID", konekcija)
                cmdEditPeriodicni.Transaction = trans
                With cmdEditPeriodicni.Parameters
                    .Clear()
                    .AddWithValue("@ID", _SelektiraniID)
                    .AddWithValue("@BrojIzvrsiti", _BrojPutaIzvrsiti)
                    .AddWithValue("@OpcijaRate", _OpcijaRate)
                    .AddWithValue("@SDUM", _SvakogDatumaUMjesecu)
                    .AddWithValue("@SBD", _SvakihBrojDana)
                    .AddWithValue("@SBDV", _SvakihBrojDanaValuta)
                    .AddWithValue("@SDUMK", _SvakogDanaUMjesecuKoji)
                    .AddWithValue("@SDUMD", _SvakogDanaUMjesecuDan)
                    Dim i As Integer
                    ' The flag is stored as an integer, 1 or 0, and loading reads it back by
                    ' comparing with 0.
                    If _BoolArtikalNaziv Then
                        i = 1
                    Else
                        i = 0
                    End If
                    .AddWithValue("@BoolArtikliTekst", i)
                    .AddWithValue("@DodatniTekstArtikli", _DodatniTekstArtikli)
                    .AddWithValue("@DatumDo", _DatumTrajanjeDo)
                    .AddWithValue("@OpcijaZavrsetak", _OpcijaZavrsetak)
                    .AddWithValue("@TrenutniStatus", _Status)
                End With

                ' A count of 0 means the ID is not in Periodicni (for example -1 when nothing is
                ' selected), so nothing is written.
                If cmdEditPeriodicni.ExecuteNonQuery > 0 Then
                    Dim red() As DataRow
                    ' Set by m_TablaArtikli_RowChanged only for edits made while Mjenjam was
                    ' False. Without it the stored items are left as they are.
                    If _ArtikliPromijenjeni Then
                        ' The DELETE reuses the @ID parameter that is still in the collection from
                        ' the UPDATE. The collection is cleared only afterwards.
                        cmdEditPeriodicni.CommandText = "DELETE FROM PeriodOsnovniArtikli WHERE IDPeriodOsnovni = @ID"
                        cmdEditPeriodicni.ExecuteNonQuery()
                        ' Typed parameters are created once and their values are overwritten per
                        ' row, so one prepared text serves every insert.
                        cmdEditPeriodicni.Parameters.Clear()
                        cmdEditPeriodicni.Parameters.AddWithValue("@IDPeriodOsnovni", _SelektiraniID)
                        cmdEditPeriodicni.Parameters.Add("@IDArtikal", DbType.Int32)
                        cmdEditPeriodicni.Parameters.Add("@artikal", DbType.Int32)
                        cmdEditPeriodicni.Parameters.Add("@Kolicina", DbType.Decimal)
                        cmdEditPeriodicni.Parameters.Add("@RabatPosto", DbType.Decimal)
                        cmdEditPeriodicni.Parameters.Add("@rbr", DbType.Int32)
                        cmdEditPeriodicni.Parameters.Add("@DodatniTekst", DbType.String)

                        cmdEditPeriodicni.CommandText = "INSERT INTO PeriodOsnovniArtikli (IDPeriodOsnovni, IDArtikal, artikal, Kolicina, RabatPosto, rbr, DodatniTekst) VALUES (@IDPeriodOsnovni, @IDArtikal, @artikal, @Kolicina, @RabatPosto, @rbr, @DodatniTekst)"
                        ' An empty filter sorted by rbr gives the current rows in display order.
                        ' Rows the user deleted are excluded, so they are not written back.
                        Dim rd As DataRow() = _TablaArtikli.Select(String.Empty, "rbr")
                        For i As Integer = 0 To rd.Length - 1
                            cmdEditPeriodicni.Parameters.Item("@IDArtikal").Value = rd(i)("IDArtikal")
                            cmdEditPeriodicni.Parameters.Item("@artikal").Value = rd(i)("artikal")
                            cmdEditPeriodicni.Parameters.Item("@Kolicina").Value = rd(i)("Kolicina")
                            cmdEditPeriodicni.Parameters.Item("@RabatPosto").Value = rd(i)("RabatPosto")
                            cmdEditPeriodicni.Parameters.Item("@rbr").Value = rd(i)("rbr")
                            cmdEditPeriodicni.Parameters.Item("@DodatniTekst").Value = rd(i)("DodatniTekst")
                            cmdEditPeriodicni.ExecuteNonQuery()
                        Next
                    End If

                    uspjesnoSpremanje = True
                    trans.Commit()
                    ' The in-memory list row is updated only after the commit, so the grid shows
                    ' the saved status without a full reload.
                    red = _TablaDokumenti.Select("ID = " & _SelektiraniID.ToString)
                    If red.Length = 1 Then
                        red(0)("Status") = _Status
                    End If
                Else
                    uspjesnoSpremanje = False
                    trans.Rollback()
                End If
            Catch ex As Exception
                uspjesnoSpremanje = False
                trans.Rollback()
            Finally
                ' Closes and disposes explicitly inside Finally; the Using block disposes the
                ' connection again on exit.
                konekcija.Close()
                konekcija.Dispose()
            End Try
        End Using

        Return uspjesnoSpremanje
    End Function

    ''' <summary>
    ''' Saves only for a selected record in mode 0, otherwise it returns False without touching the
    ''' database. The update, the deletion of unexecuted rates and the reinsertion from TablaRate
    ''' share one transaction, so a failure leaves the old schedule intact.
    ''' </summary>
    Public Function SpremiPromijeneRate() As Boolean
        Dim uspjesnoSpremanje As Boolean
        If _SelektiraniID > -1 And _SelektiranaManipulacija = 0 Then

            Using konekcija = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Dim trans As SQLiteTransaction = Nothing
                Try
                    Dim cmdEditPeriodicni As SQLiteCommand
                    Dim red() As DataRow
                    konekcija.Open()
                    trans = konekcija.BeginTransaction
                    cmdEditPeriodicni = New SQLiteCommand("UPDATE ProdajaRate SET BrojRata=@BrojRata, OpcijaRate=@OpcijaRate, SDUM=@SDUM, SBD=@SBD, SBDV=@SBDV, SDUMK=@SDUMK, SDUMD=@SDUMD, BoolArtikliTekst=@BoolArtikliTekst, DodatniTekstArtikli=@NaziviArtikalaTekst, TrenutniStatus=@TrenutniStatus WHERE ID = @ID", konekcija)
                    cmdEditPeriodicni.Transaction = trans
                    With cmdEditPeriodicni.Parameters
                        .Clear()
                        .AddWithValue("@ID", _SelektiraniID)
                        .AddWithValue("@BrojRata", _BrojRata)
                        .AddWithValue("@OpcijaRate", _OpcijaRate)
                        .AddWithValue("@SDUM", _SvakogDatumaUMjesecu)
                        .AddWithValue("@SBD", _SvakihBrojDana)
                        .AddWithValue("@SBDV", _SvakihBrojDanaValuta)
                        .AddWithValue("@SDUMK", _SvakogDanaUMjesecuKoji)
                        .AddWithValue("@SDUMD", _SvakogDanaUMjesecuDan)
                        Dim i As Integer
                        If _BoolArtikalNaziv Then
                            i = 1
                        Else
                            i = 0
                        End If
                        .AddWithValue("@BoolArtikliTekst", i)
                        .AddWithValue("@NaziviArtikalaTekst", _DodatniTekstArtikli)
                        .AddWithValue("@TrenutniStatus", _Status)
                    End With
                    If cmdEditPeriodicni.ExecuteNonQuery > 0 Then
                        ' Only rates without an execution date are deleted. Executed ones keep
                        ' their IDs and values, and the reinsert below recreates the pending ones
                        ' from the edited table.
                        cmdEditPeriodicni.CommandText = "DELETE FROM Rate WHERE IDProdajaRate = @ID AND DatumIzvrsen IS NULL"
                        cmdEditPeriodicni.ExecuteNonQuery()
                        ' Reinserted rates get VrstaDokumenta -1 and no IDDokument or
                        ' DatumIzvrsen. The new IDs are not read back into TablaRate.
                        cmdEditPeriodicni.CommandText = "INSERT INTO Rate (IDProdajaRate, Rata, DatumZadan, Iznos, VrstaDokumenta) VALUES (@ID, @Rata, @DatumZadan, @Iznos, -1)"
                        With cmdEditPeriodicni.Parameters
                            .Clear()
                            .AddWithValue("@ID", _SelektiraniID)
                            .Add(New SQLiteParameter("@Rata", DbType.Int32))
                            .Add(New SQLiteParameter("@DatumZadan", DbType.DateTime))
                            .Add(New SQLiteParameter("@Iznos", DbType.Decimal))
                        End With

                        ' Sorting by Rata inserts the pending rates in schedule order. Executed
                        ' rows are filtered out, since they were not deleted.
                        red = TablaRate.Select("DatumIzvrsen IS NULL", "Rata")
                        For i As Integer = 0 To red.Length - 1
                            With cmdEditPeriodicni.Parameters
                                .Item("@Rata").Value = red(i)("Rata")
                                .Item("@DatumZadan").Value = red(i)("DatumZadan")
                                .Item("@Iznos").Value = red(i)("Iznos")
                                cmdEditPeriodicni.ExecuteNonQuery()
                            End With

                        Next

                    Else
                        ' Sends a missing ProdajaRate row into the Catch so the transaction is
                        ' rolled back and the method returns False.
                        Throw New Exception
                    End If
                    trans.Commit()
                    uspjesnoSpremanje = True
                    red = _TablaDokumenti.Select("ID = " & _SelektiraniID.ToString)
                    If red.Length = 1 Then
                        red(0)("Status") = _Status
                    End If
                Catch ex As Exception
                    ' Rollback runs for any failure after the transaction was opened, including a
                    ' failed insert of one rate.
                    trans.Rollback()
                    uspjesnoSpremanje = False
                Finally
                    konekcija.Close()
                    konekcija.Dispose()
                End Try
            End Using
        End If
        Return uspjesnoSpremanje
    End Function

    ''' <summary>
    ''' Removes the pending rows, then creates enough new ones that executed plus new rows equal
    ''' BrojRata. The remaining amount is split evenly, rounded to 2 decimals, and the last new row
    ''' takes the rounding difference. Any exception is swallowed, possibly after the pending rows
    ''' were removed.
    ''' </summary>
    Private Function BrojRataPromijenjen() As Byte
        Try
            Dim red As DataRow = Nothing
            Dim rd As DataRow() = _TablaRate.Select("DatumIzvrsen IS NULL")
            If rd.Length > 0 Then
                ' Removing from the end of the selected array keeps the remaining references valid
                ' while rows leave the table.
                For i As Integer = rd.Length - 1 To 0 Step -1
                    _TablaRate.Rows.Remove(rd(i))
                Next
            End If
            Dim iznosIzvrsenih As Decimal
            Try
                ' With no rows left, SUM returns DBNull and the cast throws. The inner Catch then
                ' leaves iznosIzvrsenih at 0.
                iznosIzvrsenih = CType(_TablaRate.Compute("SUM(Iznos)", "Iznos IS NOT NULL"), Decimal)
            Catch ex As Exception

            End Try

            ' With BrojRata 12 and 3 executed rows, this gives 12 - 4 = 8, and the loop from 0 to
            ' 8 creates 9 rows, for 12 in total. With BrojRata 0 no rows are added, leaving only
            ' executed rows.
            Dim brojNovihRata As Integer = BrojRata - (_TablaRate.Rows.Count + 1)
            ' For a total of 100 with 30 already executed and 9 new rows, each row is Round(70 /
            ' 9, 2) = 7.78.
            Dim iznosJednaRata As Decimal = Math.Round((IznosProdajeRate - iznosIzvrsenih) / (brojNovihRata + 1), 2)
            rd = _TablaRate.Select(String.Empty, "DatumZadan")
            ' New rows are scheduled from the latest remaining DatumZadan, or from the current
            ' time when none remain or that date is null.
            Dim datumPrethodneRate As Date = Now
            If rd.Length > 0 Then
                Try
                    datumPrethodneRate = CType(rd(rd.Length - 1)("DatumZadan"), Date)
                Catch ex As Exception

                End Try
            End If

            Dim br As Integer
            ' New rates are numbered after the rows that remain, so with 3 executed rows the first
            ' new one is Rata 4.
            br = rd.Length + 1
            For i As Integer = 0 To brojNovihRata
                red = _TablaRate.NewRow
                red("Rata") = br
                br = br + 1
                Select Case _OpcijaRate
                    Case 0, 3
                        ' Unlike OpcijaDatumaPromijenjena, options 0 and 3 here only add one month
                        ' and do not move the date to _SvakogDatumaUMjesecu.
                        datumPrethodneRate = datumPrethodneRate.AddMonths(1)
                        red("DatumZadan") = datumPrethodneRate
                    Case 1
                        Select Case _SvakihBrojDanaValuta
                            Case 0
                                datumPrethodneRate = datumPrethodneRate.AddDays(_SvakihBrojDana)
                            Case 1
                                datumPrethodneRate = datumPrethodneRate.AddDays(_SvakihBrojDana * 7)
                            Case 2
                                datumPrethodneRate = datumPrethodneRate.AddMonths(_SvakihBrojDana)
                            Case 3
                                datumPrethodneRate = datumPrethodneRate.AddYears(_SvakihBrojDana)
                        End Select
                        red("DatumZadan") = datumPrethodneRate
                    Case 2
                        datumPrethodneRate = DajDatumDanaUMjesecu(datumPrethodneRate)
                        red("DatumZadan") = datumPrethodneRate
                End Select
                ' Continuing the example, 8 rows get 7.78 each (62.24), the running sum reaches
                ' 92.24 and the last row gets 100 - 92.24 = 7.76, so the rows always add up to
                ' IznosProdajeRate.
                If i < brojNovihRata Then
                    red("Iznos") = iznosJednaRata
                    iznosIzvrsenih += iznosJednaRata
                Else
                    red("Iznos") = IznosProdajeRate - iznosIzvrsenih
                End If
                _TablaRate.Rows.Add(red)
            Next
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Moves to the first day of the month after m_datum and scans its days, counting matches of
    ''' weekday _SvakogDanaUMjesecuDan until the count equals _SvakogDanaUMjesecuKoji. For example,
    ''' Koji 1 and Dan 0 give the second Monday.
    ''' </summary>
    Private Function DajDatumDanaUMjesecu(m_datum As Date) As Date
        m_datum = m_datum.AddMonths(1)
        m_datum = New Date(m_datum.Year, m_datum.Month, 1)
        Dim brPonavljanja As Integer = 0
        ' If the occurrence never appears (for example a fifth Monday in a month that has four, or
        ' Dan outside 0 to 4), the loop ends and the last day of that month is returned.
        For j As Integer = 1 To Date.DaysInMonth(m_datum.Year, m_datum.Month)
            m_datum = New Date(m_datum.Year, m_datum.Month, j)
            Select Case _SvakogDanaUMjesecuDan
                Case 0 'Ponedjeljak
                    If m_datum.DayOfWeek = DayOfWeek.Monday Then
                        If _SvakogDanaUMjesecuKoji = brPonavljanja Then
                            Exit For
                        Else
                            brPonavljanja += 1
                        End If
                    End If
                Case 1 'Utorak
                    If m_datum.DayOfWeek = DayOfWeek.Tuesday Then
                        If _SvakogDanaUMjesecuKoji = brPonavljanja Then
                            Exit For
                        Else
                            brPonavljanja += 1
                        End If
                    End If
                Case 2 'Srijeda
                    If m_datum.DayOfWeek = DayOfWeek.Wednesday Then
                        If _SvakogDanaUMjesecuKoji = brPonavljanja Then
                            Exit For
                        Else
                            brPonavljanja += 1
                        End If
                    End If
                Case 3 'Cetvrtak
                    If m_datum.DayOfWeek = DayOfWeek.Thursday Then
                        If _SvakogDanaUMjesecuKoji = brPonavljanja Then
                            Exit For
                        Else
                            brPonavljanja += 1
                        End If
                    End If
                Case 4 'Petak
                    If m_datum.DayOfWeek = DayOfWeek.Friday Then
                        If _SvakogDanaUMjesecuKoji = brPonavljanja Then
                            Exit For
                        Else
                            brPonavljanja += 1
                        End If
                    End If
            End Select
        Next
        Return m_datum
    End Function
    ''' <summary>
    ''' Resets every option through its property so bound controls are notified. When called with
    ''' _mjenjam False, each setter also recomputes dates, sets OpcijaPromijenjena, and BrojRata = 0
    ''' removes the pending rows.
    ''' </summary>
    Public Function CistiOpcije() As Byte
        BoolArtikalNaziv = False
        SvakihBrojDana = 0
        SvakihBrojDanaValuta = -1
        SvakogDanaUMjesecuDan = -1
        SvakogDanaUMjesecuKoji = -1
        SvakogDatumaUMjesecu = -1
        DodatniTekstArtikli = String.Empty
        ' Setting BrojRata to 0 under _mjenjam does not touch TablaRate. PopuniSelektiraniID
        ' relies on this, because it clears the tables itself.
        BrojRata = 0
        BrojPutaIzvrsiti = 0
        OpcijaRate = -1
    End Function

    ''' <summary>
    ''' Only notifies; changing it does not mark the record as changed.
    ''' </summary>
    Public Property BrojPutaIzvrsiti As Integer
        Get
            Return _BrojPutaIzvrsiti
        End Get
        Set(value As Integer)
            _BrojPutaIzvrsiti = value
            NotifyPropertyChanged("BrojPutaIzvrsiti")
        End Set
    End Property

    ''' <summary>
    ''' Saved as OpcijaZavrsetak in Periodicni. It marks the record changed only for user edits.
    ''' </summary>
    Public Property OpcijaZavrsetak As Integer
        Get
            Return _OpcijaZavrsetak
        End Get
        Set(value As Integer)
            _OpcijaZavrsetak = value
            If Not _mjenjam Then OpcijaPromijenjena = True
        End Set
    End Property

    ''' <summary>
    ''' Only notifies. Unlike most options, a change here does not set OpcijaPromijenjena.
    ''' </summary>
    Public Property DatumTrajanjeDo As Date
        Get
            Return _DatumTrajanjeDo
        End Get
        Set(value As Date)
            _DatumTrajanjeDo = value
            NotifyPropertyChanged("DatumTrajanjeDo")
        End Set
    End Property
    ''' <summary>
    ''' Clears and refills the options, _TablaRate and _TablaArtikli for _SelektiraniID in the
    ''' current mode. Any exception stops the load and leaves the options and tables cleared with
    ''' no record selected.
    ''' </summary>
    Private Function PopuniSelektiraniID() As Byte
        Using konekcija = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Tables are cleared before opening the connection, so a failed load never shows
                ' rows from the previously selected record.
                _TablaRate.Rows.Clear()
                _TablaArtikli.Rows.Clear()
                CistiOpcije()
                konekcija.Open()
                Dim cmd As New SQLiteCommand(String.Empty, konekcija)
                ' Both modes bind the id as @IDPeriodicni, whether it refers to ProdajaRate,
                ' Periodicni or the item tables.
                cmd.Parameters.AddWithValue("@IDPeriodicni", _SelektiraniID)
                If _SelektiranaManipulacija = 0 Then
                    cmd.CommandText = "SELECT BrojRata, OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD, BoolArtikliTekst, DodatniTekstArtikli, TrenutniStatus FROM ProdajaRate WHERE ID = @IDPeriodicni"
                    Dim citac As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                    If citac.Read Then
                        ' Values go through the properties so bound controls are notified. The
                        ' caller has set _mjenjam, so these assignments do not recompute the
                        ' schedule or mark changes.
                        BrojRata = CInt(citac(0))
                        OpcijaRate = CInt(citac(1))
                        SvakogDatumaUMjesecu = CInt(citac(2))
                        SvakihBrojDana = CInt(citac(3))
                        SvakihBrojDanaValuta = CInt(citac(4))
                        SvakogDanaUMjesecuKoji = CInt(citac(5))
                        SvakogDanaUMjesecuDan = CInt(citac(6))
                        If CInt(citac(7)) = 0 Then
                            BoolArtikalNaziv = False
                        Else
                            BoolArtikalNaziv = True
                        End If
                        If Not citac.IsDBNull(8) Then DodatniTekstArtikli = citac.GetString(8)
                        Status = CInt(citac.Item("TrenutniStatus"))
                    End If
                    citac.Close()
                    citac = Nothing


                    ' Document number, extra number and date come from Ponude, Fakture or
                    ' FaktureMalo depending on VrstaDokumenta (0, 1 or 2). Any other kind gives
                    ' NULLs.
                    cmd.CommandText = "SELECT ID, Rata, DatumZadan, DatumIzvrsen, IDDokument, VrstaDokumenta, Iznos, CASE VrstaDokumenta WHEN 0 THEN (SELECT Broj FROM Ponude WHERE ID = IDDokument) WHEN 1 THEN (SELECT Broj FROM Fakture WHERE ID = IDDokument) WHEN 2 THEN (SELECT Broj FROM FaktureMalo WHERE ID = IDDokument) END AS Broj, CASE VrstaDokumenta WHEN 0 THEN (SELECT BrojDodatno FROM Ponude WHERE ID = IDDokument) WHEN 1 THEN (SELECT BrojDodatno FROM Fakture WHERE ID = IDDokument) WHEN 2 THEN (SELECT BrojDodatno FROM FaktureMalo WHERE ID = IDDokument) END AS BrojDodatno,CASE VrstaDokumenta WHEN 0 THEN (SELECT Datum FROM Ponude WHERE ID = IDDokument) WHEN 1 THEN (SELECT Datum FROM Fakture WHERE ID = IDDokument) WHEN 2 THEN (SELECT Datum FROM FaktureMalo WHERE ID = IDDokument) END AS Datum FROM Rate WHERE IDProdajaRate = @IDPeriodicni ORDER BY Rata"
                    citac = cmd.ExecuteReader()
                    Dim red As DataRow = Nothing
                    With citac
                        While .Read
                            red = _TablaRate.NewRow
                            red("ID") = .Item("ID")
                            red("Rata") = .Item("Rata")
                            red("DatumZadan") = .Item("DatumZadan")
                            red("DatumIzvrsen") = .Item("DatumIzvrsen")
                            red("IDDokument") = .Item("IDDokument")
                            red("VrstaDokumenta") = .Item("VrstaDokumenta")
                            red("Iznos") = .Item("Iznos")
                            red("DatumDokumenta") = .Item("Datum")
                            Dim naziv As String
                            ' Opis is built only for rows linked to a document; pending rates keep
                            ' a null description.
                            If Not red("IDDokument").Equals(DBNull.Value) Then
                                Dim strOpis As String = String.Empty
                                naziv = String.Empty
                                ' 0 gives Broj padded to at least three digits, a slash and the
                                ' year, so Broj 7 gives 007/ followed by the four-digit year. 1
                                ' gives year, a dash, the two-digit month and then the padded
                                ' number. 2 uses the template.
                                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                    Case 0
                                        naziv = Format(.Item("Broj"), "00#") & "/" & Format(CDate(.Item("Datum")), "yyyy")
                                    Case 1
                                        naziv = Format(CDate(.Item("Datum")), "yyyy") & "-" & Format(CDate(.Item("Datum")), "MM") & Format(.Item("Broj"), "00#")
                                    Case 2
                                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                            Dim rez As String = bOpcijeTvrtka.NumeriranjeCustomString
                                            ' Each token includes its angle brackets, so <G> is
                                            ' not part of <GG>. The order of these replacements
                                            ' therefore does not change the result.
                                            rez = rez.Replace("<G>", Format(CDate(.Item("Datum")), "%y"))
                                            rez = rez.Replace("<GG>", Format(CDate(.Item("Datum")), "yy"))
                                            rez = rez.Replace("<GGG>", Format(CDate(.Item("Datum")), "yyy"))
                                            rez = rez.Replace("<GGGG>", Format(CDate(.Item("Datum")), "yyyy"))
                                            rez = rez.Replace("<M>", Format(CDate(.Item("Datum")), "%M"))
                                            rez = rez.Replace("<MM>", Format(CDate(.Item("Datum")), "MM"))
                                            rez = rez.Replace("<MMM>", Format(CDate(.Item("Datum")), "MMM"))
                                            rez = rez.Replace("<MMMM>", Format(CDate(.Item("Datum")), "MMMM"))
                                            rez = rez.Replace("<D>", Format(CDate(.Item("Datum")), "%d"))
                                            rez = rez.Replace("<DD>", Format(CDate(.Item("Datum")), "dd"))
                                            rez = rez.Replace("<DDD>", Format(CDate(.Item("Datum")), "ddd"))
                                            rez = rez.Replace("<DDDD>", Format(CDate(.Item("Datum")), "dddd"))
                                            rez = rez.Replace("<B>", .Item("Broj").ToString)
                                            ' Tokens of two or more B's are replaced by Broj
                                            ' padded to that many digits. Example: <BBBB> with
                                            ' Broj 7 gives 0007.
                                            For i As Integer = 1 To rez.Length - 1
                                                ' The loop covers tokens with 2 up to the template's
                                                ' length in B's. For each length i+1 the format has
                                                ' i zeros and a trailing #, so the number is padded
                                                ' to that many digits.
                                                Dim strToReplace As String = "<"
                                                For j As Integer = 0 To i
                                                    strToReplace &= "B"
                                                Next
                                                strToReplace &= ">"
                                                Dim strFormat As String = String.Empty
                                                For j As Integer = 0 To i - 1
                                                    strFormat &= "0"
                                                Next
                                                strFormat &= "#"
                                                rez = rez.Replace(strToReplace, Format(.Item("Broj"), strFormat))
                                            Next
                                            ' When BrojDodatno is null, the <DODATNO> token stays
                                            ' in the text unchanged.
                                            If Not .Item("BrojDodatno").Equals(DBNull.Value) Then
                                                rez = rez.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                            End If
                                            naziv = rez
                                        Else
                                            ' An empty template falls back to the same text as
                                            ' option 0.
                                            naziv = Format(.Item("Broj"), "00#") & "/" & Format(CDate(.Item("Datum")), "yyyy")
                                        End If
                                End Select


                                ' Any kind other than 0, 1 or 2 leaves the description empty.
                                Select Case CInt(red("VrstaDokumenta"))
                                    Case 0
                                        strOpis = "Ponuda br." & naziv & "  " & Format(CDate(.Item("Datum")), "dd.MM.yyyy")
                                    Case 1
                                        strOpis = "Račun br." & naziv & "  " & Format(CDate(.Item("Datum")), "dd.MM.yyyy")
                                    Case 2
                                        strOpis = "Račun (maloprodaja) br." & naziv & "  " & Format(CDate(.Item("Datum")), "dd.MM.yyyy")
                                End Select
                                red("Opis") = strOpis
                            End If

                            _TablaRate.Rows.Add(red)

                        End While
                        .Close()
                    End With
                    ' The amount to split comes from the list row, not from ProdajaRate. If the
                    ' record is not in the current list, _IznosProdajeRate keeps its previous
                    ' value.
                    Dim rde As DataRow() = _TablaDokumenti.Select("ID = " & _SelektiraniID.ToString)
                    If rde.Length = 1 Then
                        _IznosProdajeRate = CDec(rde(0)("IznosUkupno"))
                    End If

                    ' Executed rates are those with a DatumIzvrsen; their count becomes
                    ' MinBrojRata.
                    rde = _TablaRate.Select("DatumIzvrsen IS NOT NULL")
                    If rde.Length > 0 Then
                        MinBrojRata = rde.Length
                    Else
                        MinBrojRata = BrojRata
                    End If
                    citac = Nothing


                    ' Fields are copied into red(i) by ordinal, which works only because the 15
                    ' selected expressions match the _TablaArtikli columns in order.
                    cmd.CommandText = "SELECT ID, IDArtikal, CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END, CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END, DodatniTekst , Kolicina, NabCijena, RabatPosto, Rabat, Cijena, Kolicina * Cijena, PorezIznos, Ukupno, rbr, artikal FROM RateOsnovniArtikli WHERE IDRateOsnovni = @IDPeriodicni ORDER BY rbr"
                    ' CloseConnection makes closing this last reader also close the connection.
                    citac = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    While citac.Read
                        red = _TablaArtikli.NewRow
                        For i As Integer = 0 To citac.FieldCount - 1
                            red(i) = citac.Item(i)
                        Next
                        _TablaArtikli.Rows.Add(red)
                    End While
                    citac.Close()
                    citac = Nothing
                Else
                    ' Periodic records have no stored rate count; the other options are read into
                    ' the same properties as in mode 0, plus the periodic-only fields.
                    cmd.CommandText = "SELECT OpcijaRate, SDUM, SBD, SBDV, SDUMK, SDUMD, BoolArtikliTekst, DodatniTekstArtikli, DatumDo, BrojIzvrsiti, OpcijaZavrsetak, TrenutniStatus FROM Periodicni WHERE ID = @IDPeriodicni"
                    Dim citac As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
                    If citac.Read Then
                        OpcijaRate = CInt(citac(0))
                        SvakogDatumaUMjesecu = CInt(citac(1))
                        SvakihBrojDana = CInt(citac(2))
                        SvakihBrojDanaValuta = CInt(citac(3))
                        SvakogDanaUMjesecuKoji = CInt(citac(4))
                        SvakogDanaUMjesecuDan = CInt(citac(5))
                        If CInt(citac(6)) = 0 Then
                            BoolArtikalNaziv = False
                        Else
                            BoolArtikalNaziv = True
                        End If
                        If Not citac.IsDBNull(7) Then DodatniTekstArtikli = citac.GetString(7)
                        If Not citac.IsDBNull(8) Then DatumTrajanjeDo = CDate(citac(8))
                        BrojPutaIzvrsiti = CInt(citac(9))
                        OpcijaZavrsetak = CInt(citac("OpcijaZavrsetak"))
                        Status = CInt(citac("TrenutniStatus"))
                    End If
                    citac.Close()
                    citac = Nothing

                    ' Each execution's amount is the Sveukupno of the linked document. Rows come
                    ' in date order because PeriodicniIzvrseno has no sequence number.
                    cmd.CommandText = "SELECT ID, Datum as DatumIzvrsen, IDDokument, VrstaDokumenta, CASE VrstaDokumenta WHEN 0 THEN (SELECT Sveukupno FROM Ponude WHERE ID = IDDokument) WHEN 1 THEN (SELECT Sveukupno FROM Fakture WHERE ID = IDDokument) WHEN 2 THEN (SELECT Sveukupno FROM FaktureMalo WHERE ID = IDDokument) END AS Iznos, CASE VrstaDokumenta WHEN 0 THEN (SELECT Broj FROM Ponude WHERE ID = IDDokument) WHEN 1 THEN (SELECT Broj FROM Fakture WHERE ID = IDDokument) WHEN 2 THEN (SELECT Broj FROM FaktureMalo WHERE ID = IDDokument) END AS Broj, CASE VrstaDokumenta WHEN 0 THEN (SELECT BrojDodatno FROM Ponude WHERE ID = IDDokument) WHEN 1 THEN (SELECT BrojDodatno FROM Fakture WHERE ID = IDDokument) WHEN 2 THEN (SELECT BrojDodatno FROM FaktureMalo WHERE ID = IDDokument) END AS BrojDodatno,CASE VrstaDokumenta WHEN 0 THEN (SELECT Datum FROM Ponude WHERE ID = IDDokument) WHEN 1 THEN (SELECT Datum FROM Fakture WHERE ID = IDDokument) WHEN 2 THEN (SELECT Datum FROM FaktureMalo WHERE ID = IDDokument) END AS Datum FROM PeriodicniIzvrseno WHERE IDPeriodicni = @IDPeriodicni ORDER BY Datum"
                    citac = cmd.ExecuteReader()
                    Dim red As DataRow = Nothing
                    With citac
                        ' Rata is numbered from 1 in date order, only for display, since the
                        ' source rows carry no number.
                        Dim iBrRata As Integer = 1
                        ' Status 1 puts a placeholder row with only Opis set ahead of the executed
                        ' rows. It has no ID and no Rata.
                        If Status = 1 Then
                            _TablaRate.Rows.Add(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "Nova rata", Nothing)
                        End If
                        While .Read
                            red = _TablaRate.NewRow
                            red("ID") = .Item("ID")
                            red("Rata") = iBrRata
                            iBrRata += 1
                            red("DatumIzvrsen") = .Item("DatumIzvrsen")
                            red("IDDokument") = .Item("IDDokument")
                            red("VrstaDokumenta") = .Item("VrstaDokumenta")
                            red("Iznos") = .Item("Iznos")
                            red("DatumDokumenta") = .Item("Datum")
                            Dim naziv As String
                            If Not red("IDDokument").Equals(DBNull.Value) Then
                                Dim strOpis As String = String.Empty
                                naziv = String.Empty
                                Select Case bOpcijeTvrtka.NumeriranjeRacuna
                                    Case 0
                                        naziv = Format(.Item("Broj"), "00#") & "/" & Format(CDate(.Item("Datum")), "yyyy")
                                    Case 1
                                        naziv = Format(CDate(.Item("Datum")), "yyyy") & "-" & Format(CDate(.Item("Datum")), "MM") & Format(.Item("Broj"), "00#")
                                    Case 2
                                        If bOpcijeTvrtka.NumeriranjeCustomString.Length > 0 Then
                                            Dim rez As String = bOpcijeTvrtka.NumeriranjeCustomString
                                            rez = rez.Replace("<G>", Format(CDate(.Item("Datum")), "%y"))
                                            rez = rez.Replace("<GG>", Format(CDate(.Item("Datum")), "yy"))
                                            rez = rez.Replace("<GGG>", Format(CDate(.Item("Datum")), "yyy"))
                                            rez = rez.Replace("<GGGG>", Format(CDate(.Item("Datum")), "yyyy"))
                                            rez = rez.Replace("<M>", Format(CDate(.Item("Datum")), "%M"))
                                            rez = rez.Replace("<MM>", Format(CDate(.Item("Datum")), "MM"))
                                            rez = rez.Replace("<MMM>", Format(CDate(.Item("Datum")), "MMM"))
                                            rez = rez.Replace("<MMMM>", Format(CDate(.Item("Datum")), "MMMM"))
                                            rez = rez.Replace("<D>", Format(CDate(.Item("Datum")), "%d"))
                                            rez = rez.Replace("<DD>", Format(CDate(.Item("Datum")), "dd"))
                                            rez = rez.Replace("<DDD>", Format(CDate(.Item("Datum")), "ddd"))
                                            rez = rez.Replace("<DDDD>", Format(CDate(.Item("Datum")), "dddd"))
                                            rez = rez.Replace("<B>", .Item("Broj").ToString)
                                            For i As Integer = 1 To rez.Length - 1
                                                Dim strToReplace As String = "<"
                                                For j As Integer = 0 To i
                                                    strToReplace &= "B"
                                                Next
                                                strToReplace &= ">"
                                                Dim strFormat As String = String.Empty
                                                For j As Integer = 0 To i - 1
                                                    strFormat &= "0"
                                                Next
                                                strFormat &= "#"
                                                rez = rez.Replace(strToReplace, Format(.Item("Broj"), strFormat))
                                            Next
                                            If Not .Item("BrojDodatno").Equals(DBNull.Value) Then
                                                rez = rez.Replace("<DODATNO>", .Item("BrojDodatno").ToString)
                                            End If
                                            naziv = rez
                                        Else
                                            naziv = Format(.Item("Broj"), "00#") & "/" & Format(CDate(.Item("Datum")), "yyyy")
                                        End If
                                End Select


                                Select Case CInt(red("VrstaDokumenta"))
                                    Case 0
                                        strOpis = "Ponuda br." & naziv & "  " & Format(CDate(.Item("Datum")), "dd.MM.yyyy")
                                    Case 1
                                        strOpis = "Račun br." & naziv & "  " & Format(CDate(.Item("Datum")), "dd.MM.yyyy")
                                    Case 2
                                        strOpis = "Račun (maloprodaja) br." & naziv & "  " & Format(CDate(.Item("Datum")), "dd.MM.yyyy")
                                End Select
                                red("Opis") = strOpis
                            End If

                            _TablaRate.Rows.Add(red)

                        End While
                        .Close()
                    End With
                    citac = Nothing


                    cmd.CommandText = "SELECT ID, IDArtikal, CASE artikal WHEN 0 THEN (SELECT Sifra FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Sifra FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Sifra FROM NormativPravi WHERE ID = IDArtikal) END AS Sifra, CASE artikal WHEN 0 THEN (SELECT Naziv FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Naziv FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Naziv FROM NormativPravi WHERE ID = IDArtikal) END AS Naziv, CASE artikal WHEN 0 THEN (SELECT Cijena FROM Usluge WHERE ID = IDArtikal) WHEN 1 THEN (SELECT Cijena FROM Artikli WHERE ID = IDArtikal) WHEN 2 THEN (SELECT Cijena FROM NormativPravi WHERE ID = IDArtikal) END AS Cijena, Kolicina, RabatPosto, artikal, rbr, DodatniTekst  FROM PeriodOsnovniArtikli WHERE IDPeriodOsnovni = @IDPeriodicni ORDER BY rbr"
                    citac = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                    red = Nothing
                    With citac
                        While .Read
                            red = _TablaArtikli.NewRow
                            red("ID") = .Item("ID")
                            red("IDArtikal") = .Item("IDArtikal")
                            red("Sifra") = .Item("Sifra")
                            red("Naziv") = .Item("Naziv")
                            red("DodatniTekst") = .Item("DodatniTekst")
                            ' The purchase price is the item's current Cijena from Usluge, Artikli
                            ' or NormativPravi, because PeriodOsnovniArtikli stores only quantity
                            ' and discount.
                            red("NabCijena") = .Item("Cijena")
                            red("Kolicina") = .Item("Kolicina")
                            red("RabatPosto") = .Item("RabatPosto")
                            ' The discount is a percentage of NabCijena. For example, 200 at 10
                            ' percent gives Rabat 20 and Cijena 180.
                            If CDec(red("RabatPosto")) > 0 Then
                                red("Rabat") = (CDec(red("NabCijena")) / 100) * CDec(red("RabatPosto"))
                            Else
                                red("Rabat") = 0
                            End If

                            ' In strict mode, price and line amount are rounded to
                            ' bOpcijeTvrtka.PonudaCijenaDecimala decimals with the configured
                            ' midpoint rule. Otherwise they keep full Decimal precision.
                            If (bOpcijeTvrtka.StriktnoRacunanje) Then
                                red("Cijena") = Math.Round(CDec(red("NabCijena")) - CDec(red("Rabat")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)
                                red("Iznos") = Math.Round(CDec(red("Cijena")) * CDec(red("Kolicina")), CInt(bOpcijeTvrtka.PonudaCijenaDecimala), bOpcijeTvrtka.ZaokruzivanjeDecimala)
                            Else
                                red("Cijena") = CDec(red("NabCijena")) - CDec(red("Rabat"))
                                red("Iznos") = CDec(red("Cijena")) * CDec(red("Kolicina"))
                            End If

                            red("rbr") = .Item("rbr")
                            red("artikal") = .Item("artikal")

                            _TablaArtikli.Rows.Add(red)

                        End While
                        .Close()
                    End With
                    citac = Nothing
                End If
            Catch ex As Exception
                ' Any failure leaves both tables and all options cleared. The field is reset
                ' directly, so no second load runs.
                _TablaRate.Rows.Clear()
                _TablaArtikli.Rows.Clear()
                CistiOpcije()
                _SelektiraniID = -1
                ' The setter re-evaluates from _SelektiraniID, now -1, so this actually disables
                ' the panel.
                PanelEnabled = True
            End Try


        End Using
    End Function

    ''' <summary>
    ''' Looks up a code (JeSifra = 1) or a name in kGlavna's tables in this order: Artikli, Usluge,
    ''' NormativPravi, then Artikli by Dodatno. It returns the ID, fills the ByRef outputs and sets
    ''' intartikal to the same 1/0/2 kinds the item queries use. It returns 0 when nothing matches.
    ''' </summary>
    Public Function TraziID(JeSifra As Integer, opis As String, ByRef VratiString As String,
                          ByRef NabCijena As Decimal, ByRef intartikal As Integer, ByRef strDodatniTekst As String) As Integer
        Dim rd As DataRow()
        Dim uv As String
        If JeSifra = 1 Then
            ' Single quotes are doubled so the text can sit inside a DataTable filter literal.
            uv = "Sifra = '" & opis.Replace("'", "''") & "'"
        Else
            uv = "Naziv = '" & opis.Replace("'", "''") & "'"
        End If
        rd = kGlavna.TablaArtikli.Select(uv)
        ' Artikli needs exactly one match. Two items with the same code or name fall through to
        ' the Usluge search, while later tables accept the first of several matches.
        If rd.Length = 1 Then
            If JeSifra = 1 Then
                VratiString = rd(0)("Naziv").ToString
            Else
                VratiString = rd(0)("Sifra").ToString
            End If
            ' strDodatniTekst is assigned only when Dodatno is not null; otherwise the caller's
            ' value is kept.
            If Not IsDBNull(rd(0)("Dodatno")) Then
                strDodatniTekst = rd(0)("Dodatno").ToString
            End If
            NabCijena = CDec(rd(0)("NabCijena"))
            intartikal = 1
            Return CInt(rd(0)("ID"))
        Else
            rd = kGlavna.TablaUsluge.Select(uv)
            If rd.Length > 0 Then
                If JeSifra = 1 Then
                    VratiString = rd(0)("Naziv").ToString
                Else
                    VratiString = rd(0)("Sifra").ToString
                End If
                If Not IsDBNull(rd(0)("Dodatno")) Then
                    strDodatniTekst = rd(0)("Dodatno").ToString
                End If
                NabCijena = CDec(rd(0)("Cijena"))
                intartikal = 0
                Return CInt(rd(0)("ID"))
            Else
                rd = kGlavna.TablicaNormativiPravi.Select(uv)
                If rd.Length > 0 Then
                    If JeSifra = 1 Then
                        VratiString = rd(0)("Naziv").ToString
                    Else
                        VratiString = rd(0)("Sifra").ToString
                    End If
                    NabCijena = kGlavna.DajNabavnuVrijednostPraviNormativ(CInt(rd(0)("ID")))
                    intartikal = 2
                    Return CInt(rd(0)("ID"))
                Else
                    ' The last fallback matches the text against Dodatno, whatever JeSifra says.
                    rd = kGlavna.TablaArtikli.Select("Dodatno ='" & opis.Replace("'", "''") & "'")
                    If rd.Length > 0 Then
                        If JeSifra = 1 Then
                            VratiString = rd(0)("Naziv").ToString
                            opis = rd(0)("Sifra").ToString

                        Else
                            VratiString = rd(0)("Sifra").ToString
                            opis = rd(0)("Naziv").ToString
                        End If
                        If Not IsDBNull(rd(0)("Dodatno")) Then
                            strDodatniTekst = rd(0)("Dodatno").ToString
                        End If
                        NabCijena = CDec(rd(0)("NabCijena"))
                        intartikal = 1
                        Return CInt(rd(0)("ID"))
                    End If
                    ' No match leaves VratiString, NabCijena, intartikal and strDodatniTekst as
                    ' the caller passed them.
                    Return 0
                End If
            End If

        End If
    End Function
    ''' <summary>
    ''' Set by user edits to TablaArtikli; SpremiPromijenePeriodicni reads it to decide whether to
    ''' rewrite the items.
    ''' </summary>
    Private _ArtikliPromijenjeni As Boolean
    ''' <summary>
    ''' Edits made while Mjenjam is False mark both the record and its items as changed. Rows added
    ''' during a load, which runs with Mjenjam True, reset the items flag instead.
    ''' </summary>
    Private Sub m_TablaArtikli_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If Not Mjenjam Then
            OpcijaPromijenjena = True
            _ArtikliPromijenjeni = True
            Return
        Else
            _ArtikliPromijenjeni = False
        End If
    End Sub
#End Region


#Region "Notofy changed"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every notifying setter calls this with its own property name, so bindings refresh only that
    ''' value.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

#Region "Implements IDisposable"
    ''' <summary>
    ''' Dispose only records that it ran. Each database method opens and disposes its own
    ''' connection, so nothing is held between calls.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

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

#Region "Initialize"
    Public Sub New()

        ' The default range runs from the start of the current year to the end of today. The time
        ' parts are replaced again when PopuniDokumente builds its parameters.
        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _IDPartner = -1
        ' The old values equal the current ones, so assigning the same dates from the UI right
        ' after construction does not trigger a second load.
        _StariDatumDo = _DatumDo
        _StariDatumOd = _DatumOd
        _StariIDPartner = -1
        _SvakogDatumaUMjesecu = 0
        ' Assigned to the field, not the property, because the property setter would call
        ' PopuniDokumente before the tables exist.
        _OpcijaFilterDatum = bOpcijeOperater.PeriodicniOpcijaFilterDatum
        ' Tables first, then the first list load. PopuniDokumente uses _TablaDokumenti without
        ' checking it.
        InicijalizirajTablicu()
        PopuniDokumente()


    End Sub
#End Region

End Class
