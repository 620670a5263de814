' Loads service work orders from the local SQLite database into a bindable DataTable, along with
' the item lines and the consumed services and goods of one selected order. It also builds a
' row-filter string from a date range, a partner and an operator. The database is queried over the
' widest date range requested so far, while narrower ranges and the ID filters only rebuild the
' filter string and raise FilterPromijenjen. The Popunjavam flag is set while a load runs, and the
' setters check it so that values changed during a load do not start another query. Delete,
' priority and status changes write to the database first and then remove or patch the matching
' rows already in memory.
Imports System.ComponentModel
Imports System.Data.SQLite
Public Class ServisRadniNalog
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The order of steps matters here. Popuni reads _StariDatumOd and _StariDatumDo and clears
    ''' _TablicaNalog, so the dates must be set and InicijalizirajTablice must run before the first
    ''' load. The instance is also stored in bServisRadniNalog.
    ''' </summary>
    Public Sub New()
        bServisRadniNalog = Me
        ' On 15 March the default range is 1 January 00:00:01 to 15 March 23:59:59. Popuni and
        ' Filtriraj both round these values to whole days anyway.
        _DatumOd = New Date(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = _DatumOd
        _DatumDo = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = _DatumDo
        _IDPartner = -1
        InicijalizirajTablice()
        Popuni()
    End Sub

    ''' <summary>
    ''' The loaders set the private field directly, so no PropertyChanged is raised for their own
    ''' start and end. Only external assignments through the property notify bindings.
    ''' </summary>
    Private _Popunjavam As Boolean
    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            _Popunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property

    ''' <summary>
    ''' A value of -1 means no partner filter. The setter only rebuilds the filter string and never
    ''' queries the database.
    ''' </summary>
    Private _IDPartner As Integer = -1
    Public Property IDPartner As Integer
        Get
            Return _IDPartner
        End Get
        Set(value As Integer)
            _IDPartner = value
            Filtriraj()
            NotifyPropertyChanged("IDPartner")
        End Set
    End Property
    ''' <summary>
    ''' A value of -1 means no operator filter. As with IDPartner, a change only rebuilds the filter
    ''' string.
    ''' </summary>
    Private _IDOperater As Integer = -1
    Public Property IDOperater As Integer
        Get
            Return _IDOperater
        End Get
        Set(value As Integer)
            _IDOperater = value
            Filtriraj()
            NotifyPropertyChanged("IDOperater")
        End Set
    End Property

    ''' <summary>
    ''' Popuni fills rows by column position, so this table's column order must match its SELECT
    ''' exactly.
    ''' </summary>
    Private _TablicaNalog As DataTable
    Public Property TablicaNalog As DataTable
        Get
            Return _TablicaNalog
        End Get
        Set(value As DataTable)
            _TablicaNalog = value
            NotifyPropertyChanged("TablicaNalog")
        End Set
    End Property


    ''' <summary>
    ''' _StariDatumOd and _StariDatumDo hold the widest range loaded so far. The setter reloads only
    ''' when the new start is earlier than that range. Example: with data loaded from 1 January,
    ''' setting 1 March only narrows the filter, but setting 1 December of the previous year reloads
    ''' from 1 December.
    ''' </summary>
    Private _DatumOd As Date
    Private _StariDatumOd As Date
    Public Property DatumOd As Date
        Get
            Return _DatumOd
        End Get
        Set(value As Date)
            _DatumOd = value
            If _StariDatumOd > _DatumOd Then
                _StariDatumOd = _DatumOd
                If Not Popunjavam Then Popuni()
            End If
            Filtriraj()

            NotifyPropertyChanged("DatumOd")
        End Set
    End Property
    Private _DatumDo As Date
    Private _StariDatumDo As Date
    ''' <summary>
    ''' This mirrors DatumOd: only moving the end later than anything loaded triggers Popuni, and
    ''' every change rebuilds the filter.
    ''' </summary>
    Public Property DatumDo As Date
        Get
            Return _DatumDo
        End Get
        Set(value As Date)
            _DatumDo = value
            If _StariDatumDo < _DatumDo Then
                _StariDatumDo = _DatumDo
                If Not Popunjavam Then Popuni()
            End If
            Filtriraj()

            NotifyPropertyChanged("DatumDo")
        End Set
    End Property

    Private _TablicaArtikli As DataTable
    ''' <summary>
    ''' Holds the item lines of the selected order. The first 12 columns come from the query in
    ''' PopuniArtikle, and GrupaString is computed afterwards.
    ''' </summary>
    Public Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property

    Private _TablicaUtrosak As DataTable
    ''' <summary>
    ''' Holds the services and goods consumed on the selected order. The Vrsta column receives the
    ''' literal kind text from the query.
    ''' </summary>
    Public Property TablicaUtrosak As DataTable
        Get
            Return _TablicaUtrosak
        End Get
        Set(value As DataTable)
            _TablicaUtrosak = value
            NotifyPropertyChanged("TablicaUtrosak")
        End Set
    End Property

    ''' <summary>
    ''' Setting a new ID clears and reloads both detail tables unless a load is already in progress.
    ''' No PropertyChanged is raised here.
    ''' </summary>
    Private _SelektiraniNalogID As Integer = -1
    Public Property SelektiraniNalogID As Integer
        Get
            Return _SelektiraniNalogID
        End Get
        Set(value As Integer)
            _SelektiraniNalogID = value
            If Not _Popunjavam Then PopuniArtikle()
        End Set
    End Property

    Private _FilterString As String = String.Empty
    ''' <summary>
    ''' Filtriraj writes the backing field directly, so its rebuilds are announced by
    ''' FilterPromijenjen rather than by PropertyChanged.
    ''' </summary>
    Public Property FilterString As String
        Get
            Return _FilterString
        End Get
        Set(value As String)
            _FilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
    End Property
    ''' <summary>
    ''' Builds the expression in the DataTable row-filter syntax and also runs when IDOperater
    ''' changes. Example: partner 5 and operator -1 give "Datum &gt;= &lt;from&gt; AND Datum &lt;=
    ''' &lt;to&gt; AND IDPartner = 5".
    ''' </summary>
    Public Sub Filtriraj() 'Poziva ako se promjeni datumOd ili DatumDo ili IDPartner
        ' Both ends are rounded to whole days, so any time part in the chosen dates cannot cut off
        ' orders on the first or last day.
        Dim datumOd As Date = New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
        Dim datumDo As Date = New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)
        _FilterString = "Datum >= " & Vratidatum(datumOd, False, True) & " AND Datum <= " & Vratidatum(datumDo, True, True)
        If _IDPartner > -1 Then _FilterString += " AND IDPartner = " & _IDPartner.ToString
        If _IDOperater > -1 Then _FilterString += " AND IDOperater = " & _IDOperater.ToString
        RaiseEvent FilterPromijenjen()
    End Sub
    Public Event FilterPromijenjen()
    ''' <summary>
    ''' Removes the detail rows first and the order rows last, all in one batch command. The result
    ''' is True when the command reports more than zero affected rows. A database error shows a
    ''' message box and returns False.
    ''' </summary>
    Public Function BrisiNalog(id_nalog() As Integer) As Boolean
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim indexi As String = DajIndexiSqlIn(id_nalog)
                Dim naredba As New SQLiteCommand("DELETE FROM ServisRadniNalogUsluge WHERE IDNalog IN " & indexi & ";
                    DELETE FROM ServisRadniNalogRoba WHERE IDNalog IN " & indexi & ";
                    DELETE FROM ServisRadniNalogRoba WHERE IDNalog IN " & indexi & ";
                    DELETE FROM ServisRadniNalogArtikli WHERE IDRadniNalog IN " & indexi & ";
                    DELETE FROM ServisRadniNalog WHERE ID IN " & indexi, veza)
                If naredba.ExecuteNonQuery > 0 Then
                    BrisiNalog = True
                Else
                    BrisiNalog = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                BrisiNalog = False
            Finally
                veza.Close()
            End Try
        End Using
        'od ovog trena ide u log
        If BrisiNalog AndAlso bLog Is Nothing = False Then
            Try
                Dim arows As DataRow() = _TablicaNalog.Select("ID IN " & DajIndexiSqlIn(id_nalog))
                Dim xml As String
                For i As Integer = arows.Length - 1 To 0 Step -1
                    xml = bLog.SerijalizirajXML(arows(i))
                    ' Each entry carries the order number and partner text as its description,
                    ' plus the serialized row and its ID.
                    bLog.Upis(106, arows(i).Item("Broj").ToString & " - " & arows(i).Item("PartnerString").ToString, xml, CInt(arows(i).Item("ID")), -1)
                    _TablicaNalog.Rows.Remove(arows(i))
                Next
            Catch ex As Exception

            End Try
        End If
    End Function
    ''' <summary>
    ''' Only the Storno column in the database changes. A loaded row keeps its old Storno value
    ''' until it is reloaded, for example through Popuni with its ID.
    ''' </summary>
    Public Function StornoNalog(id_nalog As Integer) As Boolean
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim naredba As New SQLiteCommand("UPDATE ServisRadniNalog SET Storno = 1 WHERE ID = " & id_nalog.ToString, veza)
                If naredba.ExecuteNonQuery > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                veza.Close()
            End Try
        End Using
    End Function
    Public Function PromijeniPrioritet(id_nalog() As Integer, m_Prioritet As Integer) As Boolean
        ' Builds a parenthesized list by hand. Example: IDs {4, 7} become "(4, 7)", and an empty
        ' array becomes "()".
        Dim sqlin As String = "("
        Dim flag As Boolean 'Za vidjeti da li se začinje dodavanje u Query
        For i As Integer = 0 To id_nalog.Length - 1
            If flag = False Then
                sqlin += id_nalog(i).ToString
                flag = True
            Else
                sqlin += ", " & id_nalog(i).ToString
            End If
        Next
        sqlin += ")"
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim naredba As New SQLiteCommand("UPDATE ServisRadniNalog SET Prioritet = " & m_Prioritet.ToString & " WHERE ID IN " & sqlin, veza)
                If naredba.ExecuteNonQuery > 0 Then
                    PromijeniPrioritet = True
                Else
                    PromijeniPrioritet = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                PromijeniPrioritet = False
            Finally
                veza.Close()
            End Try
        End Using
        ' After a successful update, the rows already loaded get the new priority, so bound views
        ' show it without a reload. IDs that are not loaded are simply skipped.
        If PromijeniPrioritet Then
            Dim rows As DataRow() = TablicaNalog.Select("ID IN" & sqlin)
            For i As Integer = 0 To rows.Length - 1
                rows(i).Item("Prioritet") = m_Prioritet
            Next
        End If
    End Function
    ''' <summary>
    ''' Works the same way as PromijeniPrioritet but for the Status column, including patching the
    ''' loaded rows on success.
    ''' </summary>
    Public Function PromijeniStatus(id_nalog() As Integer, m_Status As Integer) As Boolean
        Dim sqlin As String = "("
        Dim flag As Boolean 'Za vidjeti da li se začinje dodavanje u Query
        For i As Integer = 0 To id_nalog.Length - 1
            If flag = False Then
                sqlin += id_nalog(i).ToString
                flag = True
            Else
                sqlin += ", " & id_nalog(i).ToString
            End If
        Next
        sqlin += ")"
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim naredba As New SQLiteCommand("UPDATE ServisRadniNalog SET Status = " & m_Status.ToString & " WHERE ID IN " & sqlin, veza)
                If naredba.ExecuteNonQuery > 0 Then
                    PromijeniStatus = True
                Else
                    PromijeniStatus = False
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                PromijeniStatus = False
            Finally
                veza.Close()
            End Try
        End Using
        If PromijeniStatus Then
            Dim rows As DataRow() = TablicaNalog.Select("ID IN" & sqlin)
            For i As Integer = 0 To rows.Length - 1
                rows(i).Item("Status") = m_Status
            Next
        End If
    End Function
    ''' <summary>
    ''' sqlGrupe is inserted as written after IN, so it must already be a parenthesized list. GROUP
    ''' BY returns each matching order once. The order table is cleared first, so it ends up holding
    ''' only the orders that have an item in one of the groups. If nothing matches, it stays empty.
    ''' </summary>
    Public Function PopuniGrupe(sqlGrupe As String) As Byte
        Dim IDs() As Integer = Nothing, flag As Integer = 1
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                _TablicaNalog.Rows.Clear()
                veza.Open()
                Dim citac As SQLiteDataReader = New SQLiteCommand("SELECT T0.ID FROM ServisRadniNalog T0 LEFT OUTER JOIN  ServisRadniNalogArtikli T1 ON T0.ID =T1.IDRadniNalog INNER JOIN ServisPrimkeArtikli T2 ON T1.IDArtikal=T2. ID WHERE T2.IDGrupa IN " & sqlGrupe & " GROUP BY T0.ID", veza).ExecuteReader(CommandBehavior.CloseConnection)
                Do While citac.Read
                    ' The array grows by one slot per row, and flag is the new length. Example:
                    ' the third row resizes the array to 3 and stores its value at index 2.
                    Array.Resize(IDs, flag)
                    IDs.SetValue(CInt(citac(0)), flag - 1)
                    flag += 1
                Loop
                citac.Close()
                citac = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' The flag is cleared before Popuni runs, and Popuni then sets and clears it again
                ' on its own.
                _Popunjavam = False
            End Try
        End Using
        If IDs Is Nothing = False Then Popuni(IDs)
    End Function
    ''' <summary>
    ''' Finds orders by their IDPrimka. Unlike PopuniGrupe, it does not clear the table, so the
    ''' found orders are merged into the loaded rows by updating them or adding new ones.
    ''' </summary>
    Public Function PopuniPrimkeID(sqlGrupe As String) As Byte
        Dim IDs() As Integer = Nothing, flag As Integer = 1
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim citac As SQLiteDataReader = New SQLiteCommand("SELECT ID FROM ServisRadniNalog  WHERE IDPrimka IN " & sqlGrupe, veza).ExecuteReader(CommandBehavior.CloseConnection)
                Do While citac.Read
                    Array.Resize(IDs, flag)
                    IDs.SetValue(CInt(citac(0)), flag - 1)
                    flag += 1
                Loop
                citac.Close()
                citac = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using
        If IDs Is Nothing = False Then Popuni(IDs)
    End Function
    ''' <summary>
    ''' Removes one order row from memory only; the database is not touched. It returns True only
    ''' when exactly one loaded row has that ID, and otherwise falls through to the default False.
    ''' </summary>
    Public Function MrezaBrisiServisNalog(_id_nalog As Integer) As Boolean
        Try
            _Popunjavam = True
            If _TablicaNalog.Select("ID = " & _id_nalog.ToString).Length = 1 Then
                Dim rw As DataRow = _TablicaNalog.Select("ID = " & _id_nalog.ToString)(0)
                _TablicaNalog.Rows.Remove(rw)
                Return True
            End If
        Catch ex As Exception

        Finally
            _Popunjavam = False
        End Try
    End Function
    ''' <summary>
    ''' Wraps a single ID into a one-element array so that it takes the update-or-add path.
    ''' </summary>
    Public Function Popuni(_id_nalog As Integer) As Byte
        Dim arr(0) As Integer
        arr.SetValue(_id_nalog, 0)
        Popuni(arr)
    End Function
    ''' <summary>
    ''' This method has two modes. Without IDs, it clears the table and reloads every order in the
    ''' cached widest range, ordered by date. With IDs, it fetches only those orders, whatever their
    ''' date, and updates existing rows in place or adds new ones, so other loaded rows are kept.
    ''' </summary>
    Public Function Popuni(Optional _id_nalog() As Integer = Nothing) As Byte
        Dim red As DataRow = Nothing
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                ' The cached widest range is used instead of DatumOd and DatumDo, so the table
                ' holds a superset that Filtriraj then narrows.
                Dim datumOd As Date = New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim datumDo As Date = New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                Dim upito As String = Nothing
                If _id_nalog Is Nothing Then
                    _TablicaNalog.Rows.Clear()
                Else
                    upito = DajIndexiSqlIn(_id_nalog)
                End If
                veza.Open()
                Dim naredba As New SQLiteCommand(String.Empty, veza)
                ' The 24 selected columns line up one-to-one with the columns of _TablicaNalog.
                ' The CASE returns the first linked document in this order: invoice, retail
                ' invoice, then quote, each with its own prefix. A link ID of -1 counts as no
                ' link, and the result is '' when none applies.
                Dim sqlnaredba As String = "SELECT T1.ID, T1.Broj, T1.Datum, T1.ZadnjaIzmjena, T3.Naziv, T5.Ime, T6.Ime, T2.Broj ||'/' || strftime('%Y',T2.Datum), T4.Broj ||'/' || strftime('%Y',T4.Datum), CASE WHEN T8.IDFakture > -1 THEN 'RN.' || T9.Broj ||'/' || strftime('%Y',T9.Datum) WHEN  T8.IDFaktureMalo > -1 THEN 'MAL.RN.' || T10.Broj ||'/' || strftime('%Y',T10.Datum) WHEN  T8.IDPonuda > -1 THEN 'PON.' || T11.Broj ||'/' || strftime('%Y',T11.Datum) ELSE '' END,T2.IDPartner, T2.IDKontakt, T2.ID, T4.ID,  T8.IDPonuda,T8.IDFakture, T8.IDFaktureMalo, T1.IDOperater,T1.Storno,T1.Status,T1.Prioritet, T2.Datum, T4.Datum, T1.Komentar  From ServisRadniNalog T1 INNER Join ServisPrimke T2 ON T1.IDPrimka = T2.ID  Left OUTER JOIN Partneri T3 ON T2.IDPartner = T3.ID  Left OUTER JOIN ServisOtpremnice T4 on T2.ID = T4.IDPrimka AND T4.storno = 0  Left OUTER JOIN PartneriKontakti T5 ON  T2.IDKontakt = T5.ID  Left OUTER JOIN Operateri T6 ON T1.IDOperater = T6.ID   Left OUTER JOIN ServisRacuni T8 ON T2.ID = T8.IDPrimka  Left OUTER JOIN Fakture T9 ON T8.IDFakture = T9.ID AND T9.storno = 0   Left OUTER JOIN FaktureMalo T10 ON T8.IDFaktureMalo = T10.ID AND T10.storno = 0 LEFT OUTER JOIN Ponude T11 ON T8.IDPonuda=T11.ID AND T11.storno =0"
                If _id_nalog Is Nothing Then
                    ' The date bounds are passed as parameters, while the ID list is joined into
                    ' the text.
                    sqlnaredba += " WHERE T1.Datum >= @DatumOd AND T1.Datum <= @DatumDo ORDER BY T1.Datum"
                    naredba.Parameters.AddWithValue("@DatumOd", datumOd)
                    naredba.Parameters.AddWithValue("@DatumDo", datumDo)
                Else
                    sqlnaredba += " WHERE T1.ID IN " & upito
                End If

                naredba.CommandText = sqlnaredba
                Dim citac As SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                Dim flag As Boolean
                Do While citac.Read()
                    If _id_nalog Is Nothing Then
                        red = _TablicaNalog.NewRow
                    Else
                        ' Looking up the ID decides between updating and adding a row. flag
                        ' remembers that choice so the end of the loop either commits the edit or
                        ' adds the new row.
                        If _TablicaNalog.Select("ID = " & citac(0).ToString).Length = 1 Then
                            flag = True
                            red = _TablicaNalog.Select("ID = " & citac(0).ToString)(0)
                            red.BeginEdit()
                        Else
                            flag = False
                            red = _TablicaNalog.NewRow
                        End If
                    End If

                    ' Values are copied by position, so every column in the reader must have a
                    ' table column of a compatible type at the same index.
                    For ii As Integer = 0 To citac.FieldCount - 1
                        red(ii) = citac(ii)
                    Next
                    If _id_nalog Is Nothing Then
                        _TablicaNalog.Rows.Add(red)
                    Else
                        If flag Then
                            red.EndEdit()
                            flag = False
                        Else
                            _TablicaNalog.Rows.Add(red)
                        End If
                    End If
                Loop
                citac.Close()
                citac = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                _Popunjavam = False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' A single command returns two result sets. The first holds the item lines of the selected
    ''' order, and the second is a union of its services and goods, each tagged 'Usluga' or 'Roba'
    ''' for Vrsta. Both tables are cleared first, so they stay empty when no order has the selected
    ''' ID.
    ''' </summary>
    Private Function PopuniArtikle() As Byte
        Dim red As DataRow = Nothing
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                _TablicaArtikli.Rows.Clear()
                _TablicaUtrosak.Rows.Clear()
                veza.Open()
                Dim naredba As New SQLiteCommand("SELECT Rbr, Naziv, IDGrupa, OpisKvara, T1.Komentar, T1.Dodatno1, T1.Dodatno2, T1.Dodatno3, T1.Dodatno4, T1.Dodatno5, T1.Dodatno6, Kolicina FROM ServisRadniNalogArtikli T1 INNER JOIN  ServisPrimkeArtikli T2 ON T1.IDArtikal=T2.ID WHERE T1.IDRadniNalog =" & _SelektiraniNalogID.ToString & " ORDER BY Rbr;
SELECT Rbr, Sifra, Naziv, T1.Kolicina, T2.Cijena, 'Usluga'  FROM ServisRadniNalogUsluge T1 INNER JOIN Usluge T2 ON T1.IDUsluga = T2.ID WHERE IDNalog=" & _SelektiraniNalogID.ToString & " UNION SELECT Rbr, Sifra, Naziv, T1.Kolicina, T2.Cijena, 'Roba'  FROM ServisRadniNalogRoba T1 INNER JOIN Artikli T2 ON T1.IDArtikal = T2.ID WHERE IDNalog=" & _SelektiraniNalogID.ToString & " ORDER BY Rbr", veza)
                Dim citac As SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                Do While citac.Read()
                    red = _TablicaArtikli.NewRow
                    For ii As Integer = 0 To citac.FieldCount - 1
                        red(ii) = citac(ii)
                    Next
                    ' The query does not return this column, so it is filled after the copy from
                    ' the group ID through bServis.DajGrupaString.
                    red("GrupaString") = bServis.DajGrupaString(CInt(red("IDGrupa")))
                    _TablicaArtikli.Rows.Add(red)
                Loop
                ' Moves to the second SELECT, the consumption union, which fills TablicaUtrosak.
                citac.NextResult()
                Do While citac.Read()
                    red = _TablicaUtrosak.NewRow
                    For ii As Integer = 0 To citac.FieldCount - 1
                        red(ii) = citac(ii)
                    Next
                    _TablicaUtrosak.Rows.Add(red)
                Loop
                citac.Close()
                citac = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                _Popunjavam = False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Defines the three table schemas. Their column order is the contract that the copy loops
    ''' depend on: 24 order columns, 12 queried item columns plus GrupaString, and 6 consumption
    ''' columns.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaNalog = New DataTable("Primke")
        With _TablicaNalog.Columns
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("ZadnjaIzmjena", GetType(Date))
            .Add("PartnerString", GetType(String))
            .Add("KontaktString", GetType(String))
            .Add("OperaterString", GetType(String))
            .Add("PrimkaString", GetType(String))
            .Add("OtpremnicaString", GetType(String))
            .Add("RacunString", GetType(String))
            .Add("IDPartner", GetType(Integer))
            .Add("IDKontakt", GetType(Integer))
            .Add("IDPrimka", GetType(Integer))
            .Add("IDOtpremnica", GetType(Integer))
            .Add("IDPonuda", GetType(Integer))
            .Add("IDFaktura", GetType(Integer))
            .Add("IDFakturaMalo", GetType(Integer))
            .Add("IDOperater", GetType(Integer))
            .Add("Storno", GetType(Integer))
            .Add("Status", GetType(Integer))
            .Add("Prioritet", GetType(Integer))
            .Add("DatumPrimka", GetType(Date))
            .Add("DatumOtpremnica", GetType(Date))
            .Add("Komentar", GetType(String))
        End With
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("Rbr", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("OpisKvara", GetType(String))
            .Add("Komentar", GetType(String))
            ' Creates Dodatno1 to Dodatno6 in the same order in which the item query selects them.
            For i As Integer = 1 To 6
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            .Add("GrupaString", GetType(String))
        End With
        _TablicaUtrosak = New DataTable("Utrosak")
        With _TablicaUtrosak.Columns
            .Add("Rbr", GetType(Integer))
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Cijena", GetType(Decimal))
            .Add("Vrsta", GetType(String))
        End With
    End Function
    ''' <summary>
    ''' Public, so callers can raise PropertyChanged for a property whose backing field was changed
    ''' directly.
    ''' </summary>
    Public Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
