' Keeps an in-memory DataTable of DostavniceDobavljaca rows. Popuni loads it for the widest date
' window requested so far, and a row-filter string built by FilterString or PopuniFilter narrows
' what is totalled. Every table change or filter change runs Tabla_RowChanged, which recomputes
' sum, maximum, minimum and average of seven money columns over matching rows whose storno is 0,
' and raises PropertyChanged for each. Moving DatumOd earlier or DatumDo later reloads from the
' database; other filter changes only rebuild the string. Storno and BrisiFakturu each work in one
' SQLite transaction, reverse article quantities, unlink related rows in the database and in
' loaded tables, and log through bLog on success.
Imports System.ComponentModel
Imports System.Data.SQLite

''' <summary>
''' The constructor stores each new instance in kDostavniceDobavljaca and Dispose sets that variable
''' back to Nothing, so it refers to the most recently constructed instance until that one is
''' disposed.
''' </summary>
Public Class DostavniceDobavljaca
    Implements INotifyPropertyChanged, IDisposable
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Holds every row dated within the widest loaded window (_StariDatumOd to _StariDatumDo). The
    ''' current DatumOd/DatumDo, Partner and IDOperater do not remove rows; they only narrow the
    ''' view and the totals through m_StringFilter.
    ''' </summary>
    Private m_Tablica As DataTable
    ''' <summary>
    ''' These 28 fields hold SUM, MAX, MIN and AVG for each of Iznos, Prodaja, Ukupno, Porez, Rabat,
    ''' Kupovna and Ovisni. Tabla_RowChanged writes them through the matching properties, and they
    ''' read 0 when the table is empty or a computation fails.
    ''' </summary>
    Private m_IznosSUM As Decimal
    Private m_IznosMAX As Decimal
    Private m_IznosMIN As Decimal
    Private m_IznosAVG As Decimal
    Private m_ProdajaSUM As Decimal
    Private m_ProdajaMAX As Decimal
    Private m_ProdajaMIN As Decimal
    Private m_ProdajaAVG As Decimal
    Private m_UkupnoSUM As Decimal
    Private m_UkupnoMAX As Decimal
    Private m_UkupnoMIN As Decimal
    Private m_UkupnoAVG As Decimal
    Private m_PorezSUM As Decimal
    Private m_PorezMAX As Decimal
    Private m_PorezMIN As Decimal
    Private m_PorezAVG As Decimal
    Private m_RabatSUM As Decimal
    Private m_RabatMAX As Decimal
    Private m_RabatMIN As Decimal
    Private m_RabatAVG As Decimal
    Private m_KupovnaSUM As Decimal
    Private m_KupovnaMAX As Decimal
    Private m_KupovnaMIN As Decimal
    Private m_KupovnaAVG As Decimal
    Private m_OvisniSUM As Decimal
    Private m_OvisniMAX As Decimal
    Private m_OvisniMIN As Decimal
    Private m_OvisniAVG As Decimal
    ''' <summary>
    ''' Current filter range. FilterString ignores the time parts and widens both ends to whole
    ''' days.
    ''' </summary>
    Private m_DatumOd As Date
    Private m_DatumDo As Date
    ''' <summary>
    ''' The constructor sets -1, and any value not above -1 leaves the partner out of the filter.
    ''' </summary>
    Private m_Partner As Integer
    ''' <summary>
    ''' Filter expression in DataColumn expression syntax. It is rebuilt by FilterString or
    ''' PopuniFilter and appended to every aggregate condition in Tabla_RowChanged.
    ''' </summary>
    Private m_StringFilter As String = String.Empty
    ''' <summary>
    ''' True while a full load or a renumbering runs; Tabla_RowChanged returns at once while it is
    ''' set, so totals are not recomputed per row.
    ''' </summary>
    Private m_Popunjavam As Boolean
    ''' <summary>
    ''' _StariDatumOd only ever moves earlier and _StariDatumDo only later. Popuni loads from this
    ''' pair, not from DatumOd/DatumDo, so narrowing the range never needs a reload.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date
    ''' <summary>
    ''' -1 means no operator filter; FilterString adds the condition only for values above -1.
    ''' </summary>
    Private _IDOperater As Integer = -1
    ''' <summary>
    ''' Public so callers can suspend reloads in the date setters and suspend aggregate
    ''' recomputation around a batch of changes. It is the same flag Popuni and Renumeriraj set, and
    ''' both set it back to False when they finish.
    ''' </summary>
    Public Property Popunjavam() As Boolean
        Get
            Return m_Popunjavam
        End Get
        Set(ByVal value As Boolean)
            m_Popunjavam = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this rebuilds the filter and recomputes every total through FilterString. The setter
    ''' discards its value.
    ''' </summary>
    Public Property BindFilter As String
        Get
            Return FilterString()
        End Get
        Set(value As String)
        End Set
    End Property

    ' FILTER
    Public Property DatumOd() As Date
        Get
            Return m_DatumOd
        End Get
        Set(value As Date)
            m_DatumOd = value

            ' Reloads only when the new start is earlier than anything loaded, because rows from a
            ' later start are already in the table. Example: with _StariDatumOd at the start of
            ' the year, moving DatumOd a month later only refilters. Moving it into the previous
            ' year shifts _StariDatumOd back and calls Popuni, unless Popunjavam is True.
            If Date.Compare(_StariDatumOd, m_DatumOd) > 0 Then
                _StariDatumOd = m_DatumOd
                If Not Popunjavam Then
                    Popuni()
                End If
            End If
            ' Runs even without a reload so a narrower range still takes effect in m_StringFilter
            ' and the totals.
            FilterString()
        End Set
    End Property
    Public Property DatumDo() As Date
        Get
            Return m_DatumDo
        End Get
        Set(value As Date)
            m_DatumDo = value
            ' Mirrors DatumOd: only an end later than any loaded so far reloads, and an earlier
            ' end just refilters the rows already held.
            If Date.Compare(_StariDatumDo, m_DatumDo) < 0 Then
                _StariDatumDo = m_DatumDo
                If Not Popunjavam Then
                    Popuni()
                End If
            End If
            FilterString()
        End Set
    End Property
    Public Property Partner() As Integer
        Get
            Return m_Partner
        End Get
        Set(value As Integer)
            m_Partner = value
            ' Partner changes never reload, since rows of every partner in the loaded window are
            ' already in the table; only the filter and totals are rebuilt.
            FilterString()
        End Set
    End Property

    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            _IDOperater = value
            ' As with Partner, only the filter string and the totals change here.
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value, so the table created by InicijalizirajTablice remains the one
    ''' used by all methods and bindings.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(ByVal value As DataTable)
        End Set
    End Property
    ''' <summary>
    ''' Each aggregate property stores its value and raises PropertyChanged with its own name, even
    ''' when the value has not changed.
    ''' </summary>
    Public Property UkupnoSUM() As Decimal
        Get
            Return m_UkupnoSUM
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoSUM = value
            NotifyPropertyChanged("UkupnoSUM")
        End Set
    End Property
    Public Property UkupnoMAX() As Decimal
        Get
            Return m_UkupnoMAX
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoMAX = value
            NotifyPropertyChanged("UkupnoMAX")
        End Set
    End Property
    Public Property UkupnoMIN() As Decimal
        Get
            Return m_UkupnoMIN
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoMIN = value
            NotifyPropertyChanged("UkupnoMIN")
        End Set
    End Property
    Public Property UkupnoAVG() As Decimal
        Get
            Return m_UkupnoAVG
        End Get
        Set(ByVal value As Decimal)
            m_UkupnoAVG = value
            NotifyPropertyChanged("UkupnoAVG")
        End Set
    End Property

    Public Property PorezSUM() As Decimal
        Get
            Return m_PorezSUM
        End Get
        Set(ByVal value As Decimal)
            m_PorezSUM = value
            NotifyPropertyChanged("PorezSUM")
        End Set
    End Property
    Public Property PorezMAX() As Decimal
        Get
            Return m_PorezMAX
        End Get
        Set(ByVal value As Decimal)
            m_PorezMAX = value
            NotifyPropertyChanged("PorezMAX")
        End Set
    End Property
    Public Property PorezMIN() As Decimal
        Get
            Return m_PorezMIN
        End Get
        Set(ByVal value As Decimal)
            m_PorezMIN = value
            NotifyPropertyChanged("PorezMIN")
        End Set
    End Property
    Public Property PorezAVG() As Decimal
        Get
            Return m_PorezAVG
        End Get
        Set(ByVal value As Decimal)
            m_PorezAVG = value
            NotifyPropertyChanged("PorezAVG")
        End Set
    End Property

    Public Property RabatSUM() As Decimal
        Get
            Return m_RabatSUM
        End Get
        Set(ByVal value As Decimal)
            m_RabatSUM = value
            NotifyPropertyChanged("RabatSUM")
        End Set
    End Property
    Public Property RabatMAX() As Decimal
        Get
            Return m_RabatMAX
        End Get
        Set(ByVal value As Decimal)
            m_RabatMAX = value
            NotifyPropertyChanged("RabatMAX")
        End Set
    End Property
    Public Property RabatMIN() As Decimal
        Get
            Return m_RabatMIN
        End Get
        Set(ByVal value As Decimal)
            m_RabatMIN = value
            NotifyPropertyChanged("RabatMIN")
        End Set
    End Property
    Public Property RabatAVG() As Decimal
        Get
            Return m_RabatAVG
        End Get
        Set(ByVal value As Decimal)
            m_RabatAVG = value
            NotifyPropertyChanged("RabatAVG")
        End Set
    End Property

    Public Property KupovnaSUM() As Decimal
        Get
            Return m_KupovnaSUM
        End Get
        Set(ByVal value As Decimal)
            m_KupovnaSUM = value
            NotifyPropertyChanged("KupovnaSUM")
        End Set
    End Property
    Public Property KupovnaMAX() As Decimal
        Get
            Return m_KupovnaMAX
        End Get
        Set(ByVal value As Decimal)
            m_KupovnaMAX = value
            NotifyPropertyChanged("KupovnaMAX")
        End Set
    End Property
    Public Property KupovnaMIN() As Decimal
        Get
            Return m_KupovnaMIN
        End Get
        Set(ByVal value As Decimal)
            m_KupovnaMIN = value
            NotifyPropertyChanged("KupovnaMIN")
        End Set
    End Property
    Public Property KupovnaAVG() As Decimal
        Get
            Return m_KupovnaAVG
        End Get
        Set(ByVal value As Decimal)
            m_KupovnaAVG = value
            NotifyPropertyChanged("KupovnaAVG")
        End Set
    End Property

    Public Property OvisniSUM() As Decimal
        Get
            Return m_OvisniSUM
        End Get
        Set(ByVal value As Decimal)
            m_OvisniSUM = value
            NotifyPropertyChanged("OvisniSUM")
        End Set
    End Property
    Public Property OvisniMAX() As Decimal
        Get
            Return m_OvisniMAX
        End Get
        Set(ByVal value As Decimal)
            m_OvisniMAX = value
            NotifyPropertyChanged("OvisniMAX")
        End Set
    End Property
    Public Property OvisniMIN() As Decimal
        Get
            Return m_OvisniMIN
        End Get
        Set(ByVal value As Decimal)
            m_OvisniMIN = value
            NotifyPropertyChanged("OvisniMIN")
        End Set
    End Property
    Public Property OvisniAVG() As Decimal
        Get
            Return m_OvisniAVG
        End Get
        Set(ByVal value As Decimal)
            m_OvisniAVG = value
            NotifyPropertyChanged("OvisniAVG")
        End Set
    End Property


    Public Property IznosSUM() As Decimal
        Get
            Return m_IznosSUM
        End Get
        Set(ByVal value As Decimal)
            m_IznosSUM = value
            NotifyPropertyChanged("IznosSUM")
        End Set
    End Property
    Public Property IznosMAX() As Decimal
        Get
            Return m_IznosMAX
        End Get
        Set(ByVal value As Decimal)
            m_IznosMAX = value
            NotifyPropertyChanged("IznosMAX")
        End Set
    End Property
    Public Property IznosMIN() As Decimal
        Get
            Return m_IznosMIN
        End Get
        Set(ByVal value As Decimal)
            m_IznosMIN = value
            NotifyPropertyChanged("IznosMIN")
        End Set
    End Property
    Public Property IznosAVG() As Decimal
        Get
            Return m_IznosAVG
        End Get
        Set(ByVal value As Decimal)
            m_IznosAVG = value
            NotifyPropertyChanged("IznosAVG")
        End Set
    End Property

    Public Property ProdajaSUM() As Decimal
        Get
            Return m_ProdajaSUM
        End Get
        Set(ByVal value As Decimal)
            m_ProdajaSUM = value
            NotifyPropertyChanged("ProdajaSUM")
        End Set
    End Property
    Public Property ProdajaMAX() As Decimal
        Get
            Return m_ProdajaMAX
        End Get
        Set(ByVal value As Decimal)
            m_ProdajaMAX = value
            NotifyPropertyChanged("ProdajaMAX")
        End Set
    End Property
    Public Property ProdajaMIN() As Decimal
        Get
            Return m_ProdajaMIN
        End Get
        Set(ByVal value As Decimal)
            m_ProdajaMIN = value
            NotifyPropertyChanged("ProdajaMIN")
        End Set
    End Property
    Public Property ProdajaAVG() As Decimal
        Get
            Return m_ProdajaAVG
        End Get
        Set(ByVal value As Decimal)
            m_ProdajaAVG = value
            NotifyPropertyChanged("ProdajaAVG")
        End Set
    End Property

    ''' <summary>
    ''' Columns 0 to 17 must keep the same order as the first 18 columns of the SELECT in Popuni,
    ''' which copies them by position; the rest are filled by name. RowChanged and RowDeleted both
    ''' go to Tabla_RowChanged, so totals follow every add, edit and removal.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        Me.m_Tablica = New DataTable
        With m_Tablica.Columns
            .Add("ID", GetType(Integer))
            .Add("BrojInt", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(Integer))
            .Add("partBroj", GetType(String))
            .Add("Kupovna", GetType(Decimal))
            .Add("Rabat", GetType(Decimal))
            .Add("Iznos", GetType(Decimal))
            .Add("Porez", GetType(Decimal))
            .Add("Ukupno", GetType(Decimal))
            .Add("Prodaja", GetType(Decimal))
            .Add("storno", GetType(Integer))
            .Add("Odgoda", GetType(Integer))
            .Add("Komentar", GetType(String))
            .Add("IDUFaktura", GetType(Integer))
            .Add("UFakturaString", GetType(String))
            .Add("UFakturaDatum", GetType(Date))
            .Add("Kvacica", GetType(Integer))
            .Add("Ovisni", GetType(Decimal))
            .Add("ImaPrivitke", GetType(Integer))
            .Add("PartnerString", GetType(String))
            .Add("Broj", GetType(String))
            .Add("IDOperater", GetType(Integer))
        End With
        AddHandler m_Tablica.RowChanged, AddressOf Me.Tabla_RowChanged

        AddHandler m_Tablica.RowDeleted, AddressOf Me.Tabla_RowChanged
    End Function

    ''' <summary>
    ''' Toggles Kvacica. A stored 0 becomes 1, and any other value becomes 0 because intKvacica
    ''' starts at 0. The database is written before the row, so if the UPDATE fails the row keeps
    ''' its old value, a message box shows the error and the result is False.
    ''' </summary>
    Public Function Kvacica(ByVal redak As DataRow) As Boolean
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim intKvacica As Integer
                dbKonekcija.Open()
                If CInt(redak("Kvacica")) = 0 Then
                    intKvacica = 1
                End If
                Dim strSQL As String = "UPDATE DostavniceDobavljaca SET Kvacica = " & intKvacica.ToString & " WHERE ID = " & redak("ID").ToString
                Dim dbUpit1 As New SQLiteCommand(strSQL, dbKonekcija)
                dbUpit1.ExecuteNonQuery()
                redak("Kvacica") = intKvacica
                Kvacica = True
            Catch ex As Exception
                Kvacica = False
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Removes the row from the in-memory table only; the database is not changed here. Returns
    ''' True only when exactly one row has that ID, otherwise the result stays False. Exceptions are
    ''' absorbed, and PropertyChanged for Tablica is raised in every case.
    ''' </summary>
    Public Function MrezaBrisiDostavnicu(ByVal _id_dostavnica As Integer) As Boolean
        Try
            If Me.Tablica.Select("ID = " & _id_dostavnica.ToString).Length = 1 Then
                Dim red = Me.Tablica.Select("ID = " & _id_dostavnica.ToString)(0)
                Me.Tablica.Rows.Remove(red)
                MrezaBrisiDostavnicu = True
            End If
        Catch ex As Exception
        Finally
            NotifyPropertyChanged("Tablica")
        End Try
    End Function

    ''' <summary>
    ''' With the default -1, it clears the table and reloads the whole widest window. With an ID, it
    ''' fetches that one row and either refreshes the matching table row in place or adds it.
    ''' Returns the last row written, or Nothing when the query yields no row.
    ''' </summary>
    Public Function Popuni(Optional ByVal _id_dostavnica As Integer = -1) As DataRow
        Popuni = Nothing
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                ' Times are forced to whole days, so the constructor's 00:00:01 start still
                ' includes rows stamped at midnight.
                Dim dtmOd As New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim dtmDo As New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                Dim EditMode As Boolean
                ' Only the full reload sets the loading flag, so per-row recalculation is skipped
                ' and the forced call after the load does it once. A single-row refresh leaves the
                ' flag alone and recomputes through its own change event.
                If _id_dostavnica = -1 Then
                    Me.m_Popunjavam = True
                    Me.m_Tablica.Rows.Clear()
                End If
                ' The first 18 result columns land in table columns 0 to 17 by position: Broj goes
                ' into BrojInt, Ukupno into Iznos, Sveukupno into Ukupno, ProdajaUkupno into
                ' Prodaja, and UBroj/UDatum into UFakturaString/UFakturaDatum. The CASE reports a
                ' stored IDOperater of -1 as -4. The LEFT JOINs keep rows with no linked UFakture
                ' or Partneri row and give nulls for those columns.
                Dim strSql As String = "SELECT DostavniceDobavljaca.ID, DostavniceDobavljaca.Broj, DostavniceDobavljaca.Datum, " _
                    & "DostavniceDobavljaca.Partner,  DostavniceDobavljaca.DobavljacBroj, DostavniceDobavljaca.Kupovni, " _
                    & "DostavniceDobavljaca.Rabat, DostavniceDobavljaca.Ukupno, DostavniceDobavljaca.Porez, DostavniceDobavljaca.Sveukupno, " _
                    & "DostavniceDobavljaca.ProdajaUkupno, DostavniceDobavljaca.storno, DostavniceDobavljaca.Odgoda, " _
                    & "DostavniceDobavljaca.Komentar, DostavniceDobavljaca.IDUFaktura, UFakture.Broj AS UBroj, UFakture.Datum AS UDatum, " _
                    & "Kvacica, DostavniceDobavljaca.Ovisni, " _
                    & "(SELECT COUNT(*) FROM DostavnicaDobavljacaPrivitci WHERE IDDostavnica = DostavniceDobavljaca.ID) AS ImaPrivitke, " _
                    & "CASE WHEN DostavniceDobavljaca.IDOperater <>-1 THEN DostavniceDobavljaca.IDOperater ELSE -4 END AS IDOperater, " _
                    & "Partneri.Naziv AS PartnerString " _
                    & " FROM  DostavniceDobavljaca " _
                    & " LEFT JOIN UFakture ON DostavniceDobavljaca.IDUFaktura =  UFakture.ID" _
                    & " LEFT JOIN Partneri ON DostavniceDobavljaca.Partner = Partneri.ID "

                If _id_dostavnica = -1 Then
                    ' Both bounds are inclusive comparisons against midnight of the earliest DatumOd
                    ' and 23:59:59 of the latest DatumDo loaded so far, passed as parameters. Notes
                    ' come back in date order.
                    strSql &= " WHERE DostavniceDobavljaca.Datum >= @DatumOd And DostavniceDobavljaca.Datum <= @DatumDo ORDER BY DostavniceDobavljaca.Datum"
                Else
                    ' The single-ID branch concatenates the integer into the text, so no date
                    ' parameters are added below.
                    strSql = strSql & " WHERE DostavniceDobavljaca.ID = " & _id_dostavnica.ToString
                End If
                dbKonekcija.Open()
                Dim dbUpit1 As New SQLiteCommand(strSql, dbKonekcija)
                If _id_dostavnica = -1 Then
                    dbUpit1.Parameters.AddWithValue("@DatumOd", dtmOd)
                    dbUpit1.Parameters.AddWithValue("@DatumDo", dtmDo)
                End If

                ' CloseConnection makes closing the reader also close the connection.
                Dim dbCitatelj As SQLiteDataReader = dbUpit1.ExecuteReader(CommandBehavior.CloseConnection)
                Dim i As Integer
                While dbCitatelj.Read
                    ' A full reload always creates a new row. For a single ID, an existing row is
                    ' edited between BeginEdit and EndEdit so its change is committed once; if the
                    ' ID is not loaded yet, a new row is created and added.
                    If _id_dostavnica = -1 Then
                        Popuni = Me.m_Tablica.NewRow
                    ElseIf Me.m_Tablica.Select("ID = " & _id_dostavnica.ToString).Length = 1 Then
                        EditMode = True
                        Popuni = Me.m_Tablica.Select("ID = " & _id_dostavnica.ToString)(0)
                        Popuni.BeginEdit()
                    Else
                        EditMode = False
                        Popuni = Me.m_Tablica.NewRow
                    End If

                    ' The query returns 22 columns, so FieldCount - 5 is 17 and indices 0 to 17
                    ' are copied by position. The last four (Ovisni, ImaPrivitke, IDOperater,
                    ' PartnerString) are set by name below, and Kvacica is set again by name.
                    For i = 0 To dbCitatelj.FieldCount - 5
                        Popuni.Item(i) = dbCitatelj(i)
                    Next
                    ' Replaces the positional copy with the number padded to at least three
                    ' digits, a slash, and the year of Datum. For example, 7 becomes 007/ plus the
                    ' year, while 1234 stays 1234/ plus the year. BrojInt keeps the raw number.
                    Popuni.Item("Broj") = Format(dbCitatelj.Item("Broj"), "00#") & "/" & Format(dbCitatelj.Item("Datum"), "yyyy")
                    ' When IDUFaktura is null, UFakturaString and UFakturaDatum keep the nulls
                    ' copied by position.
                    If Not Popuni.Item("IDUFaktura").Equals(DBNull.Value) Then
                        Popuni.Item("UFakturaString") = Format(dbCitatelj.Item("UBroj"), "00#") & "/" & Format(dbCitatelj.Item("UDatum"), "yyyy")
                        Popuni.Item("UFakturaDatum") = dbCitatelj.Item("UDatum")
                    End If

                    Popuni.Item("Kvacica") = dbCitatelj.Item("Kvacica")
                    Popuni.Item("Ovisni") = dbCitatelj.Item("Ovisni")
                    Popuni.Item("ImaPrivitke") = dbCitatelj("ImaPrivitke")
                    Popuni.Item("PartnerString") = dbCitatelj("PartnerString")
                    Popuni.Item("IDOperater") = dbCitatelj("IDOperater")

                    ' The full reload always adds the row. The single-ID path ends the edit it
                    ' began, or adds the row it created.
                    If _id_dostavnica = -1 Then
                        Me.m_Tablica.Rows.Add(Popuni)
                    ElseIf EditMode Then
                        Popuni.EndEdit()
                        EditMode = False
                    Else
                        Me.m_Tablica.Rows.Add(Popuni)
                    End If
                End While
                dbCitatelj.Close()
                dbCitatelj = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
            End Try
            ' The flag is cleared before the forced call so that Tabla_RowChanged recomputes all
            ' totals once for the loaded rows. The event arguments carry no row and are not read
            ' by the handler.
            Me.m_Popunjavam = False
            Me.Tabla_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Add))
        End Using

    End Function

    ''' <summary>
    ''' Renumbers every record whose Datum falls in the year of DatumOd, including records outside
    ''' the loaded window, as 1, 2, 3 ... in Datum order inside one transaction. Example: three
    ''' records of that year get Broj 1, 2 and 3 by date, and a loaded row numbered 2 then shows
    ''' 002/ plus its year. On any error the transaction rolls back and the result is False.
    ''' </summary>
    Public Function Renumeriraj() As Boolean
        Dim tr As SQLiteTransaction = Nothing
        Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' Setting the loading flag stops each BrojInt and Broj edit below from recomputing
                ' the totals; Finally clears it.
                Me.m_Popunjavam = True
                Dim hshBrojevi As New Hashtable
                dbKonekcija.Open()
                tr = dbKonekcija.BeginTransaction

                ' strftime yields the four-digit year as text, so it is compared with the year
                ' written as a string.
                Dim dbKomanda As New SQLiteCommand("SELECT ID FROM DostavniceDobavljaca WHERE strftime('%Y',datum) = '" & m_DatumOd.Year.ToString & "' ORDER BY Datum", dbKonekcija)
                dbKomanda.Transaction = tr
                Dim dbCitatelj As SQLiteDataReader = dbKomanda.ExecuteReader
                Dim i As Integer = 1
                With dbCitatelj
                    While .Read
                        ' The Hashtable maps each ID to its new number. Its enumeration order
                        ' below is arbitrary, which does not matter because each ID's number is
                        ' already fixed here.
                        hshBrojevi.Add(dbCitatelj(0), i)
                        i += 1
                    End While
                End With
                dbCitatelj.Close()
                dbCitatelj = Nothing
                Dim hsEnumerator As IDictionaryEnumerator = hshBrojevi.GetEnumerator
                Dim Novi_Broj As DictionaryEntry
                Dim Pronadjeno() As DataRow
                While hsEnumerator.MoveNext
                    Novi_Broj = CType(hsEnumerator.Current, DictionaryEntry)
                    ' Reuses the command already bound to the transaction, so every UPDATE commits
                    ' or rolls back together.
                    dbKomanda.CommandText = "UPDATE DostavniceDobavljaca SET Broj = " & Novi_Broj.Value.ToString & " WHERE ID = " & Novi_Broj.Key.ToString
                    ' An in-memory row is updated only when the database row changed and that ID
                    ' is loaded. Records outside the loaded window are renumbered in the database
                    ' only.
                    If dbKomanda.ExecuteNonQuery > 0 Then
                        Pronadjeno = Me.m_Tablica.Select("ID=" & Novi_Broj.Key.ToString)
                        If Pronadjeno.Length = 1 Then
                            Pronadjeno(0).Item("BrojInt") = Novi_Broj.Value
                            Pronadjeno(0).Item("Broj") = Format(Pronadjeno(0).Item("BrojInt"), "00#") & "/" & Format(Pronadjeno(0).Item("Datum"), "yyyy")
                        End If
                    End If
                End While
                tr.Commit()
                Renumeriraj = True
            Catch ex As Exception
                Renumeriraj = False
                If tr IsNot Nothing Then tr.Rollback()
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                Me.m_Popunjavam = False
            End Try
        End Using
        ' Logging with code 80 runs only after success, once the connection is released. Any
        ' logging error is swallowed and does not change the True result.
        If Renumeriraj AndAlso bLog IsNot Nothing Then
            Try
                bLog.Upis(80, " godina " & Me.m_DatumOd.Year.ToString, String.Empty, -1, -1)
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' strArtikli is raw SQL condition text placed after WHERE over DostavniceDobavljacaArtikli
    ''' joined to DostavniceDobavljaca. The IDs of records with matching lines become an OR list in
    ''' a row filter that also keeps the date range and the partner. Nothing or an empty string
    ''' returns an empty string and leaves m_StringFilter and the totals unchanged.
    ''' </summary>
    Public Function PopuniFilter(ByVal strArtikli As String, ByVal strUsluge As String) As String
        If strArtikli Is Nothing Then
            PopuniFilter = String.Empty
        ElseIf strArtikli.Length = 0 Then
            PopuniFilter = String.Empty
        Else
            Dim sqlUvjet As String = String.Empty
            Using dbKonekcija As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
                Try

                    dbKonekcija.Open()
                    Dim dbUpit1 As String = String.Empty
                    Dim Prvi As Boolean
                    ' GROUP BY returns each record ID once, even when several of its lines match.
                    dbUpit1 = "SELECT DostavniceDobavljaca.ID FROM DostavniceDobavljacaArtikli LEFT JOIN DostavniceDobavljaca ON DostavniceDobavljacaArtikli.IDDostavnica = DostavniceDobavljaca.ID WHERE " _
                        & strArtikli _
                        & " GROUP BY DostavniceDobavljaca.ID"

                    Dim dbKomanda As New SQLiteCommand(dbUpit1, dbKonekcija)
                    Dim dbCitatelj As SQLiteDataReader = dbKomanda.ExecuteReader(CommandBehavior.CloseConnection)
                    ' Builds, for example, ID = 4 OR ID = 9 for matches 4 and 9. Prvi records that
                    ' the first term has been written, so later terms get the OR prefix.
                    While dbCitatelj.Read
                        If Not Prvi Then
                            sqlUvjet = "ID = " & dbCitatelj(0).ToString
                            Prvi = True
                        Else
                            sqlUvjet = sqlUvjet & " OR ID = " & dbCitatelj(0).ToString
                        End If
                    End While
                    dbCitatelj.Close()
                    dbCitatelj = Nothing
                Catch ex As SQLiteException
                    MsgBox(ex.Message)
                Finally
                    dbKonekcija.Close()
                End Try
            End Using

            ' Unlike FilterString, the bounds are DatumOd and DatumDo as stored, with their time
            ' parts, and IDOperater is not included.
            PopuniFilter = "Datum >= " & Vratidatum(m_DatumOd, False, True) & " AND " & "Datum <= " & Vratidatum(m_DatumDo, True, True)
            If m_Partner > -1 Then PopuniFilter = PopuniFilter & " AND Partner = " & m_Partner.ToString
            If sqlUvjet.Length > 0 Then
                PopuniFilter &= " AND (" & sqlUvjet & ")"
            Else
                ' When nothing matched, ID = -1 is appended instead of dropping the article
                ' condition, so the filter still restricts the view.
                PopuniFilter &= " AND ID = -1"
            End If
            ' Storing the result here makes Tabla_RowChanged total only the article-based view,
            ' and the following call recomputes the totals at once.
            Me.m_StringFilter = PopuniFilter
            Tabla_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        End If

    End Function
    ''' <summary>
    ''' Rebuilds m_StringFilter from whole days of DatumOd/DatumDo, plus Partner and IDOperater when
    ''' each is above -1, then recomputes every total and returns the string. Example: Partner 12
    ''' with IDOperater -1 gives the two date conditions followed only by AND Partner = 12. Every
    ''' filter setter and the BindFilter getter call this.
    ''' </summary>
    Public Function FilterString() As String
        Dim dtmOd As New Date(Me.m_DatumOd.Year, Me.m_DatumOd.Month, Me.m_DatumOd.Day, 0, 0, 0)
        Dim dtmDo As New Date(Me.m_DatumDo.Year, Me.m_DatumDo.Month, Me.m_DatumDo.Day, 23, 59, 59)
        m_StringFilter = "Datum >= " & Vratidatum(dtmOd, False, True) & " AND " & "Datum <= " & Vratidatum(dtmDo, True, True)
        If m_Partner > -1 Then m_StringFilter = m_StringFilter & " AND Partner = " & m_Partner.ToString
        If _IDOperater > -1 Then m_StringFilter = m_StringFilter & " AND IDOperater = " & _IDOperater.ToString
        ' When this runs before InicijalizirajTablice, as in the constructor, the handler returns
        ' at once because the table is Nothing.
        Tabla_RowChanged(Nothing, New System.Data.DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))
        Return m_StringFilter
    End Function

    ''' <summary>
    ''' Sets storno = 1 on one record in one transaction. When stornirana is 0, the record's article
    ''' quantities are subtracted first and the touched article IDs come back through indexiArtikli;
    ''' otherwise indexiArtikli is left as passed. Links from Narudzbenica and UFakture are cleared
    ''' in the database, and in the tables of kNarudzbenice and kUFakture when those exist. The
    ''' final UPDATE must hit exactly one row, or the thrown exception rolls everything back.
    ''' </summary>
    Public Function Storno(ByVal m_IDFakture As Integer, ByVal stornirana As Integer, ByRef indexiArtikli() As Integer) As Boolean
        Dim trans As SQLiteTransaction = Nothing
        Using dbKonekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                dbKonekcija.Open()
                trans = dbKonekcija.BeginTransaction
                Dim dbKomanda As New SQLiteCommand(String.Empty, dbKonekcija)
                dbKomanda.Transaction = trans
                ' Runs on the shared command, so the quantity change belongs to the same
                ' transaction and rolls back with it.
                If stornirana = 0 Then indexiArtikli = Me.UpdateKolicinaMinus(dbKomanda, m_IDFakture)
                dbKomanda.CommandText = "UPDATE Narudzbenica SET  IDDostavnicaDobavljaca= NULL WHERE IDDostavnicaDobavljaca = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                Dim Tbl() As DataRow
                ' Each loaded Narudzbenica row loses its link. Its UlazniRacunString and
                ' UlazniRacunDatum are cleared only when that row's own IDUFaktura is null.
                If Not kNarudzbenice Is Nothing Then
                    Tbl = kNarudzbenice.Tablica.Select("IDDostavnicaDobavljaca = " & m_IDFakture.ToString)
                    If Tbl.Length > 0 Then
                        Dim i As Integer
                        For i = 0 To Tbl.Length - 1
                            Tbl(i).Item("IDDostavnicaDobavljaca") = DBNull.Value
                            If Tbl(i).Item("IDUFaktura").Equals(DBNull.Value) Then
                                Tbl(i).Item("UlazniRacunString") = DBNull.Value
                                Tbl(i).Item("UlazniRacunDatum") = DBNull.Value
                            End If
                        Next
                    End If
                End If

                dbKomanda.CommandText = "UPDATE UFakture SET IDDostavnicaDobavljaca = NULL WHERE IDDostavnicaDobavljaca = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                If Not kUFakture Is Nothing Then
                    Tbl = kUFakture.Tablica.Select("IDDostavnicaDobavljaca = " & m_IDFakture.ToString)
                    If Tbl.Length > 0 Then
                        Dim i As Integer
                        For i = 0 To Tbl.Length - 1
                            Tbl(i).Item("IDDostavnicaDobavljaca") = DBNull.Value
                        Next
                    End If
                End If
                Tbl = Nothing
                dbKomanda.CommandText = "UPDATE DostavniceDobavljaca SET storno = 1 WHERE ID = " & m_IDFakture.ToString
                ' After the commit, pending edits in kGlavna.TablaArtikli are accepted. The Catch
                ' path rejects them, so that table follows the outcome of the transaction.
                If dbKomanda.ExecuteNonQuery = 1 Then
                    Storno = True
                    trans.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Storniranje dostavnice dobavljača nije uspijelo !!!")
                End If
            Catch ex As Exception
                Storno = False
                kGlavna.TablaArtikli.RejectChanges()
                If trans IsNot Nothing Then trans.Rollback()
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                ' kGlavna.Popunjavam is reset to False whether the operation succeeded or failed.
                kGlavna.Popunjavam = False

            End Try
        End Using

        ' The log step reads the row from the loaded table, serializes it and writes code 79 with
        ' its Broj and partner name. Any error here, including the row not being in the table, is
        ' swallowed.
        If Storno AndAlso bLog IsNot Nothing Then
            Try
                Dim red = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim jsn As String = bLog.SerijalizirajXML(red)
                bLog.Upis(79, red.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(red.Item("Partner"))), jsn, CInt(red("ID")), -1)
            Catch ex As Exception

            End Try
        End If
    End Function


    ''' <summary>
    ''' Works on the caller's command and therefore inside its transaction. It collects IDArtikal
    ''' for every line, repeating an article that appears on several lines. If there is at least one
    ''' line, it subtracts from each distinct article the sum of its line quantities and sets
    ''' UpdatedAt. Example: lines of 5 and 3 for one article lower its Kolicina by 8 once, while
    ''' that ID appears twice in the returned array.
    ''' </summary>
    Private Function UpdateKolicinaMinus(ByVal dbKomanda As SQLiteCommand, ByVal IDUFakture As Integer) As Integer()
        Dim Nizidarticala() As Integer = New Integer() {}
        dbKomanda.CommandText = "SELECT IDArtikal FROM DostavniceDobavljacaArtikli WHERE IDDostavnica = " & IDUFakture.ToString
        Dim dbCitatelj = dbKomanda.ExecuteReader()
        Dim i As Integer = 0
        With dbCitatelj
            While .Read
                ' The array grows by one element per line read. With no lines the empty array is
                ' returned and the UPDATE is skipped.
                Array.Resize(Nizidarticala, i + 1)
                Nizidarticala.SetValue(CInt(dbCitatelj(0)), i)
                i = i + 1
            End While
        End With
        dbCitatelj.Close()
        dbCitatelj = Nothing

        If (Nizidarticala.Length > 0) Then
            dbKomanda.CommandText = "UPDATE Artikli
                                                        SET Kolicina = Kolicina - (
                                                            SELECT SUM(Kolicina)
                                                            FROM DostavniceDobavljacaArtikli
                                                            WHERE IDDostavnica = " & IDUFakture.ToString & "
                                                                AND IDArtikal = Artikli.ID
                                                            GROUP BY IDArtikal
                                                        ), UpdatedAt = DATETIME()
                                                        WHERE ID IN (SELECT IDArtikal
                                                            FROM DostavniceDobavljacaArtikli
                                                            WHERE IDDostavnica = " & IDUFakture.ToString & "
                                                            GROUP BY IDArtikal)"
            dbKomanda.ExecuteNonQuery()
        End If
        Return Nizidarticala
    End Function

    ''' <summary>
    ''' Deletes the record and its dependent rows in one transaction. It unlinks Narudzbenica and
    ''' UFakture as Storno does, then deletes the extra line data, the lines, the attachments and
    ''' finally the record. The final DELETE must remove exactly one row, or everything rolls back;
    ''' a successful deletion is logged with code 50.
    ''' </summary>
    Public Function BrisiFakturu(ByVal m_IDFakture As Integer, ByVal stornirana As Integer, ByRef indexiArtikli() As Integer) As Boolean
        Dim trans As SQLiteTransaction = Nothing
        Using dbKonekcija As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try

                dbKonekcija.Open()
                trans = dbKonekcija.BeginTransaction
                Dim dbKomanda As New SQLiteCommand(String.Empty, dbKonekcija)
                dbKomanda.Transaction = trans
                ' Must run before the lines are deleted below, because its UPDATE sums quantities
                ' from DostavniceDobavljacaArtikli.
                If stornirana = 0 Then indexiArtikli = Me.UpdateKolicinaMinus(dbKomanda, m_IDFakture)
                dbKomanda.CommandText = "UPDATE Narudzbenica SET  IDDostavnicaDobavljaca= NULL WHERE IDDostavnicaDobavljaca = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                Dim Tbl() As DataRow
                If Not kNarudzbenice Is Nothing Then
                    Tbl = kNarudzbenice.Tablica.Select("IDDostavnicaDobavljaca = " & m_IDFakture.ToString)
                    If Tbl.Length > 0 Then
                        Dim i As Integer
                        For i = 0 To Tbl.Length - 1
                            Tbl(i).Item("IDDostavnicaDobavljaca") = DBNull.Value
                            ' Here the display columns are cleared only when the row's UlazniRacun
                            ' column is null.
                            If Tbl(i).Item("UlazniRacun").Equals(DBNull.Value) Then
                                Tbl(i).Item("UlazniRacunString") = DBNull.Value
                                Tbl(i).Item("UlazniRacunDatum") = DBNull.Value
                            End If
                        Next
                    End If
                End If

                dbKomanda.CommandText = "UPDATE UFakture SET IDDostavnicaDobavljaca = NULL WHERE IDDostavnicaDobavljaca = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                If Not kUFakture Is Nothing Then
                    Tbl = kUFakture.Tablica.Select("IDDostavnicaDobavljaca = " & m_IDFakture.ToString)
                    If Tbl.Length > 0 Then
                        Dim i As Integer
                        For i = 0 To Tbl.Length - 1
                            Tbl(i).Item("IDDostavnicaDobavljaca") = DBNull.Value
                        Next
                    End If
                End If
                Tbl = Nothing
                ' DostavniceDobavljacaArtikliDodatno rows are found through this record's line
                ' IDs, so they must go before the lines themselves.
                dbKomanda.CommandText = "DELETE FROM DostavniceDobavljacaArtikliDodatno WHERE ID IN (SELECT ID FROM DostavniceDobavljacaArtikli WHERE IDDostavnica = " & m_IDFakture.ToString & ")"
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "DELETE FROM DostavniceDobavljacaArtikli WHERE IDDostavnica = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                ' These are the rows Popuni counts into ImaPrivitke.
                dbKomanda.CommandText = "DELETE FROM DostavnicaDobavljacaPrivitci WHERE IDDostavnica = " & m_IDFakture.ToString
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "DELETE FROM DostavniceDobavljaca WHERE ID = " & m_IDFakture.ToString
                If dbKomanda.ExecuteNonQuery = 1 Then
                    BrisiFakturu = True
                    trans.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Brisanje dostavnice dobavljača nije uspijelo !!!")
                End If

            Catch ex As Exception
                BrisiFakturu = False
                kGlavna.TablaArtikli.RejectChanges()
                If trans IsNot Nothing Then trans.Rollback()
                MsgBox(ex.Message)
            Finally
                dbKonekcija.Close()
                kGlavna.Popunjavam = False

            End Try
        End Using

        ' Nothing above removes the in-memory row, so the log step can still find and serialize
        ' it. Any logging error is swallowed and does not change the True result.
        If BrisiFakturu AndAlso bLog IsNot Nothing Then
            Try
                Dim red = Me.Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim jsn As String = bLog.SerijalizirajXML(red)
                bLog.Upis(50, red.Item("Broj").ToString & " - " & kGlavna.DajPartnerNaziv(CInt(red.Item("Partner"))), jsn, CInt(red("ID")), -1)
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Recomputes all 28 totals. It returns while loading or before the table exists, and an empty
    ''' table sets every total to 0. Otherwise each total comes from DataTable.Compute over rows
    ''' where the column is not null, m_StringFilter matches and storno is 0. Example: matching rows
    ''' with Kupovna 10, 20 and null, plus a storno 1 row with 50, give SUM 30, MAX 20, MIN 10 and
    ''' AVG 15.
    ''' </summary>
    Private Sub Tabla_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        If Me.m_Popunjavam Then Exit Sub
        If Me.m_Tablica Is Nothing Then Exit Sub
        ' The emptiness test counts all loaded rows, not just those matching the filter.
        If Me.m_Tablica.Rows.Count = 0 Then
            KupovnaSUM = Decimal.Zero
            KupovnaMAX = Decimal.Zero
            KupovnaMIN = Decimal.Zero
            KupovnaAVG = Decimal.Zero
            OvisniSUM = Decimal.Zero
            OvisniMAX = Decimal.Zero
            OvisniMIN = Decimal.Zero
            OvisniAVG = Decimal.Zero
            RabatSUM = Decimal.Zero
            RabatMAX = Decimal.Zero
            RabatMIN = Decimal.Zero
            RabatAVG = Decimal.Zero
            IznosSUM = Decimal.Zero
            IznosMAX = Decimal.Zero
            IznosMIN = Decimal.Zero
            IznosAVG = Decimal.Zero
            PorezSUM = Decimal.Zero
            PorezMAX = Decimal.Zero
            PorezMIN = Decimal.Zero
            PorezAVG = Decimal.Zero
            UkupnoSUM = Decimal.Zero
            UkupnoMAX = Decimal.Zero
            UkupnoMIN = Decimal.Zero
            UkupnoAVG = Decimal.Zero
            ProdajaSUM = Decimal.Zero
            ProdajaMAX = Decimal.Zero
            ProdajaMIN = Decimal.Zero
            ProdajaAVG = Decimal.Zero
        Else
            Dim dodaj As String
            ' An empty filter adds nothing, so the condition stays valid as, for example, Kupovna
            ' IS NOT NULL AND storno = 0.
            If Me.m_StringFilter.Length = 0 Then
                dodaj = String.Empty
            Else
                dodaj = " AND  "
            End If
            ' Each Compute has its own Try. When no row matches, Compute returns DBNull, the cast
            ' to Decimal throws, and only that total becomes 0.
            Try
                KupovnaSUM = CType(Me.m_Tablica.Compute("SUM(Kupovna)", "Kupovna IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                KupovnaSUM = Decimal.Zero
            End Try
            Try
                KupovnaMAX = CType(Me.m_Tablica.Compute("MAX(Kupovna)", "Kupovna IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                KupovnaMAX = Decimal.Zero
            End Try
            Try
                KupovnaMIN = CType(Me.m_Tablica.Compute("MIN(Kupovna)", "Kupovna IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                KupovnaMIN = Decimal.Zero
            End Try
            Try
                KupovnaAVG = CType(Me.m_Tablica.Compute("AVG(Kupovna)", "Kupovna IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                KupovnaAVG = Decimal.Zero
            End Try
            Try
                OvisniSUM = CType(Me.m_Tablica.Compute("SUM(Ovisni)", "Ovisni IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                OvisniSUM = Decimal.Zero
            End Try
            Try
                OvisniMAX = CType(Me.m_Tablica.Compute("MAX(Ovisni)", "Ovisni IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                OvisniMAX = Decimal.Zero
            End Try
            Try
                OvisniMIN = CType(Me.m_Tablica.Compute("MIN(Ovisni)", "Ovisni IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                OvisniMIN = Decimal.Zero
            End Try
            Try
                OvisniAVG = CType(Me.m_Tablica.Compute("AVG(Ovisni)", "Ovisni IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                OvisniAVG = Decimal.Zero
            End Try

            Try
                RabatSUM = CType(Me.m_Tablica.Compute("SUM(Rabat)", "Rabat IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                RabatSUM = Decimal.Zero
            End Try
            Try
                RabatMAX = CType(Me.m_Tablica.Compute("MAX(Rabat)", "Rabat IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                RabatMAX = Decimal.Zero
            End Try
            Try
                RabatMIN = CType(Me.m_Tablica.Compute("MIN(Rabat)", "Rabat IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                RabatMIN = Decimal.Zero
            End Try
            Try
                RabatAVG = CType(Me.m_Tablica.Compute("AVG(Rabat)", "Rabat IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                RabatAVG = Decimal.Zero
            End Try


            Try
                IznosSUM = CType(Me.m_Tablica.Compute("SUM(Iznos)", "Iznos IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosSUM = Decimal.Zero
            End Try
            Try
                IznosMAX = CType(Me.m_Tablica.Compute("MAX(Iznos)", "Iznos IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosMAX = Decimal.Zero
            End Try
            Try
                IznosMIN = CType(Me.m_Tablica.Compute("MIN(Iznos)", "Iznos IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosMIN = Decimal.Zero
            End Try
            Try
                IznosAVG = CType(Me.m_Tablica.Compute("AVG(Iznos)", "Iznos IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosAVG = Decimal.Zero
            End Try

            Try
                PorezSUM = CType(Me.m_Tablica.Compute("SUM(Porez)", "Porez IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                PorezSUM = Decimal.Zero
            End Try
            Try
                PorezMAX = CType(Me.m_Tablica.Compute("MAX(Porez)", "Porez IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                PorezMAX = Decimal.Zero
            End Try
            Try
                PorezMIN = CType(Me.m_Tablica.Compute("MIN(Porez)", "Porez IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                PorezMIN = Decimal.Zero
            End Try
            Try
                PorezAVG = CType(Me.m_Tablica.Compute("AVG(Porez)", "Porez IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                PorezAVG = Decimal.Zero
            End Try

            Try
                UkupnoSUM = CType(Me.m_Tablica.Compute("SUM(Ukupno)", "Ukupno IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                UkupnoSUM = Decimal.Zero
            End Try
            Try
                UkupnoMAX = CType(Me.m_Tablica.Compute("MAX(Ukupno)", "Ukupno IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                UkupnoMAX = Decimal.Zero
            End Try
            Try
                UkupnoMIN = CType(Me.m_Tablica.Compute("MIN(Ukupno)", "Ukupno IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                UkupnoMIN = Decimal.Zero
            End Try
            Try
                UkupnoAVG = CType(Me.m_Tablica.Compute("AVG(Ukupno)", "Ukupno IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                UkupnoAVG = Decimal.Zero
            End Try

            Try
                ProdajaSUM = CType(Me.m_Tablica.Compute("SUM(Prodaja)", "Prodaja IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaSUM = Decimal.Zero
            End Try
            Try
                ProdajaMAX = CType(Me.m_Tablica.Compute("MAX(Prodaja)", "Prodaja IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaMAX = Decimal.Zero
            End Try
            Try
                ProdajaMIN = CType(Me.m_Tablica.Compute("MIN(Prodaja)", "Prodaja IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaMIN = Decimal.Zero
            End Try
            Try
                ProdajaAVG = CType(Me.m_Tablica.Compute("AVG(Prodaja)", "Prodaja IS NOT NULL" & dodaj & Me.m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaAVG = Decimal.Zero
            End Try
        End If
    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The table is disposed and kDostavniceDobavljaca cleared on the first call only; later
        ' calls just set the flag again.
        If Not Me.disposedValue Then
            Me.m_Tablica.Dispose()
            kDostavniceDobavljaca = Nothing
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Starts DatumOd at 00:00:01 on the first day of the current year and DatumDo at 23:59:59
    ''' today, and copies both into the widest-loaded pair that the setters compare against. It also
    ''' turns the partner filter off. FilterString runs while the table is still Nothing, so its
    ''' recalculation returns early. InicijalizirajTablice must come before Popuni, which clears and
    ''' fills m_Tablica.
    ''' </summary>
    Public Sub New()
        Me.m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = Me.m_DatumOd
        Me.m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = Me.m_DatumDo
        Me.m_Partner = -1
        Me.FilterString()
        Me.InicijalizirajTablice()
        Me.Popuni()
        ' Registers this instance in kDostavniceDobavljaca after the first load; Dispose sets it
        ' back to Nothing.
        kDostavniceDobavljaca = Me
        AddHandler m_Tablica.RowChanged, AddressOf Me.Tabla_RowChanged
    End Sub
    ''' <summary>
    ''' Every aggregate setter calls this, and so does MrezaBrisiDostavnicu with the name Tablica.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
