Imports System.Data.SQLite
Imports Baza.Tipovi
Imports System.ComponentModel

''' <summary>
''' Caches header records of the Dostavnice table (DostavniceMalo when Sustav is 1) in m_Tablica,
''' the item lines of one selected record in m_TablicaArtikli, and a DataTable filter string. Every
''' change to the cache or the filter recomputes twenty-four SUM/MAX/MIN/AVG figures, which reach
''' bound controls through PropertyChanged. Each database write (toggle, reversal, delete,
''' renumbering) opens its own SQLite connection from kGlavna.PutDoBaze, and the multi-statement
''' ones run inside one transaction.
''' </summary>
Public Class Dostavnice
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region " Privatne varijable i konstante"

    ''' <summary>
    ''' Rows loaded by Popuni for the date range in force at that call; the totals count only rows
    ''' that also pass m_StringFilter, so the cache can hold more rows than are shown.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' Item lines of the record whose ID is _SelektiraniID. PopuniArtikle empties and refills this
    ''' table in place, so bound controls keep the same instance.
    ''' </summary>
    Private m_TablicaArtikli As DataTable
    ''' <summary>
    ''' Each of the twenty-four aggregate fields is set through its property setter, which
    ''' Tabla_RowChanged calls. A field holds 0 whenever its Compute call fails. AVG divides by the
    ''' number of matching non-null rows.
    ''' </summary>
    Private m_IznosSUM As Decimal
    Private m_IznosMAX As Decimal
    Private m_IznosMIN As Decimal
    Private m_IznosAVG As Decimal
    Private m_RabatSUM As Decimal
    Private m_RabatMAX As Decimal
    Private m_RabatMIN As Decimal
    Private m_RabatAVG As Decimal
    Private m_PopustSUM As Decimal
    Private m_PopustMAX As Decimal
    Private m_PopustMIN As Decimal
    Private m_PopustAVG As Decimal
    Private m_UkupnoSUM As Decimal
    Private m_UkupnoMAX As Decimal
    Private m_UkupnoMIN As Decimal
    Private m_UkupnoAVG As Decimal
    Private m_PorezSUM As Decimal
    Private m_PorezMAX As Decimal
    Private m_PorezMIN As Decimal
    Private m_PorezAVG As Decimal
    Private m_SveUkupnoSUM As Decimal
    Private m_SveUkupnoMAX As Decimal
    Private m_SveUkupnoMIN As Decimal
    Private m_SveUkupnoAVG As Decimal
    ''' <summary>
    ''' The current filter range. Popuni and FilterString widen it to whole days (start 00:00:00,
    ''' end 23:59:59), while PopuniFilter uses the stored values with their time parts.
    ''' </summary>
    Private m_DatumOd As Date
    Private m_DatumDo As Date
    ''' <summary>
    ''' -1 leaves the partner out of the filter; 0 or more adds "Partner = n".
    ''' </summary>
    Private m_Partner As Integer
    ''' <summary>
    ''' A DataTable expression over m_Tablica columns, joined into every Compute call in
    ''' Tabla_RowChanged. It stays Nothing until FilterString or PopuniFilter runs.
    ''' </summary>
    Private m_StringFilter As String
    ''' <summary>
    ''' Display mode for Broj and Racun: 0 gives a padded number, a slash and the year; 1 gives
    ''' year-month-number; 2 uses the kSettings.NumeriranjeCustomString template. Any other value
    ''' leaves those cells DBNull in Popuni.
    ''' </summary>
    Private _Numeriranje As Byte
    ''' <summary>
    ''' 0 selects the base tables; 1 makes the queries switch to the Malo-suffixed tables, either by
    ''' text replacement or by an alternate query.
    ''' </summary>
    Private _Sustav As Integer
    ''' <summary>
    ''' True while Popuni or Renumeriraj edits m_Tablica, and callers can also set it through
    ''' Popunjavam. While it is set, Tabla_RowChanged returns at once, SelektiraniID does not reload
    ''' items, and DatumOd/DatumDo do not call Popuni.
    ''' </summary>
    Private _Popunajavam As Boolean
    ''' <summary>
    ''' -1 leaves this field out of the filter. The condition is added only when
    ''' kSettings.DostavniceDostavljac is set; the same holds for _IDVozilo.
    ''' </summary>
    Private _IDDostavljac As Integer
    Private _IDVozilo As Integer
    ''' <summary>
    ''' ID of the record whose lines PopuniArtikle loads. Any value below 0 means no selection and
    ''' empties the item table.
    ''' </summary>
    Private _SelektiraniID As Integer
    ''' <summary>
    ''' Bounds that DatumOd and DatumDo compare against to decide whether a new date calls Popuni.
    ''' Both start at Date's default, the earliest representable date, so the first DatumDo
    ''' assignment reloads unless a fill is running.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date

#End Region

#Region " Public varijable i konstante"

    ''' <summary>
    ''' Raised once per aggregate setter call, under that property's name, even when the value is
    ''' unchanged.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region " Public metode objekta"
    ''' <summary>
    ''' Builds both table schemas and hooks the totals handler; it returns Byte 0 because nothing is
    ''' assigned to the result. The column order is a contract: Popuni copies reader columns 0 to 14
    ''' into the first fifteen columns by position, and PopuniArtikle copies its twelve reader
    ''' columns the same way. Inserting or moving a column here shifts values into the wrong fields.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        m_Tablica = New DataTable
        With m_Tablica.Columns
            .Add("ID", GetType(Integer))
            ' Popuni writes the stored database ID into this column explicitly, replacing the
            ' generated value.
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1
            ' Broj receives display text built per _Numeriranje. BrojInt below keeps the stored
            ' integer, which Renumeriraj and Numeriranje use to rebuild that text.
            .Add("Broj", GetType(String))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(Integer))
            .Add("Iznos", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Popust", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Sveukupno", GetType(Decimal))
            ' Rows with storno = 1 are left out of every total; StornoDostavnice sets this flag in
            ' the database.
            .Add("storno", GetType(Integer))
            ' Filled from reader position 11 in Popuni, which is the second Broj in its SELECT.
            .Add("BrojInt", GetType(Integer))
            .Add("BrojDodatno", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("IDFaktura", GetType(Integer))
            .Add("Racun", GetType(String))
            .Add("DatumFaktura", GetType(Date))
            ' Default 0 means a new row counts as unticked; the Kvacica method flips it to 1.
            .Add("Kvacica", GetType(Integer))
            .Item("Kvacica").DefaultValue = 0
            .Add("IDDostavljac", GetType(Integer))
            .Add("IDVozilo", GetType(Integer))
            .Add("Izradio", GetType(String))
            ' Popuni fills this with the number of DostavnicaPrivitci rows for the record, so 0
            ' means there are none.
            .Add("ImaPrivitke", GetType(Integer))
            ' Popuni's SELECT computes this as the sum of line margins. It is DBNull when the
            ' record has no lines, because SQL SUM over no rows gives NULL.
            .Add("RUC", GetType(Decimal))
        End With
        ' RowChanged and RowDeleted share one handler, so adding, editing or deleting any row
        ' recomputes the totals unless _Popunajavam is set.
        AddHandler m_Tablica.RowChanged, AddressOf Tabla_RowChanged
        AddHandler m_Tablica.RowDeleted, AddressOf Tabla_RowChanged

        ' Columns 0 to 11 mirror, in order, the twelve columns of PopuniArtikle's SELECT; rbr is
        ' filled separately with a running counter.
        m_TablicaArtikli = New DataTable("Artikli")
        With m_TablicaArtikli.Columns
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
            .Add("RUC", GetType(Decimal))
            .Add("artikal", GetType(Integer))
            .Add("rbr", GetType(Integer))
        End With

    End Function
    ''' <summary>
    ''' Each set rebuilds m_StringFilter via FilterString, which also recomputes totals. That
    ''' rebuild drops any ID list PopuniFilter added earlier.
    ''' </summary>
    Public Property IDDostavljac() As Integer
        Get
            Return _IDDostavljac
        End Get
        Set(ByVal value As Integer)
            _IDDostavljac = value
            FilterString()
        End Set
    End Property
    ''' <summary>
    ''' Follows the same path as IDDostavljac: store the value, rebuild the filter, recompute
    ''' totals.
    ''' </summary>
    Public Property IDVozilo() As Integer
        Get
            Return _IDVozilo
        End Get
        Set(ByVal value As Integer)
            _IDVozilo = value
            FilterString()
        End Set
    End Property
    ''' <summary>
    ''' A new selection reloads its lines at once. While _Popunajavam is set, the table keeps the
    ''' previous lines until PopuniArtikle is called.
    ''' </summary>
    Public Property SelektiraniID() As Integer
        Get
            Return _SelektiraniID
        End Get
        Set(ByVal value As Integer)
            _SelektiraniID = value
            If _Popunajavam = False Then PopuniArtikle()
        End Set
    End Property
    ''' <summary>
    ''' Assignments are ignored; readers always get the one table that PopuniArtikle refills in
    ''' place.
    ''' </summary>
    Public Property TAblicaArtikli() As DataTable
        Get
            Return m_TablicaArtikli
        End Get
        Set(ByVal value As DataTable)

        End Set
    End Property
    ''' <summary>
    ''' Reloads m_TablicaArtikli for _SelektiraniID, ordered by stored rbr, and returns Byte 0. The
    ''' SQL derives the values: Iznos = Cijena * Kolicina, Popust = Skonto, Porez = PorezIznos, and
    ''' RUC = Cijena * Kolicina - Skonto - CijenaNabava * Kolicina, with a missing CijenaNabava
    ''' taken as 0. Example: Cijena 10, Kolicina 3, Skonto 2 and CijenaNabava 6 give Iznos 30 and
    ''' RUC 30 - 2 - 18 = 10.
    ''' </summary>
    Public Function PopuniArtikle() As Byte
        ' 0 counts as a real ID; only negative values clear the table.
        If _SelektiraniID > -1 Then
            Using LocalniConnection As New SQLiteConnection(kGlavna.PutDoBaze)
                Try
                    ' Cleared before the query runs. A failing query therefore leaves the table
                    ' empty, or holding only the lines read before the error, and the message box
                    ' is the only report.
                    m_TablicaArtikli.Rows.Clear()
                    LocalniConnection.Open()
                    Dim StringUpita As String
                    Dim BRBR As Integer = 1
                    ' The two queries differ only in the source table; the column list and order
                    ' are identical, as the positional copy below requires.
                    If _Sustav = 0 Then
                        StringUpita = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno,((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina) AS RUC, artikal FROM DostavnicaArtikli WHERE IDDostavnica = " & _SelektiraniID.ToString & " ORDER BY rbr"
                    Else
                        StringUpita = "SELECT Sifra, Naziv, Kolicina, NabCijena, Rabat, Cijena, (Cijena * Kolicina), Skonto, PorezIznos, Ukupno,((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina) AS RUC, artikal FROM DostavnicaMaloArtikli WHERE IDDostavnica = " & _SelektiraniID.ToString & " ORDER BY rbr"
                    End If
                    Dim Naredba As New SQLiteCommand(StringUpita, LocalniConnection)
                    ' CloseConnection ties the connection to the reader, so closing the reader
                    ' closes the connection; the Finally and the Using then close it again.
                    Dim Reader As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                    With Reader
                        Dim NoviRed As DataRow = Nothing
                        Do While .Read
                            NoviRed = m_TablicaArtikli.NewRow
                            ' The reader yields twelve fields and the table has thirteen columns,
                            ' so this positional copy fills Sifra through artikal and leaves rbr
                            ' for the next line.
                            For BR As Integer = 0 To .FieldCount - 1
                                NoviRed.Item(BR) = .Item(BR)
                            Next
                            ' rbr takes the running counter, not the stored value, so the lines
                            ' read 1, 2, 3 ... even where the stored rbr values have gaps.
                            NoviRed("rbr") = BRBR
                            m_TablicaArtikli.Rows.Add(NoviRed)
                            BRBR = BRBR + 1
                        Loop
                        .Close()
                    End With
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    LocalniConnection.Close()
                End Try
            End Using
        Else
            m_TablicaArtikli.Rows.Clear()
        End If

    End Function
    
    ''' <summary>
    ''' Finds the header IDs whose item lines match caller conditions and turns them into an "ID = a
    ''' OR ID = b" list. It appends that list to the date, Partner, IDDostavljac and IDVozilo
    ''' conditions, stores the result in m_StringFilter, recomputes totals and returns it.
    ''' strArtikli applies to lines with artikal = 1 and strUsluge to lines with artikal = 0. Both
    ''' are SQL fragments placed after "WHERE artikal = n AND".
    ''' </summary>
    Public Function PopuniFilter(ByVal strArtikli As String, ByVal strUsluge As String) As String
        Dim Uvijet As String = String.Empty
        ' Nothing counts as an empty condition, so the Length checks below can run.
        If strArtikli Is Nothing Then strArtikli = String.Empty
        If strUsluge Is Nothing Then strUsluge = String.Empty

        Dim Lista As String = String.Empty
        Dim ListaID As Boolean

        'potrebno je popuniti listu sa IDovima dostavnica
        Using LocalConnection As New SQLiteConnection(kGlavna.PutDoBaze)
            Try
                LocalConnection.Open()

                Dim strUpit As String = String.Empty
                If strArtikli.Length > 0 Then
                    strUpit = strUpit & "SELECT Dostavnice.ID FROM DostavnicaArtikli LEFT JOIN Dostavnice ON DostavnicaArtikli.IDDostavnica = Dostavnice.ID WHERE artikal = 1 AND " & strArtikli
                End If
                ' UNION joins the two lookups only when both are given, and it merges IDs found by
                ' both. Example: "Kolicina > 5" for each gives SELECT ... artikal = 1 AND Kolicina
                ' > 5 UNION SELECT ... artikal = 0 AND Kolicina > 5 GROUP BY Dostavnice.ID.
                If strUsluge.Length > 0 And strArtikli.Length > 0 Then strUpit = strUpit & " UNION "
                If strUsluge.Length > 0 Then
                    strUpit = strUpit & "SELECT Dostavnice.ID FROM DostavnicaArtikli LEFT JOIN Dostavnice ON DostavnicaArtikli.IDDostavnica = Dostavnice.ID WHERE artikal = 0 AND " & strUsluge
                End If
                If strUsluge.Length > 0 Or strArtikli.Length > 0 Then strUpit = strUpit & " GROUP BY Dostavnice.ID"

                If _Sustav = 1 Then
                    ' A plain text replace. "Dostavnice" also matches inside "Dostavnice.ID",
                    ' which is wanted, but it does not match "DostavnicaArtikli" (a, not e), hence
                    ' the second replace.
                    strUpit = strUpit.Replace("Dostavnice", "DostavniceMalo")
                    strUpit = strUpit.Replace("DostavnicaArtikli", "DostavnicaMaloArtikli")
                End If

                Dim Naredba As New SQLiteCommand(strUpit, LocalConnection)
                Dim Reader As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                With Reader
                    ' The first ID starts the list and later ones are joined with OR; IDs 5 and 9
                    ' give "ID = 5 OR ID = 9".
                    Do While .Read
                        If ListaID = False Then
                            Lista = "ID = " & .Item(0).ToString
                            ListaID = True
                        Else
                            Lista = Lista & " OR ID = " & .Item(0).ToString
                        End If
                    Loop
                    .Close()
                End With

            Catch ex As SQLiteException
                ' Only SQLite errors are caught here. After the message, the other conditions are
                ' still built with an empty list, which ends in ID = -1.
                MsgBox(ex.Message)
            Finally
                LocalConnection.Close()
            End Try
        End Using

        ' Uses m_DatumOd and m_DatumDo with their time parts, whereas FilterString first widens
        ' them to whole days. Vratidatum gets different first flags for the start and end bounds.
        Uvijet = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND Datum <= " & Vratidatum(m_DatumDo, True, True)
        If m_Partner > -1 Then Uvijet = Uvijet & " AND Partner = " & m_Partner.ToString
        If kSettings.DostavniceDostavljac And _IDDostavljac > -1 Then Uvijet = Uvijet & " AND IDDostavljac = " & _IDDostavljac.ToString
        If kSettings.DostavniceDostavljac And _IDVozilo > -1 Then Uvijet = Uvijet & " AND IDVozilo = " & _IDVozilo.ToString
        If Lista.Length > 0 Then
            Uvijet = Uvijet & " AND (" & Lista & ")"
        Else
            ' An empty lookup still narrows the filter: ID = -1 matches no row unless one carries
            ' that ID, so every total drops to 0.
            Uvijet = Uvijet & " AND ID = -1"
        End If
        ' Kept until the next FilterString call. Any later change to a date, Partner, IDDostavljac
        ' or IDVozilo rebuilds the filter without the ID list.
        m_StringFilter = Uvijet
        ' The handler reads neither argument, so any values serve here; Popuni passes Nothing for
        ' both.
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return Uvijet
    End Function

    ''' <summary>
    ''' Flips the stored Kvacica of one header record: 0 becomes 1, and any other value becomes 0
    ''' because newValue keeps its default. The database is updated first and the row only
    ''' afterwards, so a failed UPDATE leaves the row unchanged and returns False. The row edit
    ''' fires RowChanged and recomputes totals.
    ''' </summary>
    Public Function Kvacica(ByVal redak As DataRow) As Boolean
        Using LocalniConnection As New SQLiteConnection(kGlavna.PutDoBaze)
            Try
                LocalniConnection.Open()
                Dim str_Upit As String
                Dim newValue As Integer
                ' CInt throws on a DBNull Kvacica, which ends in the Catch with False.
                If CInt(redak("Kvacica")) = 0 Then newValue = 1
                str_Upit = "UPDATE Dostavnice SET Kvacica = " & newValue.ToString & " WHERE ID = " & redak("ID").ToString
                If _Sustav = 1 Then str_Upit = str_Upit.Replace("Dostavnice", "DostavniceMalo")
                Dim Naredba As New SQLiteCommand(str_Upit, LocalniConnection)
                Naredba.ExecuteNonQuery()
                redak("Kvacica") = newValue
                Kvacica = True
            Catch ex As Exception
                Kvacica = False
                MsgBox(ex.Message)
            Finally
                LocalniConnection.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Reloads m_Tablica with every header record from the start of DatumOd's day to the end of
    ''' DatumDo's day, ordered by Datum, then recomputes totals once; it returns Byte 0.
    ''' _Popunajavam is raised for the whole load, so the handler does not run a full recompute for
    ''' each added row.
    ''' </summary>
    Public Function Popuni() As Byte
        Dim NoviRed As DataRow = Nothing
        Using LocalniConnection As New SQLiteConnection(kGlavna.PutDoBaze)
            Try
                _Popunajavam = True
                ' Time parts are replaced so the range covers whole days: a start at 14:30 becomes
                ' 00:00:00, and an end at 09:15 becomes 23:59:59 of the same day.
                Dim _DatumOd As New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
                Dim _DatumDo As New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)
                m_Tablica.Rows.Clear()
                LocalniConnection.Open()

                ' Positions 0 to 14 must line up with the first fifteen table columns. Iznos
                ' receives Iznos + Rabat, Popust receives Skonto, and position 11 repeats Broj to
                ' fill BrojInt. The Fakture subqueries read the linked record's Broj, Datum and
                ' BrojDodatno through IDFaktura. RUC sums each line's Cijena * Kolicina - Skonto -
                ' CijenaNabava * Kolicina, with a missing CijenaNabava taken as 0.
                Dim strUpit As String = "SELECT ID, Broj, Datum, Partner, Iznos + Rabat, Rabat, Skonto, Ukupno, Porez, Sveukupno, storno, Broj, BrojDodatno, Komentar, IDFaktura, (SELECT Broj FROM Fakture WHERE ID = IDFaktura) AS BrojRacun, (SELECT Datum FROM Fakture WHERE ID = IDFaktura) AS DatumRacun, (SELECT BrojDodatno FROM Fakture WHERE ID = IDFaktura) AS DodatnoRacun, Kvacica, IDDostavljac, IDVozilo, Izradio, (SELECT COUNT(*) FROM DostavnicaPrivitci WHERE IDDostavnica = Dostavnice.ID) AS ImaPrivitke,(SELECT SUM(((Cijena * Kolicina) - Skonto )- (ifnull(CijenaNabava,0) * Kolicina) ) FROM DostavnicaArtikli WHERE IDDostavnica = Dostavnice.ID) AS RUC FROM Dostavnice WHERE Datum >= @DatumOd AND Datum <= @DatumDo ORDER BY Datum"
                ' The replacements also switch "Fakture" and "Dostavnice" inside the subqueries,
                ' including Dostavnice.ID. DostavnicaPrivitci needs its own replace because
                ' "Dostavnica" does not contain "Dostavnice".
                If _Sustav = 1 Then
                    strUpit = strUpit.Replace("Fakture", "FaktureMalo")
                    strUpit = strUpit.Replace("Dostavnice", "DostavniceMalo")
                    strUpit = strUpit.Replace(" FakturaArtikli ", " FakturaArtikliMalo ")
                    strUpit = strUpit.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                End If
                Dim Naredba As New SQLiteCommand(strUpit, LocalniConnection)
                Naredba.Parameters.AddWithValue("@DatumOd", _DatumOd)
                Naredba.Parameters.AddWithValue("@DatumDo", _DatumDo)

                Dim Reader As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                With Reader
                    Do While .Read
                        NoviRed = m_Tablica.NewRow
                        ' Only position 1 is handled specially: the stored number is replaced by
                        ' display text, and a NULL Broj leaves the cell DBNull.
                        For ctr = 0 To 14
                            If ctr = 1 Then
                                If Not .IsDBNull(ctr) Then
                                    Select Case _Numeriranje
                                        ' Mode 0 pads to at least three digits with "00#" and
                                        ' appends the year: 7 gives "007/" plus the four-digit
                                        ' year, while 1234 stays "1234/...".
                                        Case 0
                                            NoviRed.Item(ctr) = Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
                                        ' Mode 1 joins the four-digit year, "-", the two-digit
                                        ' month and the padded number; number 7 in month 3 gives
                                        ' the year followed by "-03007".
                                        Case 1
                                            NoviRed.Item(ctr) = Format(.Item("Datum"), "yyyy") & "-" & Format(.Item("Datum"), "MM") & Format(.Item("Broj"), "00#")
                                        Case 2
                                            ' Template tokens include their angle brackets, so
                                            ' "<G>" never matches inside "<GG>" and the order of
                                            ' the date replacements does not matter. An empty
                                            ' template falls back to the mode 0 text below.
                                            If kSettings.NumeriranjeCustomString.Length > 0 Then
                                                Dim St As String = kSettings.NumeriranjeCustomString
                                                St = St.Replace("<G>", Format(.Item("Datum"), "%y"))
                                                St = St.Replace("<GG>", Format(.Item("Datum"), "yy"))
                                                St = St.Replace("<GGG>", Format(.Item("Datum"), "yyy"))
                                                St = St.Replace("<GGGG>", Format(.Item("Datum"), "yyyy"))
                                                St = St.Replace("<M>", Format(.Item("Datum"), "%M"))
                                                St = St.Replace("<MM>", Format(.Item("Datum"), "MM"))
                                                St = St.Replace("<MMM>", Format(.Item("Datum"), "MMM"))
                                                St = St.Replace("<MMMM>", Format(.Item("Datum"), "MMMM"))
                                                St = St.Replace("<D>", Format(.Item("Datum"), "%d"))
                                                St = St.Replace("<DD>", Format(.Item("Datum"), "dd"))
                                                St = St.Replace("<DDD>", Format(.Item("Datum"), "ddd"))
                                                St = St.Replace("<DDDD>", Format(.Item("Datum"), "dddd"))
                                                St = St.Replace("<B>", .Item("Broj").ToString)
                                                Dim StFormat, ponavljaj As String : Dim Brojac, Brojac1 As Integer
                                                ' Tokens of three or more B's become the number
                                                ' padded to that many digits: at i = 2 "<BBB>" gets
                                                ' "00#", and at i = 3 "<BBBB>" gets "000#", so 7
                                                ' gives "007" or "0007". The bound, taken once from
                                                ' the template length, reaches every token that fits
                                                ' in the text. A two-B token is not among those
                                                ' replaced.
                                                For i = 2 To St.Length - 1
                                                    StFormat = "<" : For Brojac = 0 To i : StFormat = StFormat & "B" : Next : StFormat = StFormat & ">"
                                                    ponavljaj = String.Empty : For Brojac1 = 0 To i - 1 : ponavljaj = ponavljaj & "0" : Next : ponavljaj = ponavljaj & "#"
                                                    St = St.Replace(StFormat, Format(.Item("Broj"), ponavljaj))
                                                Next
                                                ' "<DODATNO>" takes BrojDodatno, or is removed when
                                                ' that column is NULL.
                                                If Not IsDBNull(.Item("BrojDodatno")) Then St = St.Replace("<DODATNO>", .Item("BrojDodatno").ToString) Else St = St.Replace("<DODATNO>", String.Empty)
                                                NoviRed.Item(ctr) = St
                                            Else
                                                NoviRed.Item(ctr) = Format(.Item("Broj"), "00#") & "/" & Format(.Item("Datum"), "yyyy")
                                            End If
                                    End Select
                                End If
                            Else
                                NoviRed.Item(ctr) = .Item(ctr)
                            End If
                        Next
                        ' Racun is built only for records with an IDFaktura, using the same three
                        ' modes on the linked number and date. Any error while building the text
                        ' is swallowed and leaves Racun DBNull, while DatumFaktura is still
                        ' copied.
                        If Not .IsDBNull(.GetOrdinal("IDFaktura")) Then
                            Try
                                Select Case _Numeriranje
                                    Case 0
                                        NoviRed.Item("Racun") = Format(.Item("BrojRacun"), "00#") & "/" & Format(.Item("DatumRacun"), "yyyy")
                                    Case 1
                                        NoviRed.Item("Racun") = Format(.Item("DatumRacun"), "yyyy") & "-" & Format(.Item("DatumRacun"), "MM") & Format(.Item("BrojRacun"), "00#")
                                    Case 2
                                        If kSettings.NumeriranjeCustomString.Length > 0 Then
                                            Dim St As String = kSettings.NumeriranjeCustomString
                                            St = St.Replace("<G>", Format(.Item("DatumRacun"), "%y"))
                                            St = St.Replace("<GG>", Format(.Item("DatumRacun"), "yy"))
                                            St = St.Replace("<GGG>", Format(.Item("DatumRacun"), "yyy"))
                                            St = St.Replace("<GGGG>", Format(.Item("DatumRacun"), "yyyy"))
                                            St = St.Replace("<M>", Format(.Item("DatumRacun"), "%M"))
                                            St = St.Replace("<MM>", Format(.Item("DatumRacun"), "MM"))
                                            St = St.Replace("<MMM>", Format(.Item("DatumRacun"), "MMM"))
                                            St = St.Replace("<MMMM>", Format(.Item("DatumRacun"), "MMMM"))
                                            St = St.Replace("<D>", Format(.Item("DatumRacun"), "%d"))
                                            St = St.Replace("<DD>", Format(.Item("DatumRacun"), "dd"))
                                            St = St.Replace("<DDD>", Format(.Item("DatumRacun"), "ddd"))
                                            St = St.Replace("<DDDD>", Format(.Item("DatumRacun"), "dddd"))
                                            St = St.Replace("<B>", .Item("BrojRacun").ToString)
                                            Dim StFormat, ponavljaj As String : Dim Brojac, Brojac1 As Integer
                                            For i = 2 To St.Length - 1
                                                StFormat = "<" : For Brojac = 0 To i : StFormat = StFormat & "B" : Next : StFormat = StFormat & ">"
                                                ponavljaj = String.Empty : For Brojac1 = 0 To i - 1 : ponavljaj = ponavljaj & "0" : Next : ponavljaj = ponavljaj & "#"
                                                St = St.Replace(StFormat, Format(.Item("BrojRacun"), ponavljaj))
                                            Next
                                            If Not IsDBNull(.Item("DodatnoRacun")) Then St = St.Replace("<DODATNO>", .Item("DodatnoRacun").ToString)
                                            NoviRed.Item("Racun") = St
                                        Else
                                            NoviRed.Item("Racun") = Format(.Item("BrojRacun"), "00#") & "/" & Format(.Item("DatumRacun"), "yyyy")
                                        End If
                                End Select
                            Catch ex As Exception

                            End Try
                            NoviRed.Item("DatumFaktura") = .Item("DatumRacun")
                        End If
                        ' These columns are copied by name because reader positions 15 to 17 hold
                        ' the extra linked-record columns, so past 14 the reader and table
                        ' positions differ.
                        NoviRed.Item("Kvacica") = .Item("Kvacica")
                        NoviRed.Item("IDDostavljac") = .Item("IDDostavljac")
                        NoviRed.Item("IDVozilo") = .Item("IDVozilo")
                        NoviRed.Item("Izradio") = .Item("Izradio")
                        NoviRed.Item("ImaPrivitke") = .Item("ImaPrivitke")
                        NoviRed.Item("RUC") = .Item("RUC")
                        m_Tablica.Rows.Add(NoviRed)
                    Loop
                    .Close()
                End With
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                LocalniConnection.Close()
            End Try
            ' Cleared after the Try, then one recompute covers the whole reload.
            _Popunajavam = False
            Tabla_RowChanged(Nothing, Nothing)
        End Using
    End Function

#Region " Properties "
    ''' <summary>
    ''' Switching between the base and Malo tables reloads m_Tablica at once with the current dates;
    ''' m_TablicaArtikli is not reloaded by this setter.
    ''' </summary>
    Public Property Sustav() As Integer
        Get
            Return _Sustav
        End Get
        Set(ByVal Value As Integer)
            _Sustav = Value
            Call Popuni()
        End Set
    End Property

    ''' <summary>
    ''' Lets callers suppress the totals recompute, the item reload in SelektiraniID and the reloads
    ''' in the date setters. Whoever sets it must set it back to False.
    ''' </summary>
    Public Property Popunjavam() As Boolean
        Get
            Return _Popunajavam
        End Get
        Set(ByVal Value As Boolean)
            _Popunajavam = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds m_StringFilter from the whole-day date range and Partner, and also from
    ''' IDDostavljac and IDVozilo when kSettings.DostavniceDostavljac is set. It then recomputes
    ''' totals and returns the filter. Example: Partner 12 with both IDs at -1 gives "Datum &gt;=
    ''' ... AND Datum &lt;= ... AND Partner = 12". Any ID list from PopuniFilter is discarded.
    ''' </summary>
    Public Function FilterString() As String
        Dim _DatumOd As New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        Dim _DatumDo As New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)
        m_StringFilter = "Datum >= " & Vratidatum(_DatumOd, False, True) & " AND Datum <= " & Vratidatum(_DatumDo, True, True)
        If m_Partner > -1 Then
            m_StringFilter = m_StringFilter & " AND Partner = " & m_Partner.ToString
        End If
        If kSettings.DostavniceDostavljac And _IDDostavljac > -1 Then m_StringFilter = m_StringFilter & " AND IDDostavljac = " & _IDDostavljac.ToString
        If kSettings.DostavniceDostavljac And _IDVozilo > -1 Then m_StringFilter = m_StringFilter & " AND IDVozilo = " & _IDVozilo.ToString
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return m_StringFilter
    End Function

    ''' <summary>
    ''' The setter ignores its value, so the filter changes only through FilterString or
    ''' PopuniFilter.
    ''' </summary>
    Public Property BindFilter() As String
        Get
            Return m_StringFilter
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Stores the start date, may reload, then rebuilds the filter in every case. Popuni runs only
    ''' when no fill is running and the new start is earlier than _StariDatumOd, which then moves to
    ''' the new start.
    ''' </summary>
    Public Property DatumOd() As Date
        Get
            Return m_DatumOd
        End Get
        Set(ByVal Value As Date)
            m_DatumOd = Value
            If Not _Popunajavam AndAlso _StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                If Not _Popunajavam Then Call Popuni()
            End If
            Call FilterString()
        End Set
    End Property

    ''' <summary>
    ''' An end later than _StariDatumDo is recorded there and, unless a fill is running, reloads
    ''' through Popuni. An earlier or equal end only rebuilds the filter over the rows already
    ''' cached. Example: stored end on day 10 and a new end on day 15 reload; setting day 12
    ''' afterwards keeps the cache and trims the view by filter.
    ''' </summary>
    Public Property DatumDo() As Date
        Get
            Return m_DatumDo
        End Get
        Set(ByVal Value As Date)
            m_DatumDo = Value
            If _StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                If Not _Popunajavam Then Call Popuni()
            End If
            Call FilterString()
        End Set
    End Property

    ''' <summary>
    ''' -1 removes the partner condition; every set rebuilds the filter and the totals.
    ''' </summary>
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(ByVal Value As Integer)
            m_Partner = Value
            Call FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Assignments are ignored; the getter returns the table created in InicijalizirajTablice.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal Value As DataTable)

        End Set
    End Property

    ''' <summary>
    ''' The cached Iznos holds the stored Iznos plus Rabat (see Popuni), so these four figures cover
    ''' that combined value. Each aggregate setter stores its value and raises PropertyChanged under
    ''' its own name.
    ''' </summary>
    Public Property IznosSUM() As Decimal
        Get
            Return m_IznosSUM
        End Get
        Set(ByVal Value As Decimal)
            m_IznosSUM = Value
            NotifyPropertyChanged("IznosSUM")
        End Set
    End Property

    Public Property IznosMAX() As Decimal
        Get
            Return m_IznosMAX
        End Get
        Set(ByVal Value As Decimal)
            m_IznosMAX = Value
            NotifyPropertyChanged("IznosMAX")
        End Set
    End Property


    Public Property IznosMIN() As Decimal
        Get
            Return m_IznosMIN
        End Get
        Set(ByVal Value As Decimal)
            m_IznosMIN = Value
            NotifyPropertyChanged("IznosMIN")
        End Set
    End Property

    Public Property IznosAVG() As Decimal
        Get
            Return m_IznosAVG
        End Get
        Set(ByVal Value As Decimal)
            m_IznosAVG = Value
            NotifyPropertyChanged("IznosAVG")
        End Set
    End Property

    ''' <summary>
    ''' Rabat figures read the Rabat column as loaded; this amount is also part of the cached Iznos.
    ''' </summary>
    Public Property RabatSUM() As Decimal
        Get
            Return m_RabatSUM
        End Get
        Set(ByVal Value As Decimal)
            m_RabatSUM = Value
            NotifyPropertyChanged("RabatSUM")
        End Set
    End Property

    Public Property RabatMAX() As Decimal
        Get
            Return m_RabatMAX
        End Get
        Set(ByVal Value As Decimal)
            m_RabatMAX = Value
            NotifyPropertyChanged("RabatMAX")
        End Set
    End Property

    Public Property RabatMIN() As Decimal
        Get
            Return m_RabatMIN
        End Get
        Set(ByVal Value As Decimal)
            m_RabatMIN = Value
            NotifyPropertyChanged("RabatMIN")
        End Set
    End Property

    Public Property RabatAVG() As Decimal
        Get
            Return m_RabatAVG
        End Get
        Set(ByVal Value As Decimal)
            m_RabatAVG = Value
            NotifyPropertyChanged("RabatAVG")
        End Set
    End Property

    ''' <summary>
    ''' Popust figures read the Popust column, which Popuni fills from the stored Skonto.
    ''' </summary>
    Public Property PopustSUM() As Decimal
        Get
            Return m_PopustSUM
        End Get
        Set(ByVal Value As Decimal)
            m_PopustSUM = Value
            NotifyPropertyChanged("PopustSUM")
        End Set
    End Property

    Public Property PopustMAX() As Decimal
        Get
            Return m_PopustMAX
        End Get
        Set(ByVal Value As Decimal)
            m_PopustMAX = Value
            NotifyPropertyChanged("PopustMAX")
        End Set
    End Property

    Public Property PopustMIN() As Decimal
        Get
            Return m_PopustMIN
        End Get
        Set(ByVal Value As Decimal)
            m_PopustMIN = Value
            NotifyPropertyChanged("PopustMIN")
        End Set
    End Property

    Public Property PopustAVG() As Decimal
        Get
            Return m_PopustAVG
        End Get
        Set(ByVal Value As Decimal)
            m_PopustAVG = Value
            NotifyPropertyChanged("PopustAVG")
        End Set
    End Property

    ''' <summary>
    ''' Ukupno figures read the stored Ukupno copied unchanged by Popuni.
    ''' </summary>
    Public Property UkupnoSUM() As Decimal
        Get
            Return m_UkupnoSUM
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoSUM = Value
            NotifyPropertyChanged("UkupnoSUM")
        End Set
    End Property

    Public Property UkupnoMAX() As Decimal
        Get
            Return m_UkupnoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoMAX = Value
            NotifyPropertyChanged("UkupnoMAX")
        End Set
    End Property


    Public Property UkupnoMIN() As Decimal
        Get
            Return m_UkupnoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoMIN = Value
            NotifyPropertyChanged("UkupnoMIN")
        End Set
    End Property

    Public Property UkupnoAVG() As Decimal
        Get
            Return m_UkupnoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_UkupnoAVG = Value
            NotifyPropertyChanged("UkupnoAVG")
        End Set
    End Property

    ''' <summary>
    ''' Porez figures read the stored Porez copied unchanged by Popuni.
    ''' </summary>
    Public Property PorezSUM() As Decimal
        Get
            Return m_PorezSUM
        End Get
        Set(ByVal Value As Decimal)
            m_PorezSUM = Value
            NotifyPropertyChanged("PorezSUM")
        End Set
    End Property

    Public Property PorezMAX() As Decimal
        Get
            Return m_PorezMAX
        End Get
        Set(ByVal Value As Decimal)
            m_PorezMAX = Value
            NotifyPropertyChanged("PorezMAX")
        End Set
    End Property


    Public Property PorezMIN() As Decimal
        Get
            Return m_PorezMIN
        End Get
        Set(ByVal Value As Decimal)
            m_PorezMIN = Value
            NotifyPropertyChanged("PorezMIN")
        End Set
    End Property

    Public Property PorezAVG() As Decimal
        Get
            Return m_PorezAVG
        End Get
        Set(ByVal Value As Decimal)
            m_PorezAVG = Value
            NotifyPropertyChanged("PorezAVG")
        End Set
    End Property

    ''' <summary>
    ''' These figures read the column spelled Sveukupno in m_Tablica.
    ''' </summary>
    Public Property SveUkupnoSUM() As Decimal
        Get
            Return m_SveUkupnoSUM
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoSUM = Value
            NotifyPropertyChanged("SveUkupnoSUM")
        End Set
    End Property

    Public Property SveUkupnoMAX() As Decimal
        Get
            Return m_SveUkupnoMAX
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMAX = Value
            NotifyPropertyChanged("SveUkupnoMAX")
        End Set
    End Property


    Public Property SveUkupnoMIN() As Decimal
        Get
            Return m_SveUkupnoMIN
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoMIN = Value
            NotifyPropertyChanged("SveUkupnoMIN")
        End Set
    End Property

    Public Property SveUkupnoAVG() As Decimal
        Get
            Return m_SveUkupnoAVG
        End Get
        Set(ByVal Value As Decimal)
            m_SveUkupnoAVG = Value
            NotifyPropertyChanged("SveUkupnoAVG")
        End Set
    End Property

#End Region

#End Region

#Region " Privatne metode objekta"

    ''' <summary>
    ''' Recomputes all twenty-four totals with DataTable.Compute. Each counts only rows where its
    ''' column is not null, m_StringFilter holds and storno = 0. A failing Compute sets that total
    ''' to 0: when no row matches, Compute returns DBNull, which does not convert to Decimal. Before
    ''' any filter exists, the expression contains "AND  AND" and does not parse. Example: matching
    ''' Iznos values 100, 50 and 30 plus a storno row of 70 give SUM 180, MAX 100, MIN 30, AVG 60.
    ''' </summary>
    Private Sub Tabla_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Returns at once during bulk fills; Popuni calls this handler itself once its load is
        ' done.
        If _Popunajavam Then Exit Sub
        Try
            Me.IznosSUM = m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.IznosSUM = 0
        End Try
        Try
            Me.IznosMAX = m_Tablica.Compute("MAX(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.IznosMAX = 0
        End Try
        Try
            Me.IznosMIN = m_Tablica.Compute("MIN(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.IznosMIN = 0
        End Try
        Try
            Me.IznosAVG = m_Tablica.Compute("AVG(Iznos)", "Iznos IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.IznosAVG = 0
        End Try

        ' The remaining groups repeat the same four Compute calls for another column. Each setter
        ' raises its own PropertyChanged, so one recompute raises twenty-four events.
        Try
            Me.RabatSUM = m_Tablica.Compute("SUM(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.RabatSUM = 0
        End Try
        Try
            Me.RabatMAX = m_Tablica.Compute("MAX(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.RabatMAX = 0
        End Try
        Try
            Me.RabatMIN = m_Tablica.Compute("MIN(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.RabatMIN = 0
        End Try
        Try
            Me.RabatAVG = m_Tablica.Compute("AVG(Rabat)", "Rabat IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.RabatAVG = 0
        End Try

        Try
            Me.PopustSUM = m_Tablica.Compute("SUM(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PopustSUM = 0
        End Try
        Try
            Me.PopustMAX = m_Tablica.Compute("MAX(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PopustMAX = 0
        End Try
        Try
            Me.PopustMIN = m_Tablica.Compute("MIN(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PopustMIN = 0
        End Try
        Try
            Me.PopustAVG = m_Tablica.Compute("AVG(Popust)", "Popust IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PopustAVG = 0
        End Try

        Try
            Me.UkupnoSUM = m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.UkupnoSUM = 0
        End Try
        Try
            Me.UkupnoMAX = m_Tablica.Compute("MAX(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.UkupnoMAX = 0
        End Try
        Try
            Me.UkupnoMIN = m_Tablica.Compute("MIN(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.UkupnoMIN = 0
        End Try
        Try
            Me.UkupnoAVG = m_Tablica.Compute("AVG(Ukupno)", "Ukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.UkupnoAVG = 0
        End Try

        Try
            Me.PorezSUM = m_Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PorezSUM = 0
        End Try
        Try
            Me.PorezMAX = m_Tablica.Compute("MAX(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PorezMAX = 0
        End Try
        Try
            Me.PorezMIN = m_Tablica.Compute("MIN(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PorezMIN = 0
        End Try
        Try
            Me.PorezAVG = m_Tablica.Compute("AVG(Porez)", "Porez IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.PorezAVG = 0
        End Try

        Try
            Me.SveUkupnoSUM = m_Tablica.Compute("SUM(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.SveUkupnoSUM = 0
        End Try
        Try
            Me.SveUkupnoMAX = m_Tablica.Compute("MAX(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.SveUkupnoMAX = 0
        End Try
        Try
            Me.SveUkupnoMIN = m_Tablica.Compute("MIN(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.SveUkupnoMIN = 0
        End Try
        Try
            Me.SveUkupnoAVG = m_Tablica.Compute("AVG(Sveukupno)", "Sveukupno IS NOT NULL AND " & m_StringFilter & " AND storno = 0")
        Catch ex As Exception : Me.SveUkupnoAVG = 0
        End Try

    End Sub

#Region " Destruktor objekta "

    ''' <summary>
    ''' Set after the first Dispose so that later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disposes m_Tablica and sets kDostavnice to Nothing, whatever the value of disposing.
        If Not Me.disposedValue Then
            ' free your own state (unmanaged objects).
            ' set large fields to null.
            m_Tablica.Dispose()
            kDostavnice = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs the cleanup, then calls SuppressFinalize, the usual IDisposable pairing.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

#Region " Storno Fakture i povrata"

    ''' <summary>
    ''' Reverses one header record in a single transaction. When storno is 0 and the record has no
    ''' IDFaktura, the quantities of its artikal = 1 lines and of their DostavnicaNormativ rows go
    ''' back into Artikli, in the database and in kGlavna.TablaArtikli. Then the record gets storno
    ''' = 1 and IDFaktura NULL. Success commits and returns True. Any failure rolls back, reverts
    ''' the in-memory quantities, shows the message and returns False.
    ''' </summary>
    Public Function StornoDostavnice(ByVal m_IDFakture As Integer, ByVal storno As Integer) As Boolean
        Dim trans As SQLiteTransaction = Nothing
        Using LocalConnection As New SQLiteConnection(kGlavna.PutDoBaze)
            Try
                Dim m_SQLiteCommand As SQLiteCommand
                ' The ID must be among the cached rows; otherwise m_FA(0) throws and the method
                ' ends in the Catch before any transaction exists.
                Dim m_FA() As DataRow = m_Tablica.Select("ID = " & m_IDFakture.ToString)
                Dim Vraceno As Boolean
                If Not m_FA(0)("IDFaktura").Equals(DBNull.Value) Then Vraceno = True
                ' kGlavna.Popunjavam stays True until the Finally. AcceptChanges sets a baseline
                ' for kGlavna.TablaArtikli, so the RejectChanges in the Catch undoes only the
                ' quantity edits made below.
                kGlavna.Popunjavam = True
                kGlavna.TablaArtikli.AcceptChanges()
                LocalConnection.Open()
                trans = LocalConnection.BeginTransaction
                m_SQLiteCommand = New SQLiteCommand(String.Empty, LocalConnection)
                m_SQLiteCommand.Transaction = trans

                ' povratnica
                If storno = 0 And Not Vraceno Then
                    Dim TablaarTIKLI As New DataTable
                    With TablaarTIKLI.Columns
                        .Add("ID_Artikla", GetType(Integer))
                        .Add("Kolicina", GetType(Decimal))
                    End With
                    ' Both halves yield (IDArtikal, quantity). Direct lines give their own
                    ' Kolicina, and each DostavnicaNormativ row gives its Kolicina times the
                    ' parent line's Kolicina; for example, 0.5 on a line of 4 returns 2.
                    Dim strUpit As String = "SELECT IDArtikal, Kolicina FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND artikal = 1 " &
                    "UNION " &
                    "SELECT DostavnicaNormativ.IDArtikal, DostavnicaNormativ.Kolicina * DostavnicaArtikli.Kolicina " &
                    "FROM DostavnicaNormativ " &
                    "LEFT OUTER JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID  " &
                    "WHERE DostavnicaNormativ.IDDostavnica = @IDFakture " &
                    "AND DostavnicaNormativ.Artikal = 1"

                    ' With Sustav 1 the whole query is swapped for the same text over the Malo
                    ' tables.
                    If _Sustav = 1 Then strUpit = "SELECT IDArtikal, Kolicina FROM DostavnicaMaloArtikli WHERE IDDostavnica = @IDFakture AND artikal = 1 " &
                    "UNION " &
                    "SELECT DostavnicaMaloNormativ.IDArtikal, DostavnicaMaloNormativ.Kolicina * DostavnicaMaloArtikli.Kolicina " &
                    "FROM DostavnicaMaloNormativ " &
                    "LEFT OUTER JOIN DostavnicaMaloArtikli ON DostavnicaMaloNormativ.IDDostavnicaArtikli = DostavnicaMaloArtikli.ID  " &
                    "WHERE DostavnicaMaloNormativ.IDDostavnica = @IDFakture " &
                    "AND DostavnicaMaloNormativ.Artikal = 1"
                    m_SQLiteCommand.CommandText = strUpit
                    With m_SQLiteCommand.Parameters
                        .Clear()
                        .AddWithValue("@IDFakture", m_IDFakture)
                    End With
                    ' Rows are buffered in a DataTable first, so the reader is closed before the
                    ' same command object is reused for the UPDATEs.
                    Dim ArtiklReader As SQLiteDataReader = m_SQLiteCommand.ExecuteReader
                    With ArtiklReader
                        Do While .Read
                            Dim NoviRed As DataRow = TablaarTIKLI.NewRow
                            For colomn As Integer = 0 To .FieldCount - 1
                                NoviRed.Item(colomn) = .Item(colomn)
                            Next
                            TablaarTIKLI.Rows.Add(NoviRed)
                        Loop
                        .Close()
                    End With
                    ' The reused command gets two typed parameters, filled per buffered row; each
                    ' UPDATE adds that quantity back to the matching Artikli record.
                    If TablaarTIKLI.Rows.Count > 0 Then
                        m_SQLiteCommand.CommandText = "UPDATE Artikli SET kolicina = kolicina + @kolicina WHERE ID = @IDArtikla"
                        With m_SQLiteCommand.Parameters
                            .Clear()
                            .Add(New SQLiteParameter("@IDArtikla", DbType.Int32))
                            .Add(New SQLiteParameter("@kolicina", DbType.Decimal))
                        End With
                        For ctr = 0 To TablaarTIKLI.Rows.Count - 1
                            m_SQLiteCommand.Parameters(0).Value = TablaarTIKLI.Rows(ctr).Item(0)
                            m_SQLiteCommand.Parameters(1).Value = TablaarTIKLI.Rows(ctr).Item(1)
                            ' The cached article changes only when the database update touched
                            ' exactly one row and exactly one cached row has that ID.
                            If m_SQLiteCommand.ExecuteNonQuery = 1 Then
                                m_FA = kGlavna.TablaArtikli.Select("ID = " & TablaarTIKLI.Rows(ctr).Item(0).ToString, String.Empty)
                                If m_FA.Length = 1 Then
                                    m_FA(0)("Kolicina") = CDec(m_FA(0)("Kolicina")) + CDec(TablaarTIKLI.Rows(ctr).Item(1))
                                End If
                            End If
                        Next
                    End If
                End If

                ' Runs on every call, whatever storno and IDFaktura were, marking the record and
                ' clearing its link.
                Dim str_Upit As String = "UPDATE Dostavnice SET storno = 1, IDFaktura = NULL WHERE ID = " & m_IDFakture.ToString
                If _Sustav = 1 Then str_Upit = str_Upit.Replace("Dostavnice", "DostavniceMalo")
                m_SQLiteCommand.CommandText = str_Upit
                Dim retval As Integer = m_SQLiteCommand.ExecuteNonQuery()
                ' The commit needs exactly one updated header row; any other count throws, so the
                ' Catch rolls everything back. AcceptChanges after the commit fixes the in-memory
                ' quantities as the new baseline.
                If retval = 1 Then
                    StornoDostavnice = True
                    trans.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Storniranje otpremnice nije uspijelo !!!")
                End If
            Catch ex As Exception
                StornoDostavnice = False
                If Not trans Is Nothing Then trans.Rollback()
                kGlavna.TablaArtikli.RejectChanges()
                MsgBox(ex.Message)
            Finally
                LocalConnection.Close()
                ' Reset in the Finally, so it clears on both success and failure.
                kGlavna.Popunjavam = False
            End Try
        End Using
    End Function
#End Region

#Region " Renumeriranje"
    ''' <summary>
    ''' Renumbers every header record in the year of DatumOd as 1, 2, 3 ... in Datum order, inside
    ''' one transaction. It then updates BrojInt and the Broj text of those rows that are cached.
    ''' Returns True after the commit, or False after a rollback and a message.
    ''' </summary>
    Public Function Renumeriraj() As Boolean
        Dim trans As SQLiteTransaction = Nothing
        Using LocalniConnection As New SQLiteConnection(kGlavna.PutDoBaze)
            Try
                Dim Counter As Integer
                Dim Reader As SQLiteDataReader
                Dim BrojacFakture As SQLiteCommand
                Dim Dostavnice() As DataRow
                Dim Novi_Broj As DictionaryEntry
                ' Keeps RowChanged from recomputing totals for each edited cached row; the flag is
                ' reset in the Finally, and no recompute follows.
                _Popunajavam = True
                Dim Brojevi As New Hashtable
                LocalniConnection.Open()
                trans = LocalniConnection.BeginTransaction
                ' The year is compared as text through strftime('%Y', datum), so records outside
                ' the cached date range but in the same year are renumbered too.
                BrojacFakture = New SQLiteCommand("SELECT ID FROM Dostavnice WHERE strftime('%Y',datum) = '" & m_DatumOd.Year.ToString & "' ORDER BY Datum", LocalniConnection)
                ' The surrounding spaces match " Dostavnice " in both the FROM text and the UPDATE
                ' text.
                If _Sustav = 1 Then BrojacFakture.CommandText = BrojacFakture.CommandText.Replace(" Dostavnice ", " DostavniceMalo ")
                BrojacFakture.Transaction = trans

                Reader = BrojacFakture.ExecuteReader
                Counter = 1
                With Reader
                    Do While .Read
                        ' Maps each ID to its new number. Add throws on a repeated key, which
                        ' rolls the whole renumbering back.
                        Brojevi.Add(.Item(0), Counter)
                        Counter = Counter + 1
                    Loop
                    .Close()
                End With
                ' Hashtable order is arbitrary, but each entry carries its own number, so the
                ' update order does not change the result.
                Dim hsEnumerator As IDictionaryEnumerator = Brojevi.GetEnumerator()
                While hsEnumerator.MoveNext()
                    Novi_Broj = CType(hsEnumerator.Current, DictionaryEntry)
                    BrojacFakture.CommandText = "UPDATE Dostavnice SET Broj = " & Novi_Broj.Value.ToString & " WHERE ID = " & Novi_Broj.Key.ToString
                    If _Sustav = 1 Then BrojacFakture.CommandText = BrojacFakture.CommandText.Replace(" Dostavnice ", " DostavniceMalo ")
                    ' A cached row is touched only when the UPDATE changed a row and that ID is
                    ' cached. Its text is rebuilt with the same three modes as in Popuni, but from
                    ' the new BrojInt.
                    If BrojacFakture.ExecuteNonQuery > 0 Then
                        Dostavnice = m_Tablica.Select("ID=" & Novi_Broj.Key.ToString)
                        If Dostavnice.Length = 1 Then
                            ' New number 5 in mode 0 gives "005/" plus the year of the row's
                            ' Datum.
                            Dostavnice(0)("BrojInt") = Novi_Broj.Value
                            Select Case _Numeriranje
                                Case 0
                                    Dostavnice(0)("Broj") = Format(Dostavnice(0)("BrojInt"), "00#") & "/" & Format(Dostavnice(0)("Datum"), "yyyy")
                                Case 1
                                    Dostavnice(0)("Broj") = Format(Dostavnice(0)("Datum"), "yyyy") & "-" & Format(Dostavnice(0)("Datum"), "MM") & Format(Dostavnice(0)("BrojInt"), "00#")
                                Case 2
                                    If kSettings.NumeriranjeCustomString.Length > 0 Then
                                        Dim St As String = kSettings.NumeriranjeCustomString
                                        St = St.Replace("<G>", Format(Dostavnice(0)("Datum"), "%y"))
                                        St = St.Replace("<GG>", Format(Dostavnice(0)("Datum"), "yy"))
                                        St = St.Replace("<GGG>", Format(Dostavnice(0)("Datum"), "yyy"))
                                        St = St.Replace("<GGGG>", Format(Dostavnice(0)("Datum"), "yyyy"))
                                        St = St.Replace("<M>", Format(Dostavnice(0)("Datum"), "%M"))
                                        St = St.Replace("<MM>", Format(Dostavnice(0)("Datum"), "MM"))
                                        St = St.Replace("<MMM>", Format(Dostavnice(0)("Datum"), "MMM"))
                                        St = St.Replace("<MMMM>", Format(Dostavnice(0)("Datum"), "MMMM"))
                                        St = St.Replace("<D>", Format(Dostavnice(0)("Datum"), "%d"))
                                        St = St.Replace("<DD>", Format(Dostavnice(0)("Datum"), "dd"))
                                        St = St.Replace("<DDD>", Format(Dostavnice(0)("Datum"), "ddd"))
                                        St = St.Replace("<DDDD>", Format(Dostavnice(0)("Datum"), "dddd"))
                                        St = St.Replace("<B>", Dostavnice(0)("BrojInt").ToString)
                                        Dim StFormat, ponavljaj As String : Dim Brojac, Brojac1 As Integer
                                        For i = 2 To St.Length - 1
                                            StFormat = "<" : For Brojac = 0 To i : StFormat = StFormat & "B" : Next : StFormat = StFormat & ">"
                                            ponavljaj = String.Empty : For Brojac1 = 0 To i - 1 : ponavljaj = ponavljaj & "0" : Next : ponavljaj = ponavljaj & "#"
                                            St = St.Replace(StFormat, Format(Dostavnice(0)("BrojInt"), ponavljaj))
                                        Next
                                        If Not IsDBNull(Dostavnice(0)("BrojDodatno")) Then
                                            St = St.Replace("<DODATNO>", Dostavnice(0)("BrojDodatno").ToString)
                                        Else
                                            St = St.Replace("<DODATNO>", String.Empty)
                                        End If
                                        Dostavnice(0)("Broj") = St
                                    Else
                                        Dostavnice(0)("Broj") = Format(Dostavnice(0)("BrojInt"), "00#") & "/" & Format(Dostavnice(0)("Datum"), "yyyy")
                                    End If
                            End Select
                        End If

                    End If
                End While
                ' The commit comes only after every UPDATE succeeded; one failing statement rolls
                ' back every number of the year.
                trans.Commit()
                Renumeriraj = True
            Catch ex As Exception
                Renumeriraj = False
                If Not trans Is Nothing Then trans.Rollback()
                MsgBox(ex.Message)
            Finally
                LocalniConnection.Close()
                _Popunajavam = False
            End Try
        End Using
    End Function
#End Region
    ''' <summary>
    ''' Deletes one header record and its dependent rows in one transaction. Quantities are returned
    ''' exactly as in StornoDostavnice (only when storno is 0 and IDFaktura is empty). Then item
    ''' lines, DostavnicaNormativ rows and DostavnicaPrivitci rows are deleted, and the header last.
    ''' Success needs exactly one deleted header row; otherwise, or on any error, everything rolls
    ''' back, in-memory quantities are reverted, and False is returned.
    ''' </summary>
    Public Function BrisiDostavnicu(ByVal m_IDFakture As Integer, ByVal storno As Integer) As Boolean
        Dim trans As SQLiteTransaction = Nothing
        Using LocalConnection As New SQLiteConnection(kGlavna.PutDoBaze)
            Try
                Dim m_SQLiteCommand As SQLiteCommand
                ' The ID must be cached: m_FA(0) throws otherwise, ending in the Catch before a
                ' transaction starts.
                Dim m_FA() As DataRow = m_Tablica.Select("ID = " & m_IDFakture.ToString)
                Dim Vraceno As Boolean
                If Not m_FA(0)("IDFaktura").Equals(DBNull.Value) Then Vraceno = True
                kGlavna.Popunjavam = True
                kGlavna.TablaArtikli.AcceptChanges()
                LocalConnection.Open()
                trans = LocalConnection.BeginTransaction
                m_SQLiteCommand = New SQLiteCommand(String.Empty, LocalConnection)
                m_SQLiteCommand.Transaction = trans

                ' povratnica
                If storno = 0 And Not Vraceno Then
                    Dim TablaarTIKLI As New DataTable
                    With TablaarTIKLI.Columns
                        .Add("ID_Artikla", GetType(Integer))
                        .Add("Kolicina", GetType(Decimal))
                    End With
                    Dim strUpit As String = "SELECT IDArtikal, Kolicina FROM DostavnicaArtikli WHERE IDDostavnica = @IDFakture AND artikal = 1 " &
                    "UNION " &
                    "SELECT DostavnicaNormativ.IDArtikal, DostavnicaNormativ.Kolicina * DostavnicaArtikli.Kolicina " &
                    "FROM DostavnicaNormativ " &
                    "LEFT OUTER JOIN DostavnicaArtikli ON DostavnicaNormativ.IDDostavnicaArtikli = DostavnicaArtikli.ID  " &
                    "WHERE DostavnicaNormativ.IDDostavnica = @IDFakture " &
                    "AND DostavnicaNormativ.Artikal = 1"
                    If _Sustav = 1 Then strUpit = "SELECT IDArtikal, Kolicina FROM DostavnicaMaloArtikli WHERE IDDostavnica = @IDFakture AND artikal = 1 " &
                    "UNION " &
                    "SELECT DostavnicaMaloNormativ.IDArtikal, DostavnicaMaloNormativ.Kolicina * DostavnicaMaloArtikli.Kolicina " &
                    "FROM DostavnicaMaloNormativ " &
                    "LEFT OUTER JOIN DostavnicaMaloArtikli ON DostavnicaMaloNormativ.IDDostavnicaArtikli = DostavnicaMaloArtikli.ID  " &
                    "WHERE DostavnicaMaloNormativ.IDDostavnica = @IDFakture " &
                    "AND DostavnicaMaloNormativ.Artikal = 1"

                    m_SQLiteCommand.CommandText = strUpit
                    With m_SQLiteCommand.Parameters
                        .Clear()
                        .AddWithValue("@IDFakture", m_IDFakture)
                    End With
                    Dim ArtiklReader As SQLiteDataReader = m_SQLiteCommand.ExecuteReader
                    With ArtiklReader
                        Do While .Read
                            Dim NoviRed As DataRow = TablaarTIKLI.NewRow
                            For colomn As Integer = 0 To .FieldCount - 1
                                NoviRed.Item(colomn) = .Item(colomn)
                            Next
                            TablaarTIKLI.Rows.Add(NoviRed)
                        Loop
                        .Close()
                    End With
                    If TablaarTIKLI.Rows.Count > 0 Then
                        m_SQLiteCommand.CommandText = "UPDATE Artikli SET kolicina = kolicina + @kolicina WHERE ID = @IDArtikla"
                        With m_SQLiteCommand.Parameters
                            .Clear()
                            .Add(New SQLiteParameter("@IDArtikla", DbType.Int32))
                            .Add(New SQLiteParameter("@kolicina", DbType.Decimal))
                        End With
                        For ctr = 0 To TablaarTIKLI.Rows.Count - 1
                            m_SQLiteCommand.Parameters(0).Value = TablaarTIKLI.Rows(ctr).Item(0)
                            m_SQLiteCommand.Parameters(1).Value = TablaarTIKLI.Rows(ctr).Item(1)
                            If m_SQLiteCommand.ExecuteNonQuery = 1 Then
                                m_FA = kGlavna.TablaArtikli.Select("ID = " & TablaarTIKLI.Rows(ctr).Item(0).ToString, String.Empty)
                                If m_FA.Length = 1 Then
                                    m_FA(0)("Kolicina") = CDec(m_FA(0)("Kolicina")) + CDec(TablaarTIKLI.Rows(ctr).Item(1))
                                End If
                            End If
                        Next
                    End If
                End If

                ' Dependent rows go first and their counts are not checked, so a record with no
                ' lines can still be deleted.
                Dim str_Upit As String = "DELETE FROM DostavnicaArtikli WHERE IDDostavnica = " & m_IDFakture.ToString
                If _Sustav = 1 Then str_Upit = str_Upit.Replace("DostavnicaArtikli", "DostavnicaMaloArtikli")
                m_SQLiteCommand.CommandText = str_Upit
                m_SQLiteCommand.ExecuteNonQuery()

                str_Upit = "DELETE FROM DostavnicaNormativ WHERE IDDostavnica = " & m_IDFakture.ToString
                If _Sustav = 1 Then str_Upit = str_Upit.Replace("DostavnicaNormativ", "DostavnicaMaloNormativ")
                m_SQLiteCommand.CommandText = str_Upit
                m_SQLiteCommand.ExecuteNonQuery()

                str_Upit = "DELETE FROM DostavnicaPrivitci WHERE IDDostavnica = " & m_IDFakture.ToString
                If _Sustav = 1 Then str_Upit = str_Upit.Replace("DostavnicaPrivitci", "DostavnicaMaloPrivitci")
                m_SQLiteCommand.CommandText = str_Upit
                m_SQLiteCommand.ExecuteNonQuery()

                str_Upit = "DELETE FROM Dostavnice WHERE ID = " & m_IDFakture.ToString
                If _Sustav = 1 Then str_Upit = str_Upit.Replace("Dostavnice", "DostavniceMalo")
                m_SQLiteCommand.CommandText = str_Upit
                Dim retval As Integer = m_SQLiteCommand.ExecuteNonQuery()
                ' Same commit rule as StornoDostavnice: exactly one header row, or a rollback.
                If retval = 1 Then
                    BrisiDostavnicu = True
                    trans.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Brisanje otpremnice nije uspijelo !!!")
                End If
            Catch ex As Exception
                BrisiDostavnicu = False
                If Not trans Is Nothing Then trans.Rollback()
                kGlavna.TablaArtikli.RejectChanges()
                MsgBox(ex.Message)
            Finally
                LocalConnection.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Write-only. Switches the display mode and rebuilds Broj for every cached row from BrojInt,
    ''' Datum and BrojDodatno, with the same rules as Popuni; values outside 0 to 2 leave Broj
    ''' unchanged. AcceptChanges before and after leaves each row Unchanged, so the rewrite is not a
    ''' pending edit. Each edit fires RowChanged, so totals are recomputed per row unless
    ''' _Popunajavam is set. Example: BrojInt 42 in mode 0 gives "042/" plus the year.
    ''' </summary>
    Public WriteOnly Property Numeriranje() As Byte
        Set(ByVal value As Byte)
            _Numeriranje = value
            If Tablica.Rows.Count > 0 Then
                Tablica.AcceptChanges()
                For ctr As Integer = 0 To Tablica.Rows.Count - 1
                    Select Case _Numeriranje
                        Case 0
                            Tablica.Rows(ctr).Item("Broj") = Format(Tablica.Rows(ctr).Item("BrojInt"), "00#") & "/" & Format(Tablica.Rows(ctr).Item("Datum"), "yyyy")
                        Case 1
                            Tablica.Rows(ctr).Item("Broj") = Format(Tablica.Rows(ctr).Item("Datum"), "yyyy") & "-" & Format(Tablica.Rows(ctr).Item("Datum"), "MM") & Format(Tablica.Rows(ctr).Item("BrojInt"), "00#")
                        Case 2
                            ' An empty template falls back to the mode 0 text.
                            If kSettings.NumeriranjeCustomString.Length > 0 Then
                                Dim St As String = kSettings.NumeriranjeCustomString
                                St = St.Replace("<G>", Format(Tablica.Rows(ctr).Item("Datum"), "%y"))
                                St = St.Replace("<GG>", Format(Tablica.Rows(ctr).Item("Datum"), "yy"))
                                St = St.Replace("<GGG>", Format(Tablica.Rows(ctr).Item("Datum"), "yyy"))
                                St = St.Replace("<GGGG>", Format(Tablica.Rows(ctr).Item("Datum"), "yyyy"))
                                St = St.Replace("<M>", Format(Tablica.Rows(ctr).Item("Datum"), "%M"))
                                St = St.Replace("<MM>", Format(Tablica.Rows(ctr).Item("Datum"), "MM"))
                                St = St.Replace("<MMM>", Format(Tablica.Rows(ctr).Item("Datum"), "MMM"))
                                St = St.Replace("<MMMM>", Format(Tablica.Rows(ctr).Item("Datum"), "MMMM"))
                                St = St.Replace("<D>", Format(Tablica.Rows(ctr).Item("Datum"), "%d"))
                                St = St.Replace("<DD>", Format(Tablica.Rows(ctr).Item("Datum"), "dd"))
                                St = St.Replace("<DDD>", Format(Tablica.Rows(ctr).Item("Datum"), "ddd"))
                                St = St.Replace("<DDDD>", Format(Tablica.Rows(ctr).Item("Datum"), "dddd"))
                                St = St.Replace("<B>", Tablica.Rows(ctr).Item("BrojInt").ToString)
                                Dim StFormat, ponavljaj As String : Dim Brojac, Brojac1 As Integer
                                ' Pads the number for tokens of three or more B's, as in Popuni:
                                ' "<BBBB>" with BrojInt 42 gives "0042".
                                For i = 2 To St.Length - 1
                                    StFormat = "<" : For Brojac = 0 To i : StFormat = StFormat & "B" : Next : StFormat = StFormat & ">"
                                    ponavljaj = String.Empty : For Brojac1 = 0 To i - 1 : ponavljaj = ponavljaj & "0" : Next : ponavljaj = ponavljaj & "#"
                                    St = St.Replace(StFormat, Format(Tablica.Rows(ctr).Item("BrojInt"), ponavljaj))
                                Next
                                If Not IsDBNull(Tablica.Rows(ctr).Item("BrojDodatno")) Then
                                    St = St.Replace("<DODATNO>", Tablica.Rows(ctr).Item("BrojDodatno").ToString)
                                Else
                                    St = St.Replace("<DODATNO>", String.Empty)
                                End If
                                Tablica.Rows(ctr).Item("Broj") = St
                            Else
                                Tablica.Rows(ctr).Item("Broj") = Format(Tablica.Rows(ctr).Item("BrojInt"), "00#") & "/" & Format(Tablica.Rows(ctr).Item("Datum"), "yyyy")
                            End If
                    End Select
                Next
                Tablica.AcceptChanges()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Raises PropertyChanged with the given property name; in this class the aggregate setters
    ''' call it.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region

End Class
