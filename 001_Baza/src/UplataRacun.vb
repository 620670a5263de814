' Tracks and records payments against one invoice in a local SQLite database, either an issued
' invoice (Fakture, or the FaktureMalo tables for some _Sustav values) or a received one
' (UFakture). A constructor first builds an in-memory payment table and an account list. It then
' reads from the database either the invoice total and earlier paid sum, or every saved payment
' row. The payment table's RowChanged handler keeps the paid total, and with it the derived
' balance Razlika, current as rows are added. DodajUplatu, DodajIsplatu and BrisiRedakUplata each
' write one change inside a transaction: the payment row, its account movement, the invoice's paid
' flag and fund entries. They also adjust the cached account balances held in kGlavna, raise
' kGlavna.Popunjavam while they work, and refresh the collected funds only after the connection is
' closed.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SQLite

''' <summary>
''' Each instance serves one invoice; _Sustav and _PlacanjeIzlazni are set only in the constructors
''' and together choose every table name the SQL below uses.
''' </summary>
Public Class UplataRacun
    Implements IDisposable
    Implements INotifyPropertyChanged

    Private _Datum As Date
    ''' <summary>
    ''' For issued invoices, a value above zero switches the select, insert and delete SQL to the
    ''' FaktureMalo tables, while the paid-flag UPDATE switches only when it equals 1; it is also
    ''' written as the document kind of issued-invoice account movements and fund entries.
    ''' </summary>
    Private _Sustav As Integer
    Private _IDRacun As Integer

    Private _IznosUplate As Decimal
    Private _IznosRacun As Decimal
    ''' <summary>
    ''' Paid total that Razlika subtracts from the invoice total; the RowChanged handler rebuilds it
    ''' from _IznosRanijihUplata plus the rows in _TabliceUplate.
    ''' </summary>
    Private _IznosUplataUkupno As Decimal
    ''' <summary>
    ''' Paid sum read by PopuniPodatkeIzvodi; it stays 0 after the loading constructor, where the
    ''' loaded rows themselves make up the whole total.
    ''' </summary>
    Private _IznosRanijihUplata As Decimal
    ''' <summary>
    ''' Columns ID, Datum, Iznos and rbr, in that order, which PopuniUplate relies on when it copies
    ''' by position.
    ''' </summary>
    Private _TabliceUplate As Data.DataTable
    ''' <summary>
    ''' The value -1 matches the placeholder row of _TablaZiro and means no account, in which case
    ''' the add methods write no account movement.
    ''' </summary>
    Private _IDZiro As Integer
    Private _TablaZiro As Data.DataTable
    ''' <summary>
    ''' Invoice number quoted in account movement comments and in the log line of DodajIsplatu.
    ''' </summary>
    Private strBrojRacuna As String

    ''' <summary>
    ''' True selects the issued-invoice tables and DodajUplatu's side, false the UFakture tables and
    ''' DodajIsplatu's side; every SQL branch and every error text depends on it.
    ''' </summary>
    Private _PlacanjeIzlazni As Boolean

    Public Property TablaZiro As Data.DataTable
        Get
            Return _TablaZiro
        End Get
        Set(value As Data.DataTable)
            _TablaZiro = value
        End Set
    End Property

    Public Property IDZiro As Integer
        Get
            Return _IDZiro
        End Get
        Set(value As Integer)
            _IDZiro = value
        End Set
    End Property


    ''' <summary>
    ''' Amount of the next payment to save; the constructors fill it with the outstanding balance by
    ''' writing the field directly, so no change is notified then.
    ''' </summary>
    Public Property IznosUplate As Decimal
        Get
            Return _IznosUplate
        End Get
        Set(value As Decimal)
            _IznosUplate = value
            NotifyPropertyChanged("IznosUplate")
        End Set
    End Property
    Public Property Datum As Date
        Get
            Return _Datum
        End Get
        Set(value As Date)
            _Datum = value
        End Set
    End Property

    Public Property IDRacun As Integer
        Get
            Return _IDRacun
        End Get
        Set(value As Integer)
            _IDRacun = value
        End Set
    End Property

    Public Property IznosRacun As Decimal
        Get
            Return _IznosRacun
        End Get
        Set(value As Decimal)
            _IznosRacun = value
        End Set
    End Property
    Public Property IznosUplataUkupno As Decimal
        Get
            Return _IznosUplataUkupno
        End Get
        Set(value As Decimal)
            _IznosUplataUkupno = value
            NotifyPropertyChanged("IznosUplataUkupno")
        End Set
    End Property

    ''' <summary>
    ''' The getter derives the balance, e.g. an invoice of 100 with 60 paid gives 40; the setter
    ''' ignores its value and only raises PropertyChanged, so assigning Razlika = 0 stores nothing
    ''' and just tells bound views to reread it.
    ''' </summary>
    Public Property Razlika As Decimal
        Get
            Return _IznosRacun - _IznosUplataUkupno
        End Get
        Set(value As Decimal)
            NotifyPropertyChanged("Razlika")
        End Set
    End Property

    Public Property TablicaUplate As DataTable
        Get
            Return _TabliceUplate
        End Get
        Set(value As DataTable)
            _TabliceUplate = value
        End Set
    End Property

    'SAmo dodajes
    Public Sub New(ByVal id_dok As Integer, ByVal m_sustav As Integer, M_IZNOS_UPLATE As Decimal, M_DatumUplate As Date, ZiracID As Integer, JeIzlazni As Boolean, s_broj_racuna As String)
        ' Used to add payments: PopuniPodatkeIzvodi reads the invoice total and the paid sum from
        ' the database and, in its Finally, sets _IznosUplate to the outstanding balance,
        ' replacing the amount passed in.
        _IDRacun = id_dok
        _Sustav = m_sustav
        _IznosUplate = M_IZNOS_UPLATE
        _IDZiro = ZiracID
        strBrojRacuna = s_broj_racuna
        _PlacanjeIzlazni = JeIzlazni
        ' The tables must exist before the database read, because that read seeds rbr on
        ' _TabliceUplate and recomputes the total from its rows.
        InicijalizirajTablice()
        PopuniPodatkeIzvodi()
        _Datum = M_DatumUplate
        ' Stores nothing; it only notifies that the balance may have changed.
        Razlika = 0
    End Sub
    'Radis i update i add
    Public Sub New(ByVal id_dok As Integer, ByVal m_sustav As Integer, ByVal iznos_racun As Decimal, s_broj_racuna As String, JeIzlazni As Boolean)
        ' Loads every saved payment row so they can be listed and deleted; the invoice total comes
        ' from the caller and _IznosRanijihUplata stays 0, so the paid total is just the sum of
        ' the loaded rows.
        _IDRacun = id_dok
        _Sustav = m_sustav
        _IznosRacun = iznos_racun
        strBrojRacuna = s_broj_racuna
        _PlacanjeIzlazni = JeIzlazni
        InicijalizirajTablice()
        PopuniUplate()
        ' New payments made through this instance default to the current date and time.
        _Datum = Now
        Razlika = 0
    End Sub

    ''' <summary>
    ''' Builds both in-memory tables; rbr auto-increments so each payment row added later gets the
    ''' next sequence number, which the add methods then write to the database.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TabliceUplate = New Data.DataTable("Uplate")
        With _TabliceUplate.Columns
            .Add("ID", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Iznos", GetType(Decimal))
            .Add("rbr", GetType(Integer))
            .Item("rbr").AutoIncrement = True
        End With
        ' Each row added or changed in the payment table recomputes the paid total through this
        ' handler.
        AddHandler _TabliceUplate.RowChanged, AddressOf Tablica_RowChanged

        _TablaZiro = New Data.DataTable("Ziro")
        With _TablaZiro.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With

        ' Placeholder with ID -1 lets the user choose no account; the add methods write an account
        ' movement only for an ID above -1.
        _TablaZiro.Rows.Add(-1, "-------")
        ' Copies the shared account list from kGlavna.TablaZiro; the display name is the Ziro
        ' value alone when Banka is null, otherwise Ziro, a space and Banka.
        For i As Integer = 0 To kGlavna.TablaZiro.Rows.Count - 1
            If kGlavna.TablaZiro.Rows(i).Item("Banka").Equals(DBNull.Value) Then
                _TablaZiro.Rows.Add(kGlavna.TablaZiro.Rows(i).Item("ID"), kGlavna.TablaZiro.Rows(i).Item("Ziro"))
            Else
                _TablaZiro.Rows.Add(kGlavna.TablaZiro.Rows(i).Item("ID"), kGlavna.TablaZiro.Rows(i).Item("Ziro").ToString & " " & kGlavna.TablaZiro.Rows(i).Item("Banka").ToString)
            End If
        Next

    End Function
    ''' <summary>
    ''' The total is the earlier payments read by PopuniPodatkeIzvodi (0 otherwise) plus the rows
    ''' held here. Compute returns DBNull on an empty table, and adding DBNull throws. The Catch
    ''' turns that case, or any failure, into the earlier payments alone.
    ''' </summary>
    Private Sub Tablica_RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Try
            IznosUplataUkupno = _IznosRanijihUplata + _TabliceUplate.Compute("SUM(Iznos)", "Iznos IS NOT NULL")
        Catch ex As Exception
            IznosUplataUkupno = _IznosRanijihUplata
        End Try
        ' Razlika is derived, so after the total moves only a notification is needed.
        Razlika = 0
    End Sub

    ''' <summary>
    ''' Reads in one row the invoice total, the sum of its saved payments and its highest rbr, with
    ''' IFNULL turning an invoice without payments into 0 and 0; the seed then continues the
    ''' numbering, so with payments numbered up to 3 the next added row gets rbr 4.
    ''' </summary>
    Private Function PopuniPodatkeIzvodi() As Byte
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim sql As String
                If _PlacanjeIzlazni = True Then
                    sql = "SELECT Sveukupno, IFNULL((SELECT SUM(Iznos) FROM FakturePlacanje WHERE IDFakture = Fakture.ID), 0), IFNULL((SELECT max(rbr) FROM FakturePlacanje WHERE IDFakture = Fakture.ID), 0)  FROM Fakture WHERE ID = " & _IDRacun.ToString
                    If _Sustav > 0 Then
                        ' FakturePlacanje is renamed first; the next replacements match only
                        ' Fakture.ID and the outer FROM Fakture WHERE, so the subquery tables
                        ' already renamed to FaktureMaloPlacanje are not touched again.
                        sql = sql.Replace("FakturePlacanje", "FaktureMaloPlacanje")
                        sql = sql.Replace("Fakture.ID", "FaktureMalo.ID").Replace("FROM Fakture WHERE", "FROM FaktureMalo WHERE")
                    End If
                Else
                    ' Received invoices have a single table set, so _Sustav plays no part in this
                    ' query.
                    sql = "SELECT Sveukupno, IFNULL((SELECT SUM(Iznos) FROM UFakturePlacanje WHERE IDUFakture = UFakture.ID),0), IFNULL((SELECT max(rbr) FROM UFakturePlacanje WHERE IDUFakture = UFakture.ID),0) FROM UFakture WHERE ID = " & _IDRacun.ToString
                End If

                Dim dr As Data.SQLite.SQLiteDataReader = New SQLiteCommand(sql, veza).ExecuteReader(CommandBehavior.SingleRow)
                ' With no matching invoice nothing is read, and the total, paid sum and rbr seed
                ' keep their defaults of 0.
                If dr.Read Then
                    _IznosRacun = dr.Item(0)
                    _IznosUplataUkupno = dr.Item(1)
                    _IznosRanijihUplata = _IznosUplataUkupno
                    _TabliceUplate.Columns.Item("rbr").AutoIncrementSeed = CInt(dr.Item(2)) + 1
                End If
                dr.Close()
                dr = Nothing

            Catch ex As Exception
                ' Errors are only shown to the user; the Finally below still runs and the object
                ' stays in use with whatever values were read.
                If _PlacanjeIzlazni = True Then
                    MsgBox("Greška kod popunjavanja uplata !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                Else
                    MsgBox("Greška kod popunjavanja isplata !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                End If

            Finally
                ' Runs after success or failure alike, so the suggested amount and the notified
                ' totals are set in every case.
                veza.Close()
                veza.Dispose()
                ' Razlika uses the paid total read from the database, so the suggested amount is
                ' the outstanding balance. The call below keeps those earlier payments and adds
                ' the rows held in _TabliceUplate.
                _IznosUplate = Razlika
                Tablica_RowChanged(Nothing, Nothing)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Copies each saved payment row, in rbr order, into _TabliceUplate; every Rows.Add fires the
    ''' RowChanged handler, so the paid total grows row by row as they load.
    ''' </summary>
    Private Function PopuniUplate() As Byte
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()

                Dim sql As String
                If _PlacanjeIzlazni = True Then
                    sql = "SELECT ID, Datum, Iznos, rbr FROM FakturePlacanje WHERE IDFakture = " & _IDRacun.ToString & " ORDER BY rbr"
                    If _Sustav > 0 Then
                        sql = sql.Replace("FakturePlacanje", "FaktureMaloPlacanje")
                    End If
                Else
                    sql = "SELECT ID, Datum, Iznos, rbr FROM UFakturePlacanje WHERE IDUFakture = " & _IDRacun.ToString & " ORDER BY rbr"
                End If

                ' CloseConnection closes the connection as soon as the reader is closed.
                Dim dt As SQLiteDataReader = New SQLiteCommand(sql, veza).ExecuteReader(CommandBehavior.CloseConnection)
                Dim dr As DataRow = Nothing
                With dt
                    While .Read
                        dr = _TabliceUplate.NewRow
                        For i As Integer = 0 To .FieldCount - 1
                            ' Copies by position, so the SELECT must list ID, Datum, Iznos and rbr
                            ' in the same order as the table's columns.
                            dr(i) = .Item(i)
                        Next
                        _TabliceUplate.Rows.Add(dr)
                    End While
                    .Close()
                End With
            Catch ex As Exception
                If _PlacanjeIzlazni = True Then
                    MsgBox("Greška kod popunjavanja uplata !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                Else
                    MsgBox("Greška kod popunjavanja isplata !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                End If

            Finally
                veza.Close()
                veza.Dispose()
                ' Razlika here is the caller's invoice total minus the sum of the loaded rows.
                _IznosUplate = Razlika
                Tablica_RowChanged(Nothing, Nothing)
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Deletes one payment row of _TabliceUplate from the database together with its account
    ''' movement, removes it from the table, rewrites the invoice's paid flag and fund entries, and
    ''' reverses the amount in the cached account balance, all in one transaction.
    ''' </summary>
    Public Function BrisiRedakUplata(ByVal redak As DataRow) As Byte

        Dim myFond As DataRow()
        Dim iFondID As Integer

        Dim pZiroPromjena As Decimal


        Dim KolekcijaFondovi As New ArrayList

        Dim Placeno As Integer
        Dim id_uplate As Integer
        ' The amount is read before anything changes, because the cached balance reversal below
        ' needs it after the row is gone.
        pZiroPromjena = redak("Iznos")
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim myTrans As SQLiteTransaction = Nothing
            Try
                id_uplate = redak("ID")
                ' Flag in the shared kGlavna raised for the whole operation and lowered again in
                ' the Finally.
                kGlavna.Popunjavam = True
                ' Commits pending table edits first, so the RejectChanges in the Catch acts only
                ' on changes made after this point.
                _TabliceUplate.AcceptChanges()

                veza.Open()
                myTrans = veza.BeginTransaction

                Dim sqlStavka As String = String.Empty
                ' The command starts with empty text; each step below sets its own text and
                ' parameters on this same connection.
                Dim myCMD As New SQLiteCommand(sqlStavka, veza)

                If _PlacanjeIzlazni = True Then
                    ' The payment is deleted by its own ID from the table chosen by the invoice
                    ' kind and, for issued invoices, by _Sustav.
                    sqlStavka = "DELETE FROM FakturePlacanje WHERE ID =" & id_uplate.ToString
                    If _Sustav > 0 Then
                        sqlStavka = sqlStavka.Replace("FakturePlacanje", "FaktureMaloPlacanje")
                    End If
                Else
                    sqlStavka = "DELETE FROM UFakturePlacanje WHERE ID =" & id_uplate.ToString
                End If
                myCMD.CommandText = sqlStavka

                Dim rez As Integer = myCMD.ExecuteNonQuery
                ' The account movement is deleted only when exactly one payment row was deleted.
                ' The movement is matched by the payment ID and by its kind: Vrsta 1 with the
                ' document type for issued invoices, Vrsta 2 (as DodajIsplatu writes it) otherwise.
                If rez = 1 Then
                    If _PlacanjeIzlazni = True Then
                        myCMD.CommandText = "DELETE FROM ZiracPromet WHERE IDDokument= " & id_uplate.ToString & " AND Vrsta=1 AND VrstaDokumenta =" & _Sustav.ToString
                    Else
                        myCMD.CommandText = "DELETE FROM ZiracPromet WHERE IDDokument= " & id_uplate.ToString & " AND Vrsta= 2"
                    End If
                    myCMD.ExecuteNonQuery()
                End If

                ' The row leaves the table before the paid flag is decided, so that decision reads
                ' Razlika after the removal.
                _TabliceUplate.Rows.Remove(redak)
                ' Placeno stays 0 unless the balance is exactly zero, and at 0 the paid date below
                ' is cleared to NULL.
                If Razlika = 0 Then
                    Placeno = 1
                End If

                If _PlacanjeIzlazni = True Then
                    sqlStavka = "UPDATE Fakture SET Placeno = @Placeno, PlacenoDatum = @PlacenoDatum WHERE ID = " & _IDRacun.ToString
                    If _Sustav = 1 Then
                        sqlStavka = sqlStavka.Replace("Fakture", "FaktureMalo")
                    End If
                Else
                    sqlStavka = "UPDATE UFakture SET Placeno = @Placeno, PlacenoDatum = @PlacenoDatum WHERE ID = " & _IDRacun.ToString
                End If
                myCMD.CommandText = sqlStavka
                myCMD.Parameters.Clear()
                myCMD.Parameters.AddWithValue("@Placeno", Placeno)

                ' A paid invoice gets the current time as PlacenoDatum; an unpaid one gets NULL.
                If Placeno = 1 Then
                    myCMD.Parameters.AddWithValue("@PlacenoDatum", Now)
                Else
                    myCMD.Parameters.AddWithValue("@PlacenoDatum", DBNull.Value)
                End If

                myCMD.ExecuteNonQuery()

                ' Reverses the payment in the cached account list: DodajUplatu added the amount to
                ' Stanje and DodajIsplatu subtracted it, so deleting does the opposite; only the
                ' account in IDZiro is touched, and only when exactly one cached row has that ID.
                myFond = kGlavna.TablaZiro.Select("ID = " & IDZiro.ToString)
                If myFond.Length = 1 Then
                    If _PlacanjeIzlazni Then
                        myFond(0)("Stanje") = CDec(myFond(0)("Stanje")) - pZiroPromjena
                    Else
                        myFond(0)("Stanje") = CDec(myFond(0)("Stanje")) + pZiroPromjena
                    End If
                End If

                If _PlacanjeIzlazni = True Then
                    ' RijesiFondove gets the same command, the paid state and the fund list; the
                    ' entries of that list are refreshed after the Using block.
                    kFakture.RijesiFondove(myCMD, Placeno = 1, _IDRacun, KolekcijaFondovi)
                Else
                    kUFakture.RijesiFondove(myCMD, Placeno = 1, _IDRacun, KolekcijaFondovi)
                End If
                ' The fund marked Uvjetan = -1 is taken by index 0, so if no such fund exists this
                ' throws and the Catch rolls the whole deletion back.
                iFondID = kGlavna.TablicaFondovi.Select("Uvjetan = -1")(0)("ID")

                ' While the invoice stays unpaid and payments remain, the remaining payment rows
                ' are copied into FondoviPrometi for that fund: issued-invoice amounts as stored
                ' with kFakture.Sustav as the document kind, received-invoice amounts negated (0 -
                ' Iznos) with document kind 2.
                If _TabliceUplate.Rows.Count > 0 And Placeno = 0 Then
                    If _PlacanjeIzlazni = True Then
                        myCMD.CommandText = "INSERT INTO FondoviPrometi(IDFond, IDDokument, VrstaDokument, Datum, Iznos)" &
                                         "SELECT " & iFondID.ToString & ", IDFakture, " & kFakture.Sustav.ToString & ", Datum, Iznos FROM FakturePlacanje WHERE IDFakture = " &
                                         _IDRacun.ToString
                        If _Sustav > 0 Then myCMD.CommandText = myCMD.CommandText.Replace("FakturePlacanje", "FaktureMaloPlacanje")
                    Else
                        myCMD.CommandText = "INSERT INTO FondoviPrometi(IDFond, IDDokument, VrstaDokument, Datum, Iznos)" &
                                        "SELECT " & iFondID.ToString & ", IDUFakture, 2, Datum, 0 -Iznos FROM UFakturePlacanje WHERE IDUFakture = " &
                                        _IDRacun.ToString
                    End If
                    myCMD.ExecuteNonQuery()
                End If

                ' AcceptChanges runs only after the commit, so the table's accepted state matches
                ' what was written.
                myTrans.Commit()
                _TabliceUplate.AcceptChanges()
            Catch ex As Exception
                myTrans.Rollback()
                If _PlacanjeIzlazni = True Then
                    MsgBox("Greška kod brisanja uplate !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                Else
                    MsgBox("Greška kod brisanja isplate !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                End If

                _TabliceUplate.RejectChanges()
            Finally
                veza.Close()
                veza.Dispose()
                ' Set through the property so bound views learn the new suggested amount, which is
                ' the balance after the deletion.
                IznosUplate = Razlika

                kGlavna.Popunjavam = False
            End Try
        End Using

        ' Funds are refreshed after the connection's Using block has ended; after a failure the
        ' list still holds whatever IDs were added before the error.
        If KolekcijaFondovi.Count > 0 Then
            For i As Integer = 0 To KolekcijaFondovi.Count - 1
                kGlavna.RefreshFond(KolekcijaFondovi(i), True)
            Next
        End If
        ' Assigns IDOdabraniZiro its current value when that view shows this account; any effect
        ' comes from that property's setter.
        If kGlavna.kZiroUplateIsplate IsNot Nothing Then
            If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro
            End If
        End If

    End Function

    ''' <summary>
    ''' Saves _IznosUplate dated _Datum as a new payment on an issued invoice: a table row, a
    ''' FakturePlacanje or FaktureMaloPlacanje row, an optional account movement, the paid flag and
    ''' fund entries, in one transaction; the two ByRef arguments receive the new IDs and keep their
    ''' passed values when no ID is read.
    ''' </summary>
    Public Function DodajUplatu(ByRef Out_IDUplata As Integer, ByRef OUT_IDZiracPromet As Integer) As Byte
        Dim myFondID As Integer
        Dim myFond As DataRow()


        Dim KolekcijaFondovi As New ArrayList

        Dim pred As Integer
        Dim refresh As Boolean
        Dim red As DataRow = Nothing
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim myTrans As SQLiteTransaction = Nothing
            Try
                kGlavna.Popunjavam = True
                ' Accepting first means a failure's RejectChanges removes only the row added next.
                _TabliceUplate.AcceptChanges()

                red = _TabliceUplate.NewRow
                red("Datum") = _Datum
                red("Iznos") = _IznosUplate
                ' Adding the row fires the RowChanged handler, so the paid total already includes
                ' this amount when Razlika decides the paid flag below; the row also takes its rbr
                ' from the seeded auto-increment.
                _TabliceUplate.Rows.Add(red)

                veza.Open()
                myTrans = veza.BeginTransaction

                Dim sqlStavka As String
                sqlStavka = "INSERT INTO FakturePlacanje(IDFakture, Datum, Iznos, rbr) VALUES (@IDFakture, @Datum, @Iznos, @rbr)"
                If _Sustav > 0 Then
                    sqlStavka = sqlStavka.Replace("FakturePlacanje", "FaktureMaloPlacanje")
                End If

                Dim myCMD As New SQLiteCommand(sqlStavka, veza)
                myCMD.Transaction = myTrans

                With myCMD.Parameters

                    .AddWithValue("@IDFakture", _IDRacun)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@Iznos", _IznosUplate)
                    ' The sequence number written to the database is the one the table just
                    ' assigned.
                    .AddWithValue("@rbr", red("rbr"))
                End With

                Dim rez As Integer = myCMD.ExecuteNonQuery
                ' Later steps run only when exactly one row was inserted; otherwise the
                ' transaction is committed with nothing more written.
                If rez = 1 Then
                    ' last_insert_rowid returns the ID just created on this connection; it goes
                    ' into the row so that BrisiRedakUplata can later delete the payment by ID.
                    myCMD.CommandText = "SELECT last_insert_rowid()"
                    Dim id As Object = myCMD.ExecuteScalar
                    If Not (id Is Nothing OrElse id.Equals(DBNull.Value)) Then
                        red("ID") = CInt(id)
                        Out_IDUplata = id
                    End If

                    ' Only a real account, not the -1 placeholder, gets a ZiracPromet movement of
                    ' Vrsta 1 with the positive amount.
                    If _IDZiro > -1 Then
                        myCMD.CommandText = "INSERT INTO " &
                                    "ZiracPromet(Datum, Iznos, Vrsta, Komentar, IDZirac, IDDokument, VrstaDokumenta) " &
                                    "VALUES (@Datum, @Iznos, 1, @Komentar, @IDZirac,@IDDokument, @VrstaDokumenta)"
                        With myCMD.Parameters
                            .Clear()
                            .AddWithValue("@Datum", _Datum)
                            .AddWithValue("@Iznos", _IznosUplate)
                            .AddWithValue("@Komentar", "Uplata generirana plaćanjem izlaznog računa br.""" & strBrojRacuna & """")
                            .AddWithValue("@IDZirac", _IDZiro)
                            ' IDDokument holds the payment ID, which is how BrisiRedakUplata finds
                            ' this movement again together with Vrsta 1 and the same document
                            ' kind.
                            .AddWithValue("@IDDokument", red("ID"))
                            .AddWithValue("@VrstaDokumenta", _Sustav)
                        End With
                        If myCMD.ExecuteNonQuery > 0 Then

                            myCMD.CommandText = "SELECT last_insert_rowid()"

                            id = myCMD.ExecuteScalar
                            If Not (id Is Nothing OrElse id.Equals(DBNull.Value)) Then
                                OUT_IDZiracPromet = id
                            End If
                            If kGlavna.kZiroUplateIsplate IsNot Nothing Then
                                If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                                    kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro
                                End If
                            End If
                            myFond = kGlavna.TablaZiro.Select("ID = " & IDZiro.ToString)
                            If myFond.Length = 1 Then
                                ' The cached account balance grows by the payment amount.
                                myFond(0)("Stanje") = CDec(myFond(0)("Stanje")) + _IznosUplate
                            End If

                        End If
                    End If

                    ' Example: invoice 100, earlier payments 60, this payment 40 gives a total of
                    ' 100 and Razlika 0, so Placeno is 1 with today's date; a payment of 30 leaves
                    ' Razlika 10 and writes Placeno 0 with a NULL date.
                    If Razlika = 0 Then
                        pred = 1
                    End If
                    sqlStavka = "UPDATE Fakture SET Placeno = @Placeno, PlacenoDatum = @PlacenoDatum WHERE ID = " & _IDRacun.ToString
                    If _Sustav = 1 Then
                        sqlStavka = sqlStavka.Replace("Fakture", "FaktureMalo")
                    End If
                    myCMD.CommandText = sqlStavka
                    myCMD.Parameters.Clear()
                    myCMD.Parameters.AddWithValue("@Placeno", pred)

                    If pred = 1 Then
                        myCMD.Parameters.AddWithValue("@PlacenoDatum", Now)
                    Else
                        myCMD.Parameters.AddWithValue("@PlacenoDatum", DBNull.Value)
                    End If

                    myCMD.ExecuteNonQuery()


                    refresh = True

                    ' When fully paid, the matching row in the open invoice list of kFakture is
                    ' flagged as well, but only if that list shows the same system value.
                    If pred = 1 Then
                        If kFakture IsNot Nothing Then
                            If kFakture.Sustav = _Sustav Then


                                Dim myRacun As DataRow()
                                myRacun = kFakture.Tablica.Select("ID = " & _IDRacun.ToString)
                                If myRacun.Length = 1 Then
                                    myRacun(0)("Placeno") = 1
                                End If

                            End If
                        End If

                    End If

                    ' Fully paid: fund handling goes to kFakture.RijesiFondove; still open: one
                    ' FondoviPrometi entry posts this amount, dated now, to the Uvjetan = -1 fund,
                    ' and that fund is queued for refresh.
                    If pred = 1 Then


                        kFakture.RijesiFondove(myCMD, True, _IDRacun, KolekcijaFondovi)
                    Else
                        myFondID = kGlavna.TablicaFondovi.Select("Uvjetan = -1")(0)("ID")
                        myCMD.CommandText = "INSERT INTO FondoviPrometi(IDFond, IDDokument, VrstaDokument, Datum, Iznos) " &
                            " VALUES (" & myFondID.ToString & ", " & _IDRacun.ToString & ", " & _Sustav.ToString & ", @Datum, @Iznos)"
                        With myCMD.Parameters
                            .Clear()
                            .AddWithValue("@Datum", Now)
                            .AddWithValue("@Iznos", _IznosUplate)
                        End With
                        myCMD.ExecuteNonQuery()
                        KolekcijaFondovi.Add(myFondID)
                    End If

                End If
                myTrans.Commit()
                _TabliceUplate.AcceptChanges()
            Catch ex As Exception
                MsgBox("Greška kod unosa uplate !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                myTrans.Rollback()
                ' After the rollback, RejectChanges drops the row added at the start, since the
                ' table was accepted just before it.
                _TabliceUplate.RejectChanges()
            Finally
                veza.Close()
                veza.Dispose()
                ' Same value as Razlika, set through the property so bound views are told; after a
                ' successful add it is the new outstanding balance.
                IznosUplate = _IznosRacun - _IznosUplataUkupno

                kGlavna.Popunjavam = False
            End Try
        End Using
        If KolekcijaFondovi.Count > 0 Then
            For i As Integer = 0 To KolekcijaFondovi.Count - 1
                kGlavna.RefreshFond(KolekcijaFondovi(i), True)
            Next
        End If

        If kGlavna.kZiroUplateIsplate IsNot Nothing Then
            If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro
            End If
        End If


        ' Logging happens only once the paid-flag update was reached; the number comes from
        ' kGlavna.DajBrojRacuna rather than strBrojRacuna, and any logging error is swallowed.
        If refresh AndAlso bLog IsNot Nothing Then
            Dim str_J As String
            Try
                Dim Xml As String
                Dim broj As String
                broj = kGlavna.DajBrojRacuna(_IDRacun, _Sustav)
                Xml = bLog.SerijalizirajXML(red)
                str_J = " br." & broj & " iznos = " & Format(_IznosUplate, "N2")
                bLog.Upis(93, str_J, Xml, _IDRacun, _Sustav)
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Same flow as DodajUplatu for a received invoice: the row goes to UFakturePlacanje, the
    ''' account movement uses Vrsta 2, a negated amount and document kind 2, and the cached balance
    ''' drops by the amount.
    ''' </summary>
    Public Function DodajIsplatu(ByRef Out_IDUplata As Integer, ByRef OUT_IDZiracPromet As Integer) As Byte
        Dim OUTPlaceno As Integer
        Dim KolekcijaFondovi As New ArrayList

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Dim myTrans As SQLiteTransaction = Nothing
            Try
                kGlavna.Popunjavam = True
                _TabliceUplate.AcceptChanges()

                Dim red As DataRow = _TabliceUplate.NewRow
                red("Datum") = _Datum
                red("Iznos") = _IznosUplate
                _TabliceUplate.Rows.Add(red)

                veza.Open()
                myTrans = veza.BeginTransaction

                Dim sqlStavka As String
                ' The @IDFakture parameter fills the IDUFakture column; received invoices have no
                ' FaktureMalo variant, so _Sustav does not alter this SQL.
                sqlStavka = "INSERT INTO UFakturePlacanje(IDUFakture, Datum, Iznos, rbr) VALUES (@IDFakture, @Datum, @Iznos, @rbr)"

                Dim myCMD As New SQLiteCommand(sqlStavka, veza)
                myCMD.Transaction = myTrans

                With myCMD.Parameters

                    .AddWithValue("@IDFakture", _IDRacun)
                    .AddWithValue("@Datum", _Datum)
                    .AddWithValue("@Iznos", _IznosUplate)
                    .AddWithValue("@rbr", red("rbr"))
                End With

                Dim rez As Integer = myCMD.ExecuteNonQuery
                If rez = 1 Then
                    myCMD.CommandText = "SELECT last_insert_rowid()"
                    Dim id As Object = myCMD.ExecuteScalar
                    If Not (id Is Nothing OrElse id.Equals(DBNull.Value)) Then
                        Out_IDUplata = id
                        red("ID") = CInt(id)
                    End If

                    If _IDZiro > -1 Then
                        myCMD.CommandText = "INSERT INTO " &
                                    "ZiracPromet(Datum, Iznos, Vrsta, Komentar, IDZirac, IDDokument, VrstaDokumenta) " &
                                    "VALUES (@Datum, @Iznos, 2, @Komentar, @IDZirac,@IDDokument, @VrstaDokumenta)"
                        With myCMD.Parameters
                            .Clear()
                            .AddWithValue("@Datum", _Datum)
                            ' Money leaves the account, so the movement is stored negative: a
                            ' payment of 250 is written as -250.
                            .AddWithValue("@Iznos", 0 - _IznosUplate)
                            .AddWithValue("@Komentar", "Isplata generirana plaćanjem ulaznog računa br.""" & strBrojRacuna & """")
                            .AddWithValue("@IDZirac", _IDZiro)
                            .AddWithValue("@IDDokument", red("ID"))
                            .AddWithValue("@VrstaDokumenta", 2)
                        End With
                        If myCMD.ExecuteNonQuery > 0 Then

                            myCMD.CommandText = "SELECT last_insert_rowid()"

                            id = myCMD.ExecuteScalar
                            If Not (id Is Nothing OrElse id.Equals(DBNull.Value)) Then
                                OUT_IDZiracPromet = id
                            End If
                            Dim myFond As DataRow()

                            myFond = kGlavna.TablaZiro.Select("ID = " & IDZiro.ToString)
                            If myFond.Length = 1 Then
                                myFond(0)("Stanje") = CDec(myFond(0)("Stanje")) - _IznosUplate
                            End If

                        End If
                    End If

                    ' Paid only when the balance is exactly zero, with the same date rule as
                    ' DodajUplatu.
                    If Razlika = 0 Then
                        OUTPlaceno = 1
                    End If
                    sqlStavka = "UPDATE UFakture SET Placeno = @Placeno, PlacenoDatum = @PlacenoDatum WHERE ID = " & _IDRacun.ToString
                    myCMD.CommandText = sqlStavka
                    myCMD.Parameters.Clear()
                    myCMD.Parameters.AddWithValue("@Placeno", OUTPlaceno)

                    If OUTPlaceno = 1 Then
                        myCMD.Parameters.AddWithValue("@PlacenoDatum", Now)
                    Else
                        myCMD.Parameters.AddWithValue("@PlacenoDatum", DBNull.Value)
                    End If

                    myCMD.ExecuteNonQuery()


                    ' When fully paid, the Uvjetan = -1 fund is queued for refresh before
                    ' kUFakture.RijesiFondove runs; otherwise that fund gets an entry with the
                    ' negated amount and document kind 2.
                    If OUTPlaceno = 1 Then
                        Dim myFondID As Integer
                        myFondID = kGlavna.TablicaFondovi.Select("Uvjetan = -1")(0)("ID")
                        KolekcijaFondovi.Add(myFondID)
                        kUFakture.RijesiFondove(myCMD, True, _IDRacun, KolekcijaFondovi)

                    Else
                        Dim myFondID As Integer
                        myFondID = kGlavna.TablicaFondovi.Select("Uvjetan = -1")(0)("ID")
                        myCMD.CommandText = "INSERT INTO FondoviPrometi(IDFond, IDDokument, VrstaDokument, Datum, Iznos) " &
                            " VALUES (" & myFondID.ToString & ", " & _IDRacun.ToString & ", 2, @Datum, @Iznos)"
                        With myCMD.Parameters
                            .Clear()
                            .AddWithValue("@Datum", Now)
                            .AddWithValue("@Iznos", 0 - _IznosUplate)
                        End With
                        myCMD.ExecuteNonQuery()
                        KolekcijaFondovi.Add(myFondID)
                    End If


                End If

                myTrans.Commit()
                _TabliceUplate.AcceptChanges()
                ' Logged only after the commit, with the invoice number held in strBrojRacuna.
                If bLog IsNot Nothing Then
                    bLog.Upis(95, " br." & strBrojRacuna & " iznos = " & Format(_IznosUplate, "N2"), bLog.SerijalizirajXML(red), _IDRacun, _Sustav)
                End If

            Catch ex As Exception
                MsgBox("Greška kod unosa isplate !!!" & vbNewLine & "Opis greške : " & ex.Message, MsgBoxStyle.Critical, "Greška")
                myTrans.Rollback()
                _TabliceUplate.RejectChanges()
            Finally
                veza.Close()
                veza.Dispose()
                ' Equals Razlika, and going through the property notifies bound views of the new
                ' suggested amount.
                IznosUplate = _IznosRacun - _IznosUplataUkupno

                kGlavna.Popunjavam = False
            End Try
        End Using
        If KolekcijaFondovi.Count > 0 Then
            For i As Integer = 0 To KolekcijaFondovi.Count - 1
                kGlavna.RefreshFond(KolekcijaFondovi(i), True)
            Next
        End If

        If kGlavna.kZiroUplateIsplate IsNot Nothing Then
            If kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro Then
                kGlavna.kZiroUplateIsplate.IDOdabraniZiro = IDZiro
            End If
        End If
    End Function

    ''' <summary>
    ''' Disposes both tables on the first call only; later calls just set the flag again, and the
    ''' disposing argument is not consulted.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            _TablaZiro.Dispose()
            _TabliceUplate.Dispose()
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
    ''' <summary>
    ''' Raised only by the IznosUplate, IznosUplataUkupno and Razlika setters; values written
    ''' straight to the fields, as the loading methods do, notify nobody until one of those setters
    ''' runs.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Set by Dispose so the tables are disposed a single time.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
