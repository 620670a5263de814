' Keeps an in-memory list of service receipts (ServisPrimke) and the articles of one selected
' receipt, loaded from the local SQLite database, and exposes them for data binding through
' INotifyPropertyChanged. Rows are loaded for the widest date range requested so far. Narrowing
' the dates or choosing a partner or operator only rebuilds a row-filter string and raises
' FilterPromijenjen, while widening the range reloads the whole table. Popuni with an ID list
' refreshes single receipts in place, and the load methods set the _Popunjavam flag so that
' setters do not start a nested reload. Cancellation and deletion write to the database directly,
' and deletion also logs and drops the in-memory rows.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports Tipovi.DataLib
Imports Jezici.Jezik

Public Class ServisPrimke
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' True while Popuni, PopuniGrupe, PopuniArtikle or MrezaBrisiServisPrimka runs. The date and
    ''' selection setters check it, so changing them during a load does not start another load.
    ''' </summary>
    Private _Popunjavam As Boolean
    ''' <summary>
    ''' For both IDs, -1 means no restriction: Filtriraj adds an IDOperater or IDPartner condition
    ''' only for values above -1.
    ''' </summary>
    Private _IDOperater As Integer = -1
    Private _IDPartner As Integer = -1
    Private _TablicaPrimke As DataTable
    Private _DatumOd As DateTime
    ''' <summary>
    ''' _StariDatumOd and _StariDatumDo hold the date range actually loaded into _TablicaPrimke and
    ''' only ever widen. _DatumOd and _DatumDo are the range currently applied through the filter.
    ''' </summary>
    Private _StariDatumOd As DateTime
    Private _DatumDo As DateTime
    Private _StariDatumDo As DateTime
    Private _TablicaArtikli As DataTable
    Private _SelektiranaPrimkaID As Integer = -1
    ''' <summary>
    ''' Row-filter expression over TablicaPrimke columns, rebuilt by Filtriraj. It stays empty until
    ''' a setter or Filtriraj runs.
    ''' </summary>
    Private _FilterString As String = String.Empty

    Sub New()

        ' Publishes this instance through the shared bServisPrimke reference before the first
        ' load.
        bServisPrimke = Me
        ' The default range runs from the first second of 1 January of the current year to the
        ' last second of today. Both bounds also become the loaded range, so the first Popuni
        ' reads the whole year so far.
        _DatumOd = New DateTime(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = _DatumOd
        _DatumDo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = _DatumDo
        _IDPartner = -1
        InicijalizirajTablice()
        Call Popuni()

    End Sub

#Region "Svojstva"


    ''' <summary>
    ''' Unlike the direct flag assignments in the load methods, setting the flag here also raises
    ''' PropertyChanged.
    ''' </summary>
    Public Property Popunjavam As Boolean
        Set(value As Boolean)
            _Popunjavam = value

            NotifyPropertyChanged("Popunjavam")
        End Set
        Get
            Return _Popunjavam
        End Get
    End Property
    ''' <summary>
    ''' Setting an operator or partner ID never reloads; it only narrows the already loaded rows
    ''' through a new filter. A value of -1 clears the restriction.
    ''' </summary>
    Public Property IDOperater As Integer
        Set(value As Integer)
            _IDOperater = value
            Filtriraj()
            NotifyPropertyChanged("IDOperater")
        End Set
        Get
            Return _IDOperater
        End Get

    End Property
    Public Property IDPartner As Integer
        Set(value As Integer)
            _IDPartner = value
            Filtriraj()
            NotifyPropertyChanged("IDPartner")
        End Set
        Get
            Return _IDPartner
        End Get
    End Property
    Public Property TablicaPrimke As DataTable
        Set(value As DataTable)
            _TablicaPrimke = value
            NotifyPropertyChanged("TablicaPrimke")
        End Set
        Get
            Return _TablicaPrimke
        End Get
    End Property


    ''' <summary>
    ''' Reloads only when the new start lies before the earliest date already loaded. With 1 January
    ''' loaded, setting 1 March just refilters. Setting 1 December of the previous year moves the
    ''' loaded start there and, unless a load is running, Popuni clears and rereads the table. The
    ''' filter is rebuilt in both cases.
    ''' </summary>
    Public Property DatumOd As DateTime

        Set(value As DateTime)
            _DatumOd = value
            If _StariDatumOd > _DatumOd Then
                _StariDatumOd = value
                If Not Popunjavam Then
                    Call Popuni()
                End If

            End If
            Filtriraj()
            NotifyPropertyChanged("DatumOd")
        End Set
        Get
            Return _DatumOd
        End Get
    End Property

    ''' <summary>
    ''' Mirrors DatumOd: only an end later than the loaded end triggers a full reload.
    ''' </summary>
    Public Property DatumDo As DateTime

        Set(value As DateTime)
            _DatumDo = value
            If _StariDatumDo < _DatumDo Then
                _StariDatumDo = value
                If Not Popunjavam Then
                    Call Popuni()
                End If
            End If
            Filtriraj()
            NotifyPropertyChanged("DatumDo")
        End Set
        Get
            Return _DatumDo
        End Get
    End Property
    Public Property TablicaArtikli As DataTable
        Set(value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
        Get
            Return _TablicaArtikli
        End Get
    End Property
    ''' <summary>
    ''' Selecting a receipt reloads TablicaArtikli with its articles unless a load is in progress.
    ''' No PropertyChanged is raised for this property.
    ''' </summary>
    Public Property SelektiranaPrimkaID As Integer
        Set(value As Integer)
            _SelektiranaPrimkaID = value
            If Not _Popunjavam Then PopuniArtikle()

        End Set
        Get
            Return _SelektiranaPrimkaID
        End Get

    End Property
    ''' <summary>
    ''' Assigning the string directly notifies bindings but does not raise FilterPromijenjen.
    ''' Filtriraj does the reverse.
    ''' </summary>
    Public Property FilterString As String
        Set(value As String)
            _FilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
        Get
            Return _FilterString
        End Get
    End Property


#End Region

#Region "Funkcije"


    ''' <summary>
    ''' Whole days are used: the start moves to 00:00:00 and the end to 23:59:59, so a DatumDo of
    ''' 14:30 still includes later receipts that day. Date literals come from Vratidatum. Partner
    ''' and operator conditions are appended only for IDs above -1, so partner 12 with operator -1
    ''' gives "... AND IDPartner = 12".
    ''' </summary>
    Public Sub Filtriraj()
        Dim dat_od As DateTime = New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
        Dim dat_do As DateTime = New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)
        _FilterString = "Datum >= " & Vratidatum(dat_od, False, True) & " AND Datum <= " & Vratidatum(dat_do, True, True)
        If _IDPartner > -1 Then
            _FilterString = _FilterString & " AND IDPartner = " & _IDPartner.ToString
        End If
        If _IDOperater > -1 Then
            _FilterString = _FilterString & " AND IDOperater = " & _IDOperater.ToString
        End If
        RaiseEvent FilterPromijenjen()
    End Sub

    ''' <summary>
    ''' Raised at the end of every Filtriraj call, with no arguments.
    ''' </summary>
    Public Event FilterPromijenjen()
    ''' <summary>
    ''' Marks a receipt as cancelled in the database only; the row in TablicaPrimke keeps its old
    ''' Storno value until it is reloaded. Returns True only when a row was updated. An unknown ID
    ''' reaches the end of the function and yields the default False, and an error is shown in a
    ''' message box and also yields False.
    ''' </summary>
    Public Function StornoPrimke(ByVal id_primka As Integer) As Boolean
        Using mbaza As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mbaza.Open()
                If New SQLiteCommand("UPDATE ServisPrimke SET Storno = 1 WHERE ID = " & id_primka.ToString, mbaza).ExecuteNonQuery > 0 Then
                    Return True
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                mbaza.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Deletes the given receipts and all their dependent rows in one multi-statement command. Rows
    ''' found through a subquery are deleted before the table that subquery reads. For example,
    ''' delivery-note articles go before the delivery notes, because deleting the parents first
    ''' would leave the subquery nothing to match. sql_in is pasted straight after IN, so it must be
    ''' a parenthesised list.
    ''' </summary>
    Public Function BrisiPrimku(ByVal id_primke() As Integer) As Boolean
        Dim sql_in As String = DajIndexiSqlIn(id_primke)

        Using mbaza As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                mbaza.Open()
                Dim strSQL As String = "
                                    DELETE FROM ServisOtpremniceArtikli WHERE IDOtpremnica IN (SELECT ID FROM ServisOtpremnice where IDPrimka IN " & sql_in & " );
                                    DELETE FROM ServisOtpremnice WHERE IDPrimka IN " & sql_in & ";
                                    DELETE FROM ServisRadniNalogUsluge WHERE IDNalog IN (SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & sql_in & ");
                                    DELETE FROM ServisRadniNalogRoba WHERE IDNalog IN (SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & sql_in & ");
                                    DELETE FROM ServisRadniNalogArtikli WHERE IDRadniNalog IN (SELECT ID FROM ServisRadniNalog WHERE IDPrimka IN " & sql_in & ");
                                    DELETE FROM ServisRadniNalog WHERE IDPrimka IN " & sql_in & ";
                                    DELETE FROM ServisPrimkePeriodIzvrseno WHERE IDPrimka IN " & sql_in & ";
                                    DELETE FROM ServisPrimkePeriod WHERE IDPrimka IN " & sql_in & ";
                                    DELETE FROM ServisPrimkeArtikliPrivitak WHERE IDArtikal IN (SELECT ID FROM ServisPrimkeArtikli WHERE IDPrimka IN " & sql_in & ");
                                    DELETE FROM ServisPrimkeArtikli WHERE IDPrimka IN " & sql_in & ";
                                    DELETE FROM ServisRacuni WHERE IDPrimka IN " & sql_in & ";
                                    DELETE FROM ServisPrimke WHERE ID IN " & sql_in

                ' Success means the command reported at least one affected row. The result is held
                ' in the function-name variable, which otherwise stays False.
                If New SQLiteCommand(strSQL, mbaza).ExecuteNonQuery > 0 Then
                    BrisiPrimku = True
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                mbaza.Close()
            End Try
        End Using
        ' In-memory cleanup runs only after a successful delete and only when bLog exists; without
        ' it the rows stay in TablicaPrimke. Each matching row is serialised to XML and logged as
        ' a receipt deletion with the text "Broj - PartnerString" before it is removed. Errors
        ' here are swallowed, and the database delete stands.
        If BrisiPrimku AndAlso Not bLog Is Nothing Then
            Try

                Dim red() As DataRow = _TablicaPrimke.Select("ID IN " & sql_in)
                For i = red.Length - 1 To 0 Step -1
                    Dim xmlString = bLog.SerijalizirajXML(red(i))
                    bLog.Upis(LogK.ZapisTipoviLog.BrisanjeServisnePrimke, red(i).Item("Broj").ToString & " - " & red(i).Item("PartnerString").ToString, xmlString, CInt(red(i).Item("ID")), -1)
                    TablicaPrimke.Rows.Remove(red(i))
                Next

            Catch ex As Exception

            End Try

        End If
    End Function

    ''' <summary>
    ''' Replaces the table contents with every receipt that has at least one article in the given
    ''' groups, regardless of the date range. sqlGrupe must be a parenthesised list. GROUP BY T1.ID
    ''' returns each receipt once even when several of its articles match. If nothing matches, lista
    ''' stays Nothing and the table is left empty. The Byte result is never assigned, so it is 0.
    ''' </summary>
    Public Function PopuniGrupe(ByVal sqlGrupe As String) As Byte
        Dim lista As Integer()

        Dim pom As Integer = 1

        Using mbaza As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                _TablicaPrimke.Rows.Clear()
                mbaza.Open()
                Dim komanda As SQLiteCommand = New SQLiteCommand("SELECT T1.ID FROM ServisPrimke T1 INNER JOIN ServisPrimkeArtikli T2 ON T1.ID=T2.IDPrimka WHERE IDGrupa IN " & sqlGrupe & " GROUP BY T1.ID", mbaza)
                Dim citac As SQLiteDataReader = komanda.ExecuteReader(CommandBehavior.CloseConnection)

                While citac.Read
                    ' The array grows by one slot per row read. pom is the 1-based count, so each
                    ' value goes to index pom - 1.
                    ReDim Preserve lista(pom - 1)
                    lista.SetValue(CInt(citac.Item(0)), pom - 1)
                    pom = pom + 1
                End While
                citac.Close()
                citac = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)


            Finally
                _Popunjavam = False
            End Try

        End Using
        If Not lista Is Nothing Then
            ' Popuni runs after the flag is reset and takes its ID-list path. Because the table
            ' was just cleared, every row is added as new.
            Popuni(lista)
        End If

    End Function

    ''' <summary>
    ''' Removes one receipt from TablicaPrimke only, without touching the database. Returns True
    ''' when exactly one row has that ID; otherwise Return Nothing gives False for a Boolean
    ''' function.
    ''' </summary>
    Public Function MrezaBrisiServisPrimka(ByVal _id_primka As Integer) As Boolean
        Try
            _Popunjavam = True
            If _TablicaPrimke.Select("ID = " & _id_primka.ToString).Length = 1 Then
                Dim red = _TablicaPrimke.Select("ID = " & _id_primka.ToString)(0)
                _TablicaPrimke.Rows.Remove(red)
                Return True
            End If
        Catch ex As Exception
        Finally
            _Popunjavam = False
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Refreshes a single receipt by wrapping its ID in a one-element array for the list overload.
    ''' </summary>
    Public Function Popuni(ByVal _id_nalog As Integer) As Byte
        Dim lista(0) As Integer
        lista.SetValue(_id_nalog, 0)
        Popuni(lista)
    End Function
    ''' <summary>
    ''' With no IDs, clears the table and reads every receipt in the loaded range from _StariDatumOd
    ''' to _StariDatumDo, as whole days, parameterised and ordered by date. With IDs, reads only
    ''' those receipts, updates rows already present in place and adds the rest, so the other rows
    ''' and their order are kept.
    ''' </summary>
    Public Function Popuni(Optional ByVal _id_nalog() As Integer = Nothing) As Byte
        Dim red As DataRow = Nothing
        Dim UpdateCheck As Boolean
        Using mbaza As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                Dim dat_od As DateTime = New DateTime(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim dat_do As DateTime = New DateTime(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                Dim sql_in As String

                If _id_nalog Is Nothing Then
                    _TablicaPrimke.Rows.Clear()
                Else

                    sql_in = DajIndexiSqlIn(_id_nalog)

                End If


                mbaza.Open()
                ' Values are copied by position, so the 22 selected fields must stay in the column
                ' order created in InicijalizirajTablice. For example, the seventh field, the
                ' work-order number with its year, lands in RadniNalogString. The CASE takes the
                ' first link above -1 in the order invoice, retail invoice, offer. With IDFakture
                ' -1 and IDFaktureMalo 5 it yields 'MAL.RN.' plus that invoice's number and year.
                Dim komanda As SQLiteCommand = New SQLiteCommand("SELECT T1.ID, T1.Broj, T1.Datum, Naziv, T5.Ime, T6.Ime, T3.Broj ||'/' || strftime('%Y',T3.Datum), T4.Broj ||'/' || strftime('%Y',T4.Datum), CASE WHEN T8.IDFakture > -1 THEN 'RN.' || T9.Broj ||'/' || strftime('%Y',T9.Datum) WHEN  T8.IDFaktureMalo > -1 THEN 'MAL.RN.' || T10.Broj ||'/' || strftime('%Y',T10.Datum) WHEN  T8.IDPonuda > -1 THEN 'PON.' || T11.Broj ||'/' || strftime('%Y',T11.Datum) ELSE '' END,T1.IDPartner, T1.IDKontakt, T3.ID, T4.ID, T8.IDPonuda, T8.IDFakture, T8.IDFaktureMalo, T1.IDOperater, T7.ID,T1.Storno, T3.Datum, T4.Datum, T1.Komentar FROM ServisPrimke T1 LEFT OUTER JOIN Partneri T2 ON T1.IDPartner = T2.ID LEFT OUTER JOIN ServisRadniNalog T3 ON T1.ID = T3.IDPrimka AND T3.storno = 0 LEFT OUTER JOIN ServisOtpremnice T4 on T1.ID = T4.IDPrimka AND T4.storno = 0 LEFT OUTER JOIN PartneriKontakti T5 ON  T1.IDKontakt = T5.ID LEFT OUTER JOIN Operateri T6 ON T1.IDOperater = T6.ID LEFT OUTER JOIN ServisPrimkePeriod T7 ON T1.ID = T7.IDPrimka LEFT OUTER JOIN ServisRacuni T8 ON T1.ID = T8.IDPrimka LEFT OUTER JOIN Fakture T9 ON T8.IDFakture = T9.ID  AND T9.storno = 0 LEFT OUTER JOIN FaktureMalo T10 ON T8.IDFaktureMalo = T10.ID AND T10.storno = 0  LEFT OUTER JOIN Ponude T11 ON T8.IDPonuda = T11.ID AND T11.storno = 0", mbaza)
                If _id_nalog Is Nothing Then
                    komanda.CommandText = komanda.CommandText & " WHERE T1.Datum >= @DatumOd AND T1.Datum <= @DatumDo ORDER BY T1.Datum"

                    komanda.Parameters.AddWithValue("@DatumOd", dat_od)
                    komanda.Parameters.AddWithValue("@DatumDo", dat_do)
                Else
                    komanda.CommandText = komanda.CommandText & " WHERE T1.ID IN " & sql_in
                End If


                Dim citac As SQLiteDataReader = komanda.ExecuteReader(CommandBehavior.CloseConnection)

                While citac.Read
                    If _id_nalog Is Nothing Then
                        red = _TablicaPrimke.NewRow
                    Else

                        ' On the ID path an existing row is edited between BeginEdit and EndEdit.
                        ' If the joins return the same ID twice, the later row's values replace
                        ' the earlier ones.
                        If _TablicaPrimke.Select("ID = " & citac.Item(0).ToString).Length = 1 Then
                            UpdateCheck = True
                            red = _TablicaPrimke.Select("ID = " & citac.Item(0).ToString)(0)
                            red.BeginEdit()
                        Else
                            UpdateCheck = False
                            red = _TablicaPrimke.NewRow
                        End If
                    End If
                    For i = 0 To citac.FieldCount - 1
                        red.Item(i) = citac.Item(i)
                    Next

                    If _id_nalog Is Nothing Then
                        _TablicaPrimke.Rows.Add(red)
                    Else
                        If UpdateCheck Then
                            red.EndEdit()
                            UpdateCheck = False
                        Else
                            _TablicaPrimke.Rows.Add(red)
                        End If
                    End If


                End While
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
    ''' Reloads TablicaArtikli for _SelektiranaPrimkaID, ordered by Rbr, clearing the table in place
    ''' so bound objects keep the same instance. The twelve selected fields map by position onto the
    ''' first twelve columns, which is why OpisKvara fills the column named OpisKvar. GrupaString is
    ''' then filled from IDGrupa through bServis.DajGrupaString.
    ''' </summary>
    Private Function PopuniArtikle() As Byte
        Dim red As DataRow = Nothing
        Using baza As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                _TablicaArtikli.Rows.Clear()
                baza.Open()
                Dim komanda As SQLiteCommand = New SQLiteCommand("SELECT Rbr, Naziv, IDGrupa, OpisKvara, Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina FROM ServisPrimkeArtikli WHERE IDPrimka =" & _SelektiranaPrimkaID.ToString & " ORDER BY Rbr", baza)
                Dim citac As SQLiteDataReader = komanda.ExecuteReader(CommandBehavior.CloseConnection)
                While citac.Read
                    red = _TablicaArtikli.NewRow
                    For i = 0 To citac.FieldCount - 1
                        red.Item(i) = citac.Item(i)
                    Next
                    red.Item("GrupaString") = bServis.DajGrupaString(CInt(red.Item("IDGrupa")))
                    _TablicaArtikli.Rows.Add(red)
                End While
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
    ''' Defines both table schemas once. The positional copies in Popuni and PopuniArtikle rely on
    ''' this column order, and GrupaString comes last because it is computed rather than read.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaPrimke = New DataTable("Primke")
        With _TablicaPrimke.Columns
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("PartnerString", GetType(String))
            .Add("KontaktString", GetType(String))
            .Add("OperaterString", GetType(String))
            .Add("RadniNalogString", GetType(String))
            .Add("OtpremnicaString", GetType(String))
            .Add("RacunString", GetType(String))
            .Add("IDPartner", GetType(Integer))
            .Add("IDKontakt", GetType(Integer))
            .Add("IDNalog", GetType(Integer))
            .Add("IDOtpremnica", GetType(Integer))
            .Add("IDPonuda", GetType(Integer))
            .Add("IDFaktura", GetType(Integer))
            .Add("IDFakturaMalo", GetType(Integer))
            .Add("IDOperater", GetType(Integer))
            .Add("IDPeriodicna", GetType(Integer))
            .Add("Storno", GetType(Integer))
            .Add("DatumNalog", GetType(DateTime))
            .Add("DatumOtpremnica", GetType(DateTime))
            .Add("Komentar", GetType(String))

        End With
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns

            .Add("Rbr", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("OpisKvar", GetType(String))
            .Add("Komentar", GetType(String))
            For i = 1 To 6
                .Add("Dodatno" & i.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            .Add("GrupaString", GetType(String))
        End With
    End Function
#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given name; callers pass the property name as a literal
    ''' string.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
