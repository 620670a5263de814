' Keeps an in-memory table of service delivery notes read from the local SQLite database, plus the
' article lines of the selected note, and builds a row-filter string from the date range, partner
' and operator for views bound to that table. The loaded date window only ever grows: the date
' setters call Popuni when a new date falls outside the widest range loaded so far, and otherwise
' only rebuild the filter and raise FilterPromijenjen. The lookups by groups, invoices, offers and
' receipts each turn their input into delivery note IDs and pass them to Popuni(ids), which merges
' those rows into the table. The _Popunjavam flag is raised during every load so that setters
' fired meanwhile skip reloading. The constructor must create the tables before the first Popuni,
' and it registers the instance in bServisOtpremnice.
Imports System.ComponentModel
Imports System.Data.SQLite

Public Class ServisOtpremnice
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Set directly by the load methods rather than through the property, so those changes raise no
    ''' PropertyChanged; the date and selection setters read it to avoid starting a nested load.
    ''' </summary>
    Private _Popunjavam As Boolean
    Public Property Popunjavam() As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(ByVal value As Boolean)
            _Popunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property
    ''' <summary>
    ''' -1 means no partner restriction; Filtriraj adds the IDPartner clause only for values above
    ''' -1.
    ''' </summary>
    Private _IDPartner As Integer = -1
    Public Property IDPartner() As Integer
        Get
            Return _IDPartner
        End Get
        Set(ByVal value As Integer)
            _IDPartner = value
            ' Filtriraj raises FilterPromijenjen before PropertyChanged for IDPartner is sent, so
            ' filter listeners run first.
            Filtriraj()
            NotifyPropertyChanged("IDPartner")
        End Set
    End Property
    ''' <summary>
    ''' Same convention as IDPartner: -1 leaves the operator out of the filter.
    ''' </summary>
    Private _IDOperater As Integer = -1
    Public Property IDOperater() As Integer
        Get
            Return _IDOperater
        End Get
        Set(ByVal value As Integer)
            _IDOperater = value
            Filtriraj()
            NotifyPropertyChanged("IDOperater")
        End Set
    End Property
    ''' <summary>
    ''' Its columns are created in InicijalizirajTablice, and Popuni fills them by position, so
    ''' their order must match the SELECT column order.
    ''' </summary>
    Private _TablicaOtpremnice As DataTable
    Public Property TablicaOtpremnice() As DataTable
        Get
            Return _TablicaOtpremnice
        End Get
        Set(ByVal value As DataTable)
            _TablicaOtpremnice = value
            NotifyPropertyChanged("TablicaOtpremnice")
        End Set
    End Property

    Private _DatumOd As Date
    ''' <summary>
    ''' Earliest start date loaded so far; it only moves earlier. If data is loaded from the start
    ''' of the year, moving DatumOd later just narrows the filter, while moving it before the start
    ''' of the year lowers this value and reloads the whole widened range.
    ''' </summary>
    Private _StariDatumOd As Date
    Public Property DatumOd() As Date
        Get
            Return _DatumOd
        End Get
        Set(ByVal value As Date)
            _DatumOd = value
            ' Only a date earlier than anything already loaded needs a database read; later dates
            ' are already in the table.
            If _StariDatumOd > _DatumOd Then
                _StariDatumOd = _DatumOd
                ' During a load the stored boundary is still widened, but the rows for it arrive
                ' only at the next Popuni call.
                If _Popunjavam = False Then
                    Popuni()
                End If
            End If
            Filtriraj()
            NotifyPropertyChanged("DatumOd")
        End Set
    End Property
    Private _DatumDo As Date
    ''' <summary>
    ''' Latest end date loaded so far; mirrors _StariDatumOd and only moves later.
    ''' </summary>
    Private _StariDatumDo As Date
    Public Property DatumDo() As Date
        Get
            Return _DatumDo
        End Get
        Set(ByVal value As Date)
            _DatumDo = value
            If _StariDatumDo < _DatumDo Then
                _StariDatumDo = _DatumDo
                If _Popunjavam = False Then
                    Popuni()
                End If
            End If
            Filtriraj()
            NotifyPropertyChanged("DatumDo")
        End Set
    End Property

    Private _TablicaArtikli As DataTable
    Public Property TablicaArtikli() As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(ByVal value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property
    ''' <summary>
    ''' -1 means nothing is selected; no PropertyChanged is raised for this property.
    ''' </summary>
    Private _SelektiranaOtpremnicaID As Integer = -1
    Public Property SelektiranaOtpremnicaID() As Integer
        Get
            Return _SelektiranaOtpremnicaID
        End Get
        Set(ByVal value As Integer)
            _SelektiranaOtpremnicaID = value
            ' Setting the selection reloads TablicaArtikli unless a load is in progress.
            If _Popunjavam = False Then
                PopuniArtikle()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets the Storno flag in the database only; the in-memory row keeps its old value until it is
    ''' read again, for example through Popuni with this ID. Returns True only when a row was
    ''' updated, and False when none was or an error was shown.
    ''' </summary>
    Public Function StornoOtpremnice(id_otpremnica As Integer) As Boolean
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim cmd As SQLiteCommand
                Dim sqlstring As String = "UPDATE ServisOtpremnice SET Storno = 1 WHERE ID = " & id_otpremnica.ToString
                cmd = New SQLiteCommand(sqlstring, veza)
                If cmd.ExecuteNonQuery > 0 Then
                    Return True
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                veza.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Deletes the article lines first and then the delivery note headers in one batch command,
    ''' both limited by the same ID list. On success the matching local rows are logged and removed
    ''' from TablicaOtpremnice.
    ''' </summary>
    Public Function BrisiOtpremnicu(id_otpremnica() As Integer) As Boolean
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim cmd As SQLiteCommand
                ' The same IN text is reused for both SQL statements and later for the DataTable
                ' Select expression.
                Dim indexi As String = DajIndexiSqlIn(id_otpremnica)

                Dim sqlstring As String = "DELETE FROM ServisOtpremniceArtikli WHERE IDOtpremnica IN " & indexi & ";
                DELETE FROM ServisOtpremnice WHERE ID IN " & indexi
                cmd = New SQLiteCommand(sqlstring, veza)
                ' The result is set here rather than returned, so execution continues past the
                ' Using block to the logging step.
                If cmd.ExecuteNonQuery > 0 Then
                    BrisiOtpremnicu = True
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                veza.Close()
            End Try
        End Using
        ' The local rows are logged and removed only when a log object is present; without one
        ' they stay in the table even though the database rows are gone.
        If BrisiOtpremnicu AndAlso bLog Is Nothing = False Then

            Try
                ' Select returns a separate array, so removing rows from the table inside the loop
                ' does not shift the rows still to be visited.
                Dim x() As DataRow = _TablicaOtpremnice.Select("ID IN " & DajIndexiSqlIn(id_otpremnica))
                For z = x.Length - 1 To 0 Step -1
                    ' Each row is serialised before it is removed, while its values can still be
                    ' read.
                    Dim zapis As String = bLog.SerijalizirajXML(x(z))

                    ' The log entry text is the note number and partner name joined by " - ", and
                    ' the row ID is passed along with it.
                    bLog.Upis(LogK.ZapisTipoviLog.BrisanjeServisneOtpremnice, x(z).Item("Broj").ToString & " - " & x(z).Item("PartnerString").ToString, zapis, CInt(x(z).Item("ID")), -1)
                    _TablicaOtpremnice.Rows.Remove(x(z))
                Next
            Catch ex As Exception

            End Try

        End If
    End Function
    ''' <summary>
    ''' Filtriraj writes the private field directly, so a filter rebuild raises FilterPromijenjen
    ''' but no PropertyChanged for FilterString.
    ''' </summary>
    Private _FilterString As String = String.Empty
    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal value As String)
            _FilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
    End Property
    Public Delegate Sub FilterPromijenjenEventHandler()
    Public Event FilterPromijenjen As FilterPromijenjenEventHandler
    ''' <summary>
    ''' Builds the filter from whole days. The start date is cut to 00:00:00 and the end date is
    ''' pushed to 23:59:59, so an end date of 10:30 still includes everything recorded later that
    ''' day.
    ''' </summary>
    Public Sub Filtriraj()

        Dim _pDatumOd As New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
        Dim _pDatumDo As New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)
        _FilterString = "Datum >= " & Vratidatum(_pDatumOd, False, True) & " AND Datum <= " & Vratidatum(_pDatumDo, True, True)
        ' Partner and operator clauses are appended with AND only when a value is set.
        If _IDPartner > -1 Then _FilterString = _FilterString & " AND IDPartner = " & _IDPartner.ToString
        If _IDOperater > -1 Then _FilterString = _FilterString & " AND IDOperater = " & _IDOperater.ToString
        RaiseEvent FilterPromijenjen()

    End Sub
    ''' <summary>
    ''' The default window runs from the start of the current year to the end of today. FilterString
    ''' stays empty until a setter or a direct call runs Filtriraj.
    ''' </summary>
    Public Sub New()
        bServisOtpremnice = Me
        _DatumOd = New DateTime(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = _DatumOd
        _DatumDo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = _DatumDo
        _IDPartner = -1
        ' Must run before Popuni, which writes into the tables created here.
        InicijalizirajTablice()
        Popuni()
    End Sub

    ''' <summary>
    ''' Finds delivery notes with at least one article whose group is in sqlGrupe, an IN list text
    ''' placed straight into the SQL. It then clears the table and loads only those notes, so when
    ''' nothing matches the table is left empty.
    ''' </summary>
    Public Function PopuniGrupe(sqlGrupe As String) As Byte
        Dim IDPrimke() As Integer = Nothing
        Dim brojac As Integer = 1
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                ' Cleared before querying, so Popuni(ids) afterwards adds the matches to an empty
                ' table instead of merging them into the date-range rows.
                _TablicaOtpremnice.Rows.Clear()
                veza.Open()
                Dim cmd As SQLiteCommand
                ' The article link goes through ServisPrimkeArtikli; GROUP BY returns each note ID
                ' once even when several of its articles match.
                cmd = New SQLiteCommand("SELECT T0.ID FROM ServisOtpremnice T0 LEFT OUTER JOIN  ServisOtpremniceArtikli T1 ON T0.ID =T1.IDOtpremnica INNER JOIN ServisPrimkeArtikli T2 ON T1.IDArtikal=T2. ID WHERE T2.IDGrupa IN " & sqlGrupe & " GROUP BY T0.ID", veza)
                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                While reader.Read
                ' The array grows by one slot per row, so brojac - 1 is the index of the new slot
                ' and brojac ends one above the count.
                Array.Resize(IDPrimke, brojac)
                IDPrimke.SetValue(CInt(reader(0)), brojac - 1)
                    brojac += 1
                End While
                reader.Close()
                reader = Nothing

            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Cleared before Popuni runs, and Popuni then raises it again for its own load.
                _Popunjavam = False
            End Try
        End Using
        ' The array is still Nothing when no row was read, and in that case no load is started.
        If IDPrimke Is Nothing = False Then
            Popuni(IDPrimke)
        End If
    End Function
    ''' <summary>
    ''' Turns invoice IDs into receipt IDs through ServisRacuni and then loads the delivery notes of
    ''' those receipts. The table is not cleared first, so the found notes are merged with the rows
    ''' already there.
    ''' </summary>
    Public Function PopuniFaktureID(sqlGrupe As String, sustav As Integer) As Byte
        Dim IDPrimke() As Integer = Nothing
        Dim brojac As Integer = 1
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim cmd As SQLiteCommand
                cmd = New SQLiteCommand("SELECT IDPrimka FROM ServisRacuni WHERE IDFakture IN " & sqlGrupe & " GROUP BY IDPrimka", veza)
                ' When sustav is 1, the retail invoice column is used instead of the standard
                ' invoice column.
                If sustav = 1 Then
                    ' The text replace swaps the column name in the WHERE clause; it is the only
                    ' place that name appears in this query.
                    cmd.CommandText = cmd.CommandText.Replace("IDFakture", "IDFaktureMalo")
                End If
                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                While reader.Read
                    Array.Resize(IDPrimke, brojac)
                    IDPrimke.SetValue(CInt(reader(0)), brojac - 1)
                    brojac += 1
                End While
                reader.Close()
                reader = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using
        If IDPrimke Is Nothing = False Then
            PopuniPrimkeID(DajIndexiSqlIn(IDPrimke))
        End If
    End Function
    ''' <summary>
    ''' Same path as PopuniFaktureID, but it starts from offer IDs.
    ''' </summary>
    Public Function PopuniPonudeID(sqlGrupe As String) As Byte
        Dim IDPrimke() As Integer = Nothing
        Dim brojac As Integer = 1
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim cmd As SQLiteCommand
                cmd = New SQLiteCommand("SELECT IDPrimka FROM ServisRacuni  WHERE IDPonuda IN " & sqlGrupe & " GROUP BY IDPrimka", veza)

                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                While reader.Read
                    Array.Resize(IDPrimke, brojac)
                    IDPrimke.SetValue(CInt(reader(0)), brojac - 1)
                    brojac += 1
                End While
                reader.Close()
                reader = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using
        If IDPrimke Is Nothing = False Then
            PopuniPrimkeID(DajIndexiSqlIn(IDPrimke))
        End If
    End Function

    ''' <summary>
    ''' Maps receipt IDs in sqlGrupe to delivery note IDs and passes them to Popuni(ids), which
    ''' merges the rows whatever their date.
    ''' </summary>
    Public Function PopuniPrimkeID(sqlGrupe As String) As Byte
        Dim IDOtpremnice() As Integer = Nothing
        Dim brojac As Integer = 1
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                veza.Open()
                Dim cmd As SQLiteCommand
                cmd = New SQLiteCommand("SELECT ID FROM ServisOtpremnice  WHERE IDPrimka IN " & sqlGrupe, veza)

                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                While reader.Read
                    Array.Resize(IDOtpremnice, brojac)
                    IDOtpremnice.SetValue(CInt(reader(0)), brojac - 1)
                    brojac += 1
                End While
                reader.Close()
                reader = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Using
        If IDOtpremnice Is Nothing = False Then
            Popuni(IDOtpremnice)
        End If
    End Function
    ''' <summary>
    ''' Wraps a single ID in a one-element array, so one note can be refreshed or added through the
    ''' ID-list path of Popuni.
    ''' </summary>
    Public Function Popuni(_id_nalog As Integer) As Byte
        Dim id_nalog() As Integer = Nothing
        Array.Resize(id_nalog, 1)
        id_nalog.SetValue(_id_nalog, 0)
        Popuni(id_nalog)
    End Function
    ''' <summary>
    ''' Removes the row only from the local table and does not touch the database. Returns True only
    ''' when exactly one row has the given ID; otherwise the function ends without setting a result,
    ''' which is False.
    ''' </summary>
    Public Function MrezaBrisiServisOtpremnica(_id_nalog As Integer) As Boolean
        Try

            _Popunjavam = True
            If _TablicaOtpremnice.Select("ID = " & _id_nalog.ToString).Length = 1 Then
                Dim red As DataRow = _TablicaOtpremnice.Select("ID = " & _id_nalog.ToString)(0)
                _TablicaOtpremnice.Rows.Remove(red)
                Return True
            End If

        Catch ex As Exception

        Finally
            _Popunjavam = False
        End Try
    End Function
    ''' <summary>
    ''' Works in two modes. With no IDs it clears the table and reloads every note in the widest
    ''' loaded date range, ordered by date. With IDs it reads just those notes, whatever their date,
    ''' updates rows already present in place and adds the rest; local rows not in the result are
    ''' left alone.
    ''' </summary>
    Public Function Popuni(Optional _id_nalog() As Integer = Nothing) As Byte
        Dim nalozi_jednog As Boolean
        Dim red_jednog As DataRow = Nothing

        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                ' Uses the widest range ever requested, not the current DatumOd/DatumDo, so the
                ' table holds a superset of what is shown and Filtriraj narrows the view.
                Dim _pDatumOd As New Date(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim _pDatumDo As New Date(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                Dim _indexi As String
                If _id_nalog Is Nothing Then
                    _TablicaOtpremnice.Rows.Clear()
                Else
                    _indexi = DajIndexiSqlIn(_id_nalog)
                End If
                veza.Open()
                Dim cmd As SQLiteCommand
                ' The SELECT yields 22 columns in the same order as the TablicaOtpremnice columns.
                ' The CASE takes the first linked document found, in this order: invoice, retail
                ' invoice, offer. An ID of -1 counts as no link, and a note with no linked
                ' document gets an empty string.
                cmd = New SQLiteCommand("SELECT T1.ID, 
                                                            T1.Broj, 
                                                            T1.Datum, 
                                                            Naziv, 
                                                            T5.Ime, 
                                                            T6.Ime, 
                                                            T3.Broj ||'/' || strftime('%Y',T3.Datum), 
                                                            T4.Broj ||'/' || strftime('%Y',T4.Datum), 
                                                            CASE 
                                                                WHEN T8.IDFakture > -1 THEN 'RN.' || T9.Broj ||'/' || strftime('%Y',T9.Datum) 
                                                                WHEN  T8.IDFaktureMalo > -1 THEN 'MAL.RN.' || T10.Broj ||'/' || strftime('%Y',T10.Datum) 
                                                                WHEN  T8.IDPonuda > -1 THEN 'PON.' || T11.Broj ||'/' || strftime('%Y',T11.Datum) 
                                                                ELSE '' 
                                                            END,
                                                            T1.IDPartner, 
                                                            T1.IDKontakt, 
                                                            T3.ID, 
                                                            T4.ID, 
                                                            T8.IDPonuda, 
                                                            T8.IDFakture, 
                                                            T8.IDFaktureMalo, 
                                                            T1.IDOperater, 
                                                            T1.Storno, 
                                                            T1.Isporuceno, 
                                                            T3.Datum, 
                                                            T4.Datum, 
                                                            T1.Komentar 
                                                    FROM ServisOtpremnice T1 
                                                        LEFT OUTER JOIN Partneri T2 ON T1.IDPartner = T2.ID 
                                                        LEFT OUTER JOIN ServisRadniNalog T4 ON T1.IDPrimka = T4.IDPrimka AND T4.storno = 0 
                                                        LEFT OUTER JOIN ServisPrimke T3 on T1.IDPrimka = T3.ID 
                                                        LEFT OUTER JOIN PartneriKontakti T5 ON  T1.IDKontakt = T5.ID 
                                                        LEFT OUTER JOIN Operateri T6 ON T1.IDOperater = T6.ID 
                                                        LEFT OUTER JOIN ServisRacuni T8 ON T1.IDPrimka = T8.IDPrimka 
                                                        LEFT OUTER JOIN Fakture T9 ON T8.IDFakture = T9.ID 
                                                        LEFT OUTER JOIN FaktureMalo T10 ON T8.IDFaktureMalo = T10.ID 
                                                        LEFT OUTER JOIN Ponude T11 ON T8.IDPonuda = T11.ID and T11.storno =0", veza)
                If _id_nalog Is Nothing Then
                    ' Date bounds are passed as parameters here, while the ID list below is joined
                    ' into the SQL text.
                    cmd.CommandText += " WHERE T1.Datum >= @DatumOd AND T1.Datum <= @DatumDo ORDER BY T1.Datum"
                    cmd.Parameters.AddWithValue("@DatumOd", _pDatumOd)
                    cmd.Parameters.AddWithValue("@DatumDo", _pDatumDo)
                Else
                    cmd.CommandText += " WHERE T1.ID IN " & _indexi
                End If
                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While reader.Read
                    If _id_nalog Is Nothing Then
                        red_jednog = _TablicaOtpremnice.NewRow
                    Else
                        ' A row with this ID that already exists is edited in place, so bound
                        ' views keep the same row object.
                        If _TablicaOtpremnice.Select("ID = " & reader(0).ToString).Length = 1 Then
                            nalozi_jednog = True
                            red_jednog = _TablicaOtpremnice.Select("ID = " & reader(0).ToString)(0)
                            red_jednog.BeginEdit()
                        Else
                            nalozi_jednog = False
                            red_jednog = _TablicaOtpremnice.NewRow
                        End If
                    End If
                    ' Copies by column index, so any change to the SELECT or to the table layout
                    ' must keep both in the same order; missing LEFT JOIN matches arrive as
                    ' DBNull.
                    For i As Integer = 0 To reader.FieldCount - 1
                        red_jednog(i) = reader(i)
                    Next
                    If _id_nalog Is Nothing Then
                        _TablicaOtpremnice.Rows.Add(red_jednog)
                    Else
                        If nalozi_jednog Then
                            ' EndEdit commits the changes that BeginEdit started on the existing
                            ' row.
                            red_jednog.EndEdit()
                            nalozi_jednog = False
                        Else
                            _TablicaOtpremnice.Rows.Add(red_jednog)
                        End If
                    End If
                End While
                reader.Close()
                reader = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                _Popunjavam = False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Reloads the article lines of the receipt that the selected delivery note points to, ordered
    ''' by Rbr. With no selection (-1) or an unknown ID the subquery gives NULL, the comparison
    ''' matches nothing, and the table stays empty.
    ''' </summary>
    Private Function PopuniArtikle() As Byte
        Dim red_jednog As DataRow = Nothing
        Using veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                _TablicaArtikli.Rows.Clear()
                veza.Open()
                Dim cmd As SQLiteCommand
                cmd = New SQLiteCommand("SELECT Rbr, Naziv, IDGrupa, OpisKvara, Komentar, Dodatno1, Dodatno2, Dodatno3, Dodatno4, Dodatno5, Dodatno6, Kolicina FROM ServisPrimkeArtikli WHERE IDPrimka =(SELECT IDPrimka FROM ServisOtpremnice WHERE ID =" & _SelektiranaOtpremnicaID.ToString & ") ORDER BY Rbr", veza)

                Dim reader As SQLiteDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While reader.Read
                    red_jednog = _TablicaArtikli.NewRow
                    ' The reader's 12 columns fill the first 12 table columns by position, so the
                    ' differing name of the fault-description column does not matter; GrupaString
                    ' is filled separately below.
                    For i As Integer = 0 To reader.FieldCount - 1
                        red_jednog(i) = reader(i)
                    Next
                    ' The group text is looked up through bServis for each row, using the IDGrupa
                    ' value that was just copied.
                    red_jednog("GrupaString") = bServis.DajGrupaString(red_jednog("IDGrupa"))
                    _TablicaArtikli.Rows.Add(red_jednog)
                End While
                reader.Close()
                reader = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                _Popunjavam = False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Creates both table layouts. Column order matters because Popuni and PopuniArtikle assign
    ''' values by index, not by name.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaOtpremnice = New DataTable("Primke")
        With _TablicaOtpremnice.Columns
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("PartnerString", GetType(String))
            .Add("KontaktString", GetType(String))
            .Add("OperaterString", GetType(String))
            .Add("PrimkaString", GetType(String))
            .Add("RadniNalogString", GetType(String))
            .Add("RacunString", GetType(String))
            .Add("IDPartner", GetType(Integer))
            .Add("IDKontakt", GetType(Integer))
            .Add("IDPrimka", GetType(Integer))
            .Add("IDNalog", GetType(Integer))
            .Add("IDPonuda", GetType(Integer))
            .Add("IDFaktura", GetType(Integer))
            .Add("IDFakturaMalo", GetType(Integer))
            .Add("IDOperater", GetType(Integer))
            .Add("Storno", GetType(Integer))
            .Add("Isporuceno", GetType(Integer))
            .Add("DatumPrimka", GetType(DateTime))
            .Add("DatumNalog", GetType(DateTime))
            .Add("Komentar", GetType(String))
        End With

        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("Rbr", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("IDGrupa", GetType(Integer))
            .Add("OpisKvar", GetType(String))
            .Add("Komentar", GetType(String))
            ' Adds Dodatno1 to Dodatno6 in a loop, filling positions 5 to 10 to match the article
            ' SELECT.
            For x As Integer = 1 To 6
                .Add("Dodatno" & x.ToString, GetType(String))
            Next
            .Add("Kolicina", GetType(Decimal))
            .Add("GrupaString", GetType(String))
        End With
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Called by the property setters after any reload or filter rebuild they start, so bound
    ''' controls read the updated values.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
