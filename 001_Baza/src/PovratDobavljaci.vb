' Loads PovratDobavljacima records for a date window from SQLite into an in-memory DataTable, and
' exposes SUM, MAX, MIN and AVG of the Nabava and Prodaja columns as change-notifying properties.
' The date, partner and operator setters rebuild a DataTable filter through FilterString, which
' calls Tabla_RowChanged to recompute the totals. Moving the date window past what was loaded
' makes Popuni reload from the database. The _Popunjavam flag is shared by all these paths: while
' it is True, row events do not recompute, so bulk changes recompute once at the end. Renumeriraj,
' Storno and BrisiFakturu each write inside one transaction, mirror their changes into loaded
' rows, and write a bLog entry only after a successful commit.
Imports System.Data.SQLite
Imports Baza.Tipovi
Imports Raverus.Fiskalizacija
Public Class PovratDobavljaci
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements IDisposable

#Region "PROPERTIES"
    ''' <summary>
    ''' Filled by column position from the SELECT in Popuni. It holds every record of the widest
    ''' loaded date window, while the totals cover only rows matching m_StringFilter.
    ''' </summary>
    Private m_Tablica As System.Data.DataTable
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
    Private m_SveUkupnoSUM As Decimal
    Private m_SveUkupnoMAX As Decimal
    Private m_SveUkupnoMIN As Decimal
    Private m_SveUkupnoAVG As Decimal
    Private m_DatumOd As Date
    Private m_DatumDo As Date
    Private m_Partner As Int32
    ''' <summary>
    ''' DataTable filter expression rebuilt by FilterString and appended to every Compute condition
    ''' in Tabla_RowChanged. It is empty only until the first FilterString call.
    ''' </summary>
    Private m_StringFilter As String = String.Empty
    ''' <summary>
    ''' While True, Tabla_RowChanged returns without recomputing and the date setters skip
    ''' reloading. It starts True so the constructor can call FilterString before m_Tablica exists.
    ''' </summary>
    Private _Popunjavam As Boolean = True
    ''' <summary>
    ''' Together with _StariDatumDo, these are the bounds of the widest window loaded so far. They
    ''' only ever widen, and a full Popuni reload uses them rather than the current DatumOd/DatumDo.
    ''' </summary>
    Private _StariDatumOd As Date
    Private _StariDatumDo As Date
    ''' <summary>
    ''' -1 means no operator filter, because FilterString adds the clause only for values above -1.
    ''' </summary>
    Private _IDOperater As Integer = -1


    Public Property Popunjavam() As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this rebuilds the filter and recomputes the totals as a side effect. Assigned values
    ''' are discarded.
    ''' </summary>
    Public Property BindFilter() As String
        Get
            Return FilterString()
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property DatumOd() As Date
        Get
            Return m_DatumOd
        End Get
        Set(value As Date)
            m_DatumOd = value

            ' Reload only when the new start is earlier than anything loaded. Example: loaded 1
            ' Jan to 31 Mar; setting 1 Feb only narrows the filter, while setting 1 Dec of the
            ' previous year reloads 1 Dec to 31 Mar. The bound widens even while _Popunjavam is
            ' True, so the next full Popuni covers it.
            If _StariDatumOd > m_DatumOd Then
                _StariDatumOd = m_DatumOd
                If Not _Popunjavam Then
                    Popuni()
                End If
            End If

            ' Any reload above recomputed the totals with the previous filter, so the filter must
            ' be rebuilt afterwards for the totals to reflect the new date.
            FilterString()
        End Set
    End Property

    Public Property DatumDo() As Date
        Get
            Return m_DatumDo
        End Get
        Set(value As Date)
            m_DatumDo = value

            ' Same rule for the end: only a later end than anything loaded widens the window and
            ' reloads.
            If _StariDatumDo < m_DatumDo Then
                _StariDatumDo = m_DatumDo
                If Not _Popunjavam Then
                    Popuni()
                End If
            End If

            FilterString()
        End Set
    End Property

    Public Property Partner() As Int32
        Get
            Return m_Partner
        End Get
        Set(value As Int32)
            m_Partner = value
            ' -1 removes the partner clause. Any change recomputes the totals through
            ' FilterString.
            FilterString()
        End Set
    End Property
    Public Property IDOperater() As Int32
        Get
            Return _IDOperater
        End Get
        Set(value As Int32)
            _IDOperater = value
            FilterString()
        End Set
    End Property

    ''' <summary>
    ''' Assigned values are discarded; only InicijalizirajTablice creates the table.
    ''' </summary>
    Public Property Tablica() As DataTable
        Get
            Return m_Tablica
        End Get
        Set(value As DataTable)
        End Set
    End Property

    ''' <summary>
    ''' Each aggregate setter raises PropertyChanged under its own name, even when the value is
    ''' unchanged, so bound controls refresh on every recomputation.
    ''' </summary>
    Public Property IznosSUM() As Decimal
        Get
            Return m_IznosSUM
        End Get
        Set(value As Decimal)
            m_IznosSUM = value
            Me.NotifyPropertyChanged("IznosSUM")
        End Set
    End Property
    Public Property IznosMAX() As Decimal
        Get
            Return m_IznosMAX
        End Get
        Set(value As Decimal)
            m_IznosMAX = value
            Me.NotifyPropertyChanged("IznosMAX")
        End Set
    End Property
    Public Property IznosMIN() As Decimal
        Get
            Return m_IznosMIN
        End Get
        Set(value As Decimal)
            m_IznosMIN = value
            Me.NotifyPropertyChanged("IznosMIN")
        End Set
    End Property
    Public Property IznosAVG() As Decimal
        Get
            Return m_IznosAVG
        End Get
        Set(value As Decimal)
            m_IznosAVG = value
            Me.NotifyPropertyChanged("IznosAVG")
        End Set
    End Property
    Public Property ProdajaSUM() As Decimal
        Get
            Return m_ProdajaSUM
        End Get
        Set(value As Decimal)
            m_ProdajaSUM = value
            Me.NotifyPropertyChanged("ProdajaSUM")
        End Set
    End Property
    Public Property ProdajaMAX() As Decimal
        Get
            Return m_ProdajaMAX
        End Get
        Set(value As Decimal)
            m_ProdajaMAX = value
            Me.NotifyPropertyChanged("ProdajaMAX")
        End Set
    End Property
    Public Property ProdajaMIN() As Decimal
        Get
            Return m_ProdajaMIN
        End Get
        Set(value As Decimal)
            m_ProdajaMIN = value
            Me.NotifyPropertyChanged("ProdajaMIN")
        End Set
    End Property
    Public Property ProdajaAVG() As Decimal
        Get
            Return m_ProdajaAVG
        End Get
        Set(value As Decimal)
            m_ProdajaAVG = value
            Me.NotifyPropertyChanged("ProdajaAVG")
        End Set
    End Property
#End Region

#Region "METODA DOHVATA PODATAKA"


    ''' <summary>
    ''' Column order must match the SELECT order in Popuni, because rows are filled by position:
    ''' NabavaUkupno lands in Nabava and ProdajaUkupno in Prodaja. Both row changes and deletions
    ''' route to the totals recomputation.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        Me.m_Tablica = New Data.DataTable
        With Me.m_Tablica.Columns
            .Add("ID", GetType(System.Int32))
            ' Autoincrement supplies an ID only for rows added without one; Popuni overwrites ID
            ' with the database value.
            .Item(0).AutoIncrement = True
            .Item(0).AutoIncrementStep = 1

            .Add("Broj", GetType(System.String))
            .Add("Datum", GetType(System.DateTime))
            .Add("Partner", GetType(System.Int32))
            .Add("Nabava", GetType(System.Decimal))
            .Add("Prodaja", GetType(System.Decimal))
            .Add("storno", GetType(System.Int32))
            .Add("ImaPrivitke", GetType(System.Int32))
            .Add("IDOperater", GetType(System.Int32))
        End With
        AddHandler Me.m_Tablica.RowChanged, AddressOf Tabla_RowChanged
        AddHandler Me.m_Tablica.RowDeleted, AddressOf Tabla_RowChanged
    End Function

    ''' <summary>
    ''' Removes the row from memory only, leaving the database untouched. Returns True only when
    ''' exactly one row has this ID; zero matches or any exception give False.
    ''' </summary>
    Public Function MrezaBrisiPovratnicu(_id_povrat As Int32) As Boolean
        Try
            ' Suppresses recomputation on the RowDeleted event. The Finally block clears the flag
            ' and recomputes once, even after the Return, so the totals stay current on every
            ' path.
            _Popunjavam = True
            If m_Tablica.Select("ID = " & _id_povrat.ToString).Length = 1 Then
                Dim _red As DataRow = m_Tablica.Select("ID = " & _id_povrat.ToString)(0)
                m_Tablica.Rows.Remove(_red)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _Popunjavam = False
            Tabla_RowChanged(Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' With -1, it clears the table and reloads the whole stored window. With an ID, it reloads
    ''' just that record, updating the existing row in place or adding it. Returns the last row
    ''' read, or Nothing when the query found no rows.
    ''' </summary>
    Public Function Popuni(Optional _id_povrat As Int32 = -1) As DataRow
        Dim _red As DataRow = Nothing
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim datumOd, datumdo As Date
                ' Both ends are cut to whole days. The SQL comparison below is inclusive, like the
                ' in-memory filter.
                datumOd = New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                datumdo = New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                ' A full reload clears the table and suppresses row events. Single-ID mode keeps
                ' the other rows and leaves the flag as it is.
                If _id_povrat = -1 Then
                    _Popunjavam = True
                    m_Tablica.Rows.Clear()
                End If

                veza.Open()
                ' A stored operator of -1 arrives as -4. The column order here is the order the
                ' rows are filled in.
                Dim _sql As String = "SELECT ID, Broj, Datum, Partner, NabavaUkupno, ProdajaUkupno, storno, " &
                                "(SELECT COUNT(*) FROM PovratDobavljacimaPrivitci WHERE IDPovrat = PovratDobavljacima.ID) AS ImaPrivitke, " &
                                "CASE WHEN PovratDobavljacima.IDOperater <>-1 THEN PovratDobavljacima.IDOperater ELSE -4 END AS IDOperater " &
                                "FROM PovratDobavljacima "
                If _id_povrat = -1 Then
                    _sql = _sql & " WHERE Datum >= @DatumOd AND Datum <= @DatumDo "
                Else
                    ' The ID is concatenated as an integer string; the date parameters are bound
                    ' only in full-reload mode.
                    _sql = _sql & " WHERE ID =" + _id_povrat.ToString
                End If
                _sql = _sql & " ORDER BY Datum"

                Dim cmd As New SQLiteCommand(_sql, veza)

                If _id_povrat = -1 Then
                    cmd.Parameters.AddWithValue("@DatumOd", datumOd)
                    cmd.Parameters.AddWithValue("@DatumDo", datumdo)
                End If

                Dim _edit As Boolean = False
                ' CloseConnection closes veza along with the reader, so the Close in Finally finds
                ' it already closed.
                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While reader.Read
                    If _id_povrat = -1 Then
                        _red = m_Tablica.NewRow()
                    Else
                        ' An already loaded row is edited between BeginEdit and EndEdit, so its
                        ' change is reported at EndEdit. If the record no longer exists in the
                        ' database, the loop never runs and any loaded copy stays in the table.
                        If m_Tablica.Select("ID = " & _id_povrat.ToString).Length = 1 Then
                            _edit = True
                            _red = m_Tablica.Select("ID = " & _id_povrat.ToString)(0)
                            _red.BeginEdit()
                        Else
                            _edit = False
                            _red = m_Tablica.NewRow
                        End If
                    End If
                    ' Positional copy: reader field x goes into table column x.
                    For x = 0 To reader.FieldCount - 1
                        _red(x) = reader(x)
                    Next
                    If _id_povrat = -1 Then
                        m_Tablica.Rows.Add(_red)
                    Else
                        If _edit Then
                            _red.EndEdit()
                            _edit = False
                        Else
                            m_Tablica.Rows.Add(_red)
                        End If
                    End If
                End While
                reader.Close()
                reader = Nothing
            Catch ex As SQLiteException
                MsgBox(ex.Message)
            Finally
                veza.Close()
            End Try

            ' After the rows are in, the flag is cleared and the totals are computed once over the
            ' whole table.
            _Popunjavam = False
            Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Add))
        End Using
        Return _red
    End Function

    ''' <summary>
    ''' Numbers every record from the year of m_DatumOd as 1, 2, 3… in date order, writing Broj in
    ''' the database and in loaded rows within one transaction. Returns False after a rollback.
    ''' </summary>
    Public Function Renumeriraj() As Boolean
        Dim returnValue As Boolean

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim tran As SQLiteTransaction = Nothing
            Try
                _Popunjavam = True
                ' Maps record ID to sequence number. Hashtable enumeration order is arbitrary, but
                ' each ID carries its own number, so the order of the updates does not affect the
                ' result.
                Dim _Kolekcija As New Hashtable
                veza.Open()

                tran = veza.BeginTransaction()

                ' Only the year of m_DatumOd is used, even if DatumDo falls in a later year.
                ' Example: three records dated 5 Jan, 2 Feb and 9 Mar with IDs 17, 4 and 22 get
                ' Broj 1, 2 and 3.
                Dim cmd As New SQLiteCommand("SELECT ID FROM PovratDobavljacima " &
                                                "WHERE strftime('%Y',datum) = '" & m_DatumOd.Year.ToString & "' ORDER BY Datum", veza)
                cmd.Transaction = tran
                Dim reader As SQLiteDataReader = cmd.ExecuteReader
                Dim _count As Integer = 1
                While reader.Read
                    _Kolekcija.Add(reader(0), _count)
                    _count += 1
                End While
                reader.Close()
                reader = Nothing

                Dim _enum As IDictionaryEnumerator = _Kolekcija.GetEnumerator
                Dim _red() As DataRow
                While _enum.MoveNext
                    Dim _hash As DictionaryEntry = _enum.Current

                    cmd.CommandText = "UPDATE PovratDobavljacima SET Broj = " & _hash.Value.ToString &
                            " WHERE ID = " & _hash.Key.ToString
                    ' A loaded row is updated only when the database update touched a row. Records
                    ' outside the loaded window change only in the database. The integer is stored
                    ' into the String column Broj.
                    If cmd.ExecuteNonQuery() > 0 Then

                        _red = m_Tablica.Select("ID=" + _hash.Key.ToString)
                        If _red.Length = 1 Then
                            _red(0)("Broj") = _hash.Value
                        End If
                    End If
                End While
                ' Commits only after every update; any exception rolls all of them back.
                tran.Commit()
                returnValue = True
            Catch ex As Exception
                returnValue = False
                If tran IsNot Nothing Then
                    tran.Rollback()
                End If
                MsgBox(ex.Message)
            Finally
                veza.Close()
                _Popunjavam = False
            End Try
        End Using
        ' Logs only after a successful commit. Logging errors are ignored, so they cannot change
        ' the return value.
        If returnValue AndAlso bLog IsNot Nothing Then
            Try
                bLog.Upis(LogK.ZapisTipoviLog.RenumeriranjePovration, " godina " & m_DatumOd.Year.ToString, String.Empty, -1, -1)
            Catch ex As Exception

            End Try
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Example: DatumOd 3 Mar 14:20, DatumDo 10 Mar 09:00 and Partner 7 give a window from 3 Mar
    ''' 00:00:00 to 10 Mar 23:59:59 plus " AND Partner = 7". Time parts are dropped, so both end
    ''' days count in full.
    ''' </summary>
    Private Function FilterString() As String
        Dim datumOd, datumdo As Date
        datumOd = New Date(m_DatumOd.Year, m_DatumOd.Month, m_DatumOd.Day, 0, 0, 0)
        datumdo = New Date(m_DatumDo.Year, m_DatumDo.Month, m_DatumDo.Day, 23, 59, 59)
        m_StringFilter = "Datum >= " & Vratidatum(datumOd, False, True) & " AND Datum <= " & Vratidatum(datumdo, True, True)
        If m_Partner > -1 Then
            m_StringFilter = m_StringFilter + " AND Partner = " + m_Partner.ToString
        End If
        If _IDOperater > -1 Then
            m_StringFilter = m_StringFilter + " AND IDOperater = " + _IDOperater.ToString
        End If

        ' Recomputes the totals with the new filter. This does nothing while _Popunjavam is True.
        Tabla_RowChanged(Nothing, New DataRowChangeEventArgs(Nothing, DataRowAction.Nothing))

        Return m_StringFilter
    End Function

    ''' <summary>
    ''' Marks one record as storno in the database. When stornirana is 0, it first adds each article
    ''' line's quantity back onto Artikli.kolicina. Stock changes and the mark share one
    ''' transaction.
    ''' </summary>
    Public Function Storno(m_IDFakture As Int32, stornirana As Int32) As Boolean
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim tran As SQLiteTransaction = Nothing
            Try
                kGlavna.Popunjavam = True
                ' Accepting first makes the current article quantities the baseline, so
                ' RejectChanges in the Catch undoes only the edits made here.
                kGlavna.TablaArtikli.AcceptChanges()
                veza.Open()
                tran = veza.BeginTransaction()

                Dim cmd As New SQLiteCommand(String.Empty, veza)
                cmd.Transaction = tran
                ' Stock is adjusted only when stornirana is 0. Passing 1 only re-marks the record,
                ' so quantities are not added twice.
                If stornirana = 0 Then
                    Dim _tabela As New DataTable
                    With _tabela.Columns
                        .Add("ID_Artikla", GetType(System.Int32))
                        .Add("Kolicina", GetType(System.Decimal))
                    End With


                    ' IDArtikal > -1 skips lines that carry no article.
                    cmd.CommandText = "SELECT IDArtikal, Kolicina FROM PovratDobavljaciArtikli " &
                                        "WHERE IDPovrat = @IDFakture AND IDArtikal > -1"
                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@IDFakture", m_IDFakture)
                    End With
                    Dim RedTabele As DataRow
                    Dim _select() As DataRow
                    Dim reader As SQLiteDataReader = cmd.ExecuteReader
                    ' Lines are buffered so the reader is closed before the same command object is
                    ' reused for the updates.
                    While reader.Read
                        RedTabele = _tabela.NewRow
                        For x = 0 To reader.FieldCount - 1
                            RedTabele(x) = reader(x)
                        Next
                        _tabela.Rows.Add(RedTabele)
                    End While
                    reader.Close()
                    reader = Nothing

                    If _tabela.Rows.Count > 0 Then

                        ' Example: a line with Kolicina 5 for an article at 12 leaves it at 17.
                        cmd.CommandText = "UPDATE Artikli SET kolicina = kolicina + @kolicina " &
                                        "WHERE ID = @IDArtikla"

                        With cmd.Parameters
                            .Clear()
                            .Add(New SQLiteParameter("@IDArtikla", DbType.Int32))
                            .Add(New SQLiteParameter("@kolicina", DbType.Decimal))

                        End With
                        For x = 0 To _tabela.Rows.Count - 1
                            cmd.Parameters(0).Value = _tabela.Rows(x)(0)
                            cmd.Parameters(1).Value = _tabela.Rows(x)(1)
                            ' Memory is updated only when exactly one database row changed, and
                            ' only if the article is loaded in kGlavna.TablaArtikli.
                            If cmd.ExecuteNonQuery() = 1 Then
                                _select = kGlavna.TablaArtikli.Select("ID = " & _tabela.Rows(x)(0).ToString, String.Empty)
                                If _select.Length = 1 Then
                                    _select(0)("Kolicina") = CDec(_select(0)("Kolicina")) + CDec(_tabela.Rows(x)(1))
                                End If
                            End If
                        Next
                    End If
                End If

                ' Success requires exactly one header row updated; otherwise the exception rolls
                ' back the stock changes too. The storno value in m_Tablica is not changed here.
                cmd.CommandText = "UPDATE PovratDobavljacima SET storno = 1 WHERE ID = " & m_IDFakture.ToString
                If cmd.ExecuteNonQuery() = 1 Then
                    Storno = True
                    tran.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Storniranje povratnice nije uspijelo !!!")
                End If
            Catch ex As Exception
                Storno = False
                kGlavna.TablaArtikli.RejectChanges()
                If tran IsNot Nothing Then
                    tran.Rollback()
                End If
                MsgBox(ex.Message)
            Finally
                veza.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using
        ' The log entry is built from the loaded row. If the record is not in m_Tablica, indexing
        ' throws and the empty Catch skips the entry.
        If Storno AndAlso bLog IsNot Nothing Then
            Try
                Dim red As DataRow = Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim _serijalizirano As String = bLog.SerijalizirajXML(red)
                bLog.Upis(LogK.ZapisTipoviLog.StornoPovratnica, red("Broj").ToString & " - " &
                          kGlavna.DajPartnerNaziv(CInt(red("Partner"))), _serijalizirano, CType(red("ID"), Integer), -1)
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes a record with its article lines and attachments in one transaction. When stornirana
    ''' is 0, it first adds line quantities back to Artikli exactly as Storno does. m_Tablica is
    ''' left unchanged.
    ''' </summary>
    Public Function BrisiFakturu(m_IDFakture As Int32, stornirana As Int32) As Boolean
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim tran As SQLiteTransaction = Nothing
            Try

                kGlavna.Popunjavam = True
                kGlavna.TablaArtikli.AcceptChanges()
                veza.Open()
                tran = veza.BeginTransaction()

                Dim cmd As New SQLiteCommand(String.Empty, veza)
                cmd.Transaction = tran
                If stornirana = 0 Then
                    Dim _tabela As New DataTable
                    With _tabela.Columns
                        .Add("ID_Artikla", GetType(System.Int32))
                        .Add("Kolicina", GetType(System.Decimal))
                    End With


                    cmd.CommandText = "SELECT IDArtikal, Kolicina FROM PovratDobavljaciArtikli " &
                                        "WHERE IDPovrat = @IDFakture AND IDArtikal > -1"
                    With cmd.Parameters
                        .Clear()
                        .AddWithValue("@IDFakture", m_IDFakture)
                    End With
                    Dim RedTabele As DataRow
                    Dim _select() As DataRow
                    Dim reader As SQLiteDataReader = cmd.ExecuteReader
                    While reader.Read
                        RedTabele = _tabela.NewRow
                        For x = 0 To reader.FieldCount - 1
                            RedTabele(x) = reader(x)
                        Next
                        _tabela.Rows.Add(RedTabele)
                    End While
                    reader.Close()
                    reader = Nothing

                    If _tabela.Rows.Count > 0 Then

                        cmd.CommandText = "UPDATE Artikli SET kolicina = kolicina + @kolicina " &
                                        "WHERE ID = @IDArtikla"

                        With cmd.Parameters
                            .Clear()
                            .Add(New SQLiteParameter("@IDArtikla", DbType.Int32))
                            .Add(New SQLiteParameter("@kolicina", DbType.Decimal))

                        End With
                        For x = 0 To _tabela.Rows.Count - 1
                            cmd.Parameters(0).Value = _tabela.Rows(x)(0)
                            cmd.Parameters(1).Value = _tabela.Rows(x)(1)
                            If cmd.ExecuteNonQuery() = 1 Then
                                _select = kGlavna.TablaArtikli.Select("ID = " & _tabela.Rows(x)(0).ToString, String.Empty)
                                If _select.Length = 1 Then
                                    _select(0)("Kolicina") = CDec(_select(0)("Kolicina")) + CDec(_tabela.Rows(x)(1))
                                End If
                            End If
                        Next
                    End If
                End If

                ' Child rows go first, and they share the transaction, so a failed header delete
                ' also rolls them back.
                cmd.CommandText = "DELETE FROM PovratDobavljaciArtikli " &
                                    "WHERE IDPovrat = " & m_IDFakture.ToString
                cmd.ExecuteNonQuery()

                cmd.CommandText = "DELETE FROM PovratDobavljacimaPrivitci " &
                        "WHERE IDPovrat = " & m_IDFakture.ToString
                cmd.ExecuteNonQuery()

                cmd.CommandText = "DELETE FROM PovratDobavljacima " &
                                    "WHERE ID = " & m_IDFakture.ToString
                ' An unknown ID deletes no header, throws, and rolls back everything above.
                If cmd.ExecuteNonQuery() = 1 Then
                    BrisiFakturu = True
                    tran.Commit()
                    kGlavna.TablaArtikli.AcceptChanges()
                Else
                    Throw New Exception("Brisanje povratnice nije uspijelo !!!")
                End If
            Catch ex As Exception
                BrisiFakturu = False
                kGlavna.TablaArtikli.RejectChanges()
                If tran IsNot Nothing Then
                    tran.Rollback()
                End If
                MsgBox(ex.Message)
            Finally
                veza.Close()
                kGlavna.Popunjavam = False
            End Try
        End Using
        ' The logged row must still be in m_Tablica, so calling MrezaBrisiPovratnicu before this
        ' leaves nothing to log.
        If BrisiFakturu AndAlso bLog IsNot Nothing Then
            Try
                Dim red As DataRow = Tablica.Select("ID = " & m_IDFakture.ToString)(0)
                Dim _serijalizirano As String = bLog.SerijalizirajXML(red)
                bLog.Upis(LogK.ZapisTipoviLog.BrisanjePovratnice, red("Broj").ToString & " - " &
                          kGlavna.DajPartnerNaziv(CInt(red("Partner"))), _serijalizirano, CType(red("ID"), Integer), -1)
            Catch ex As Exception

            End Try
        End If
    End Function

#End Region

#Region "METODE IZRAČUNA"

    ''' <summary>
    ''' Recomputes the eight totals over non-storno rows matching m_StringFilter. sender and e are
    ''' never read, so internal callers pass Nothing.
    ''' </summary>
    Private Sub Tabla_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Dim _string As String

        If Not _Popunjavam Then

            ' m_StringFilter is empty only before the first FilterString call, and then no joining
            ' AND is added.
            If m_StringFilter.Length = 0 Then
                _string = String.Empty
            Else
                _string = " AND  "
            End If
            Try
                ' When no row matches, Compute returns DBNull, the cast throws, and the total
                ' falls back to 0. Example: rows with Nabava 100 and 300 in range and storno 0
                ' give SUM 400, MAX 300, MIN 100 and AVG 200.
                IznosSUM = CType(m_Tablica.Compute("SUM(Nabava)", "Nabava IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosSUM = 0
            End Try

            Try
                IznosMAX = CType(m_Tablica.Compute("MAX(Nabava)", "Nabava IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosMAX = 0
            End Try
            Try
                IznosMIN = CType(m_Tablica.Compute("MIN(Nabava)", "Nabava IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosMIN = 0
            End Try
            Try
                IznosAVG = CType(m_Tablica.Compute("AVG(Nabava)", "Nabava IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                IznosAVG = 0
            End Try
            Try
                ' Prodaja totals use the same condition on their own column; rows with a null
                ' Prodaja are left out of them.
                ProdajaSUM = CType(m_Tablica.Compute("SUM(Prodaja)", "Prodaja IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaSUM = 0
            End Try
            Try
                ProdajaMAX = CType(m_Tablica.Compute("MAX(Prodaja)", "Prodaja IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaMAX = 0
            End Try
            Try
                ProdajaMIN = CType(m_Tablica.Compute("MIN(Prodaja)", "Prodaja IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaMIN = 0
            End Try
            Try
                ProdajaAVG = CType(m_Tablica.Compute("AVG(Prodaja)", "Prodaja IS NOT NULL" & _string & m_StringFilter & " AND storno = 0"), Decimal)
            Catch ex As Exception
                ProdajaAVG = 0
            End Try
        End If
    End Sub

#End Region

#Region "dispose"

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes repeat calls no-ops. The disposing argument is not consulted.
        If Not Me.disposedValue Then
            m_Tablica.Dispose()
            ' Clears the shared reference only if it still points here, so disposing an older
            ' instance cannot drop a newer one.
            If kPovratniceDobavljacima Is Me Then kPovratniceDobavljacima = Nothing
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "consruktor"
    Public Sub New()
        ' Defaults to 1 Jan of the current year through the end of today. Both Popuni and
        ' FilterString cut the one-second start back to midnight.
        Me.m_DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = Me.m_DatumOd
        Me.m_DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = Me.m_DatumDo
        Me.m_Partner = -1
        ' Runs before the table exists; with _Popunjavam still True, its recomputation call does
        ' nothing.
        FilterString()
        InicijalizirajTablice()
        ' Loads the window, clears _Popunjavam, and computes the first totals.
        Me.Popuni()

        kPovratniceDobavljacima = Me
        AddHandler Me.m_Tablica.RowChanged, AddressOf Tabla_RowChanged
    End Sub
#End Region

#Region "interface"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name must match the property name exactly, or bindings will not refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
#End Region

End Class
