' Keeps an in-memory list of work orders from SQLite for display, and changes an order's status,
' cancels it or deletes it. Each change also moves stock: raw material quantities in Artikli and
' finished product quantities in GotoviProizvodiSkladiste go one way or the other, based on the
' order's RobaSkinuta flag. Popuni loads the widest date window requested so far into
' TablicaNalog. Filtriraj then builds a row filter string that narrows the view to the current
' DatumOd–DatumDo range and operator, and raises FilterPromijenjen. The Popunjavam flag is set
' while a table is being refilled, so that selection changes arriving during a fill do not start
' PopuniArtikle, which loads the products of the selected order into TablicaArtikli.
Imports System.ComponentModel
Imports System.Data.SQLite
Public Class RadniNalog
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The constructor sets the backing fields directly instead of going through the properties, so
    ''' Filtriraj does not run here and FilterString stays empty until a filter property is first
    ''' set.
    ''' </summary>
    Public Sub New()
        ' Publishes this instance through the shared bRadniNalog reference. Constructing another
        ' RadniNalog replaces it.
        bRadniNalog = Me

        ' The default window runs from January 1 of the current year, 00:00:01, to the end of
        ' today. The "Stari" copies record the widest window loaded so far, and Popuni reads those
        ' copies rather than the visible range.
        _DatumOd = New DateTime(Now.Year, 1, 1, 0, 0, 1)
        _StariDatumOd = _DatumOd

        _DatumDo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        _StariDatumDo = _DatumDo
        ' The tables must exist before Popuni runs, because Popuni clears and fills _TablicaNalog
        ' and looks up status names in _TablicaNalogStatus.
        InicijalizirajTablice()
        Popuni()
    End Sub
    Private _Popunjavam As Boolean
    ''' <summary>
    ''' Popuni, PopuniArtikle and MrezaBrisiRadniNalog set the backing field directly, so
    ''' PropertyChanged fires only when this setter itself is used.
    ''' </summary>
    Public Property Popunjavam() As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(ByVal value As Boolean)
            _Popunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property

    'Filtri
    Private _IDOperater As Integer = -1
    ''' <summary>
    ''' A value of -1 means no operator filter. Any value from 0 upward adds an IDOperater condition
    ''' to the filter string.
    ''' </summary>
    Public Property IDOperater() As Integer
        Get
            Return _IDOperater
        End Get
        Set(ByVal value As Integer)
            _IDOperater = value
            ' Only the filter string is rebuilt. The data is not reloaded, because operator
            ' filtering works on rows that are already loaded.
            Filtriraj()
            NotifyPropertyChanged("IDOperater")
        End Set
    End Property
    '/Filtri

    Private _TablicaNalog As DataTable
    ''' <summary>
    ''' Has one row per loaded order. The first 16 columns are filled by position from the Popuni
    ''' query, and NalogStatusString is computed afterward.
    ''' </summary>
    Public Property TablicaNalog() As DataTable
        Get
            Return _TablicaNalog
        End Get
        Set(ByVal value As DataTable)
            _TablicaNalog = value
            NotifyPropertyChanged("TablicaNalog")
        End Set
    End Property

    Private _TablicaNalogStatus As DataTable
    ''' <summary>
    ''' Lookup of status codes to display names, seeded once in InicijalizirajTablice with -1, 0 and
    ''' 1.
    ''' </summary>
    Public Property TablicaNalogStatus As DataTable
        Get
            Return _TablicaNalogStatus
        End Get
        Set(ByVal value As DataTable)
            _TablicaNalogStatus = value
            NotifyPropertyChanged("TablicaNalogStatus")
        End Set
    End Property

    Private _DatumOd As DateTime
    ''' <summary>
    ''' Moving the start earlier than anything loaded so far triggers a full reload. Moving it later
    ''' only re-filters rows already in memory.
    ''' </summary>
    Public Property DatumOd() As DateTime
        Get
            Return _DatumOd
        End Get
        Set(ByVal value As DateTime)
            _DatumOd = value
            ' For example, if _StariDatumOd is January 1 and the new value is March 1, nothing is
            ' reloaded. A value in December of the previous year widens _StariDatumOd and calls
            ' Popuni, unless a fill is already running.
            If _StariDatumOd > _DatumOd Then
                _StariDatumOd = _DatumOd
                If Not Popunjavam Then Popuni()
            End If
            ' Filtering runs whether or not a reload happened, so the view always matches the new
            ' start date.
            Filtriraj()
            NotifyPropertyChanged("DatumOd")
        End Set
    End Property

    ''' <summary>
    ''' Holds the earliest start date ever loaded. It only moves earlier, never later.
    ''' </summary>
    Private _StariDatumOd As DateTime
    Private _DatumDo As DateTime
    ''' <summary>
    ''' This mirrors DatumOd. A later end date than anything loaded so far widens _StariDatumDo and
    ''' reloads, while an earlier one only re-filters.
    ''' </summary>
    Public Property DatumDo() As DateTime
        Get
            Return _DatumDo
        End Get
        Set(ByVal value As DateTime)
            _DatumDo = value
            If _StariDatumDo < _DatumDo Then
                _StariDatumDo = _DatumDo
                If Not Popunjavam Then Popuni()
            End If
            Filtriraj()
            NotifyPropertyChanged("DatumDo")
        End Set
    End Property

    ''' <summary>
    ''' Holds the latest end date ever loaded. It only moves later.
    ''' </summary>
    Private _StariDatumDo As DateTime
    'PODACI ZADNJE SELEKTIRANOG NALOGA ZA ARTIKLE (REFERENCE ID)
    Private _TablicaArtikli As DataTable
    ''' <summary>
    ''' Filled by PopuniArtikle by position, so the column order set in InicijalizirajTablice must
    ''' match its SELECT list.
    ''' </summary>
    Public Property TablicaArtikli() As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(ByVal value As DataTable)
            _TablicaArtikli = value
            NotifyPropertyChanged("TablicaArtikli")
        End Set
    End Property

    Private _SelektiraniNalogID As Integer = -1
    ''' <summary>
    ''' Setting this loads the selected order's products right away, but it raises no
    ''' PropertyChanged.
    ''' </summary>
    Public Property SelektiraniNalogID() As Integer
        Get
            Return _SelektiraniNalogID
        End Get
        Set(ByVal value As Integer)
            _SelektiraniNalogID = value
            ' While Popunjavam is True, a selection change caused by clearing or adding rows does
            ' not start another query.
            If _Popunjavam = False Then PopuniArtikle()
        End Set
    End Property
    '/PODACI ZADNJE SELEKTIRANOG NALOGA ZA ARTIKLE (REFERENCE ID)/'

    Private _FilterString As String = String.Empty
    ''' <summary>
    ''' Filtriraj writes _FilterString directly, so this setter's notification does not fire on
    ''' filter rebuilds. Listeners should handle FilterPromijenjen instead.
    ''' </summary>
    Public Property FilterString() As String
        Get
            Return _FilterString
        End Get
        Set(ByVal value As String)
            _FilterString = value
            NotifyPropertyChanged("FilterString")
        End Set
    End Property

    ''' <summary>
    ''' Builds a row filter expression over TablicaNalog columns from the current DatumOd, DatumDo
    ''' and IDOperater values, then signals listeners to apply it.
    ''' </summary>
    Public Sub Filtriraj()
        ' Both bounds are widened to whole days, so the time part of DatumOd and DatumDo never
        ' excludes an order from the same day.
        Dim datum_filter_od As DateTime = New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0)
        Dim datum_filter_do As DateTime = New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59)
        ' The date text comes from Vratidatum with different flag arguments for the lower and
        ' upper bound. The two comparisons are inclusive.
        _FilterString = "Datum >= " & Vratidatum(datum_filter_od, False, True) & " AND " & "Datum <= " & Vratidatum(datum_filter_do, True, True)
        ' For example, IDOperater 3 appends " AND IDOperater = 3". The -1 default appends nothing.
        If _IDOperater > -1 Then _FilterString = _FilterString & " AND IDOperater = " & _IDOperater.ToString
        ' Raised after _FilterString is complete, so handlers read the new filter.
        RaiseEvent FilterPromijenjen()
    End Sub

    ''' <summary>
    ''' Raised once per Filtriraj call. It carries no arguments, and handlers read FilterString.
    ''' </summary>
    Public Event FilterPromijenjen()

    ''' <summary>
    ''' Returns the longest caption among the production columns enabled in the delivery-note
    ''' template. Comparisons use a strict greater-than, so on equal length the earlier column in
    ''' this sequence wins. If no column is enabled, the result is an empty string.
    ''' </summary>
    Public Function DajNajduzuKolonuZaISpis() As String
        Dim sNajduzaKolonaIznos As String = String.Empty
        ' The row-number caption is the language's Rbr text followed by " :". It is the starting
        ' candidate only when that column is enabled.
        If bPredlozakOtpremnica.RadniNalogProizvodRbr Then sNajduzaKolonaIznos = bTrenutniJezik.Rbr & " :"
        ' Each later check replaces the candidate only when its column is enabled and its caption
        ' is strictly longer. For example, a 5-character Rbr caption keeps its place against a
        ' 5-character Naziv caption.
        If bPredlozakOtpremnica.RadniNalogProizvodNaziv AndAlso bOpcijeTvrtka.ProizvodnjaNazivDT.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaNazivDT
        End If
        If bPredlozakOtpremnica.RadniNalogProizvodNapomena AndAlso bOpcijeTvrtka.ProizvodnjaNapomenaDT.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaNapomenaDT
        End If
        If bPredlozakOtpremnica.RadniNalogProizvodKomentar AndAlso bOpcijeTvrtka.ProizvodnjaKomentarDT.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaKomentarDT
        End If
        If bPredlozakOtpremnica.RadniNalogProizvodKolicina AndAlso bOpcijeTvrtka.ProizvodnjaKolicinaDT.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaKolicinaDT
        End If
        If bPredlozakOtpremnica.RadniNalogProizvodMjera AndAlso bOpcijeTvrtka.ProizvodnjaMjeraDT.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaMjeraDT
        End If
        If bPredlozakOtpremnica.RadniNalogProizvodPorez AndAlso bOpcijeTvrtka.ProizvodnjaPorezDT.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaPorezDT
        End If
        If bPredlozakOtpremnica.RadniNalogProizvodSifra AndAlso bOpcijeTvrtka.ProizvodnjaSifraDT.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaSifraDT
        End If

        ' The six extra production columns are checked the same way, after the fixed columns.
        If bPredlozakOtpremnica.ProizvodnjaDodatno1 AndAlso bOpcijeTvrtka.ProizvodnjaDodatnoDT1.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaDodatnoDT1
        End If
        If bPredlozakOtpremnica.ProizvodnjaDodatno2 AndAlso bOpcijeTvrtka.ProizvodnjaDodatnoDT2.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaDodatnoDT2
        End If
        If bPredlozakOtpremnica.ProizvodnjaDodatno3 AndAlso bOpcijeTvrtka.ProizvodnjaDodatnoDT3.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaDodatnoDT3
        End If
        If bPredlozakOtpremnica.ProizvodnjaDodatno4 AndAlso bOpcijeTvrtka.ProizvodnjaDodatnoDT4.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaDodatnoDT4
        End If
        If bPredlozakOtpremnica.ProizvodnjaDodatno5 AndAlso bOpcijeTvrtka.ProizvodnjaDodatnoDT5.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaDodatnoDT5
        End If
        If bPredlozakOtpremnica.ProizvodnjaDodatno6 AndAlso bOpcijeTvrtka.ProizvodnjaDodatnoDT6.Length > sNajduzaKolonaIznos.Length Then
            sNajduzaKolonaIznos = bOpcijeTvrtka.ProizvodnjaDodatnoDT6
        End If
        ' The result is a caption string, not a width. Callers measure it themselves.
        Return sNajduzaKolonaIznos
    End Function

    ''' <summary>
    ''' Status codes follow TablicaNalogStatus: -1 in preparation, 0 in progress, 1 finished.
    ''' Entering 1 deducts raw material and adds finished products, unless RobaSkinuta says this was
    ''' already done. Leaving 1 reverses the movement, but only if it was done.
    ''' </summary>
    Public Function PromjeniStatusNalog(id_nalog As Integer, novi_status As Integer, stari_status As Integer) As Boolean
        ' When the status does not change, Return Nothing in a Boolean function yields False, and
        ' the database is not touched.
        If stari_status = novi_status Then Return Nothing
        Dim uspjesno As Boolean
        ' The article IDs are collected before any update so that the article grid rows touched by
        ' this order can be refreshed afterward.
        Dim artikli_ids() As Integer = Nothing
        Dim j As Integer = 0  'Index za resize niza
        ' A new connection is opened per call. No transaction is started here, and the collected
        ' statements run in one ExecuteNonQuery call.
        Using _DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _DBKonekcija.Open()
                'Ovdje ću saznati ID-ove svih artikala vezanih za ovaj nalog
                Dim sUpit As String = "SELECT IDArtikal FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ")"
                ' Lists every raw-material article used by any product line of the order.
                ' Duplicates are possible when two product lines use the same article.
                Dim _DBCommand As SQLiteCommand = New SQLiteCommand(sUpit, _DBKonekcija)
                Dim _DBRezultat As SQLiteDataReader = _DBCommand.ExecuteReader
                ' The array grows by one element per row. If no row is read it stays Nothing, and
                ' the grid refresh at the end is skipped.
                While _DBRezultat.Read
                    Array.Resize(artikli_ids, j + 1)
                    artikli_ids.SetValue(CInt(_DBRezultat.Item(0)), j)
                    j += 1
                End While
                _DBRezultat.Close()
                Dim nova_Naredba As String = String.Empty
                'ovo do ce poslužiti kao indikator da li se skida ili vraća roba (-1 nista se ne dira, 0 vraća se roba, 1 skida se roba)
                Dim do_Rs As Integer = -1

                ' Only the move into status 1 takes goods out of stock.
                If novi_status = 1 Then
                    'Ako roba nije vec skinuta, skida se roba
                    If ProvijeriArtikliKolicinaSkinuta(_DBKonekcija, id_nalog) = False Then
                        ' Each article is reduced by the sum of its quantities over all product
                        ' lines of the order. For example, two lines that use article 7 in
                        ' quantities 2 and 3 reduce it by 5. The outer WHERE limits the update to
                        ' articles that appear in the order; without it, the SUM subquery would
                        ' yield NULL for other articles and set their Kolicina to NULL. Finished
                        ' products receive their summed quantities the same way.
                        nova_Naredba = "UPDATE Artikli SET Kolicina = Kolicina - 
                                                                (
                                                                    SELECT SUM(Kolicina) FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ") AND IDArtikal = Artikli.Id
                                                                )
                                 WHERE ID IN (
                                                 SELECT IDArtikal FROM RadniNalogRoba 
                                                                  WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ")
                                             );
                                UPDATE GotoviProizvodiSkladiste SET Kolicina = Kolicina + 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & " AND IDProizvod = GotoviProizvodiSkladiste.Id
                                                                                )
                                 WHERE ID IN (
                                                SELECT IDProizvod FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & "
                                             );"
                        ' Records that stock has now been moved, so a later change away from 1, a
                        ' cancel or a delete reverses it exactly once.
                        do_Rs = 1
                    End If
                Else
                    'novi status nije gotov: ako je nalog bio gotov i roba je skinuta, vraćam ju,
                    'inače ne radim ništa s robom
                    If stari_status = 1 AndAlso ProvijeriArtikliKolicinaSkinuta(_DBKonekcija, id_nalog) = True Then
                        ' This is the exact inverse of the deduction above. Article quantities are
                        ' added back and finished product quantities are taken away.
                        nova_Naredba = "UPDATE Artikli SET Kolicina = Kolicina + 
                                                                (
                                                                    SELECT SUM(Kolicina) FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ") AND IDArtikal = Artikli.Id
                                                                )
                                 WHERE ID IN (
                                                 SELECT IDArtikal FROM RadniNalogRoba 
                                                                  WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ")
                                             );
                                UPDATE GotoviProizvodiSkladiste SET Kolicina = Kolicina - 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & " AND IDProizvod = GotoviProizvodiSkladiste.Id
                                                                                )
                                 WHERE ID IN (
                                                SELECT IDProizvod FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & "
                                             );"
                        ' A value of 0 marks stock as returned, so re-entering status 1 deducts it
                        ' again.
                        do_Rs = 0
                    End If
                End If

                ' The status update is appended after the stock statements, which end with a
                ' semicolon, so everything runs as one batch.
                nova_Naredba &= "UPDATE RadniNalog SET NalogStatus = " & novi_status.ToString
                ' With -1 RobaSkinuta is left as it is. This happens, for example, on a move from
                ' 0 to -1, where no goods moved.
                If do_Rs > -1 Then nova_Naredba &= ", RobaSkinuta = " & do_Rs.ToString
                ' DATETIME('NOW') in SQLite gives the current UTC time. Any status other than
                ' finished clears the completion date.
                If novi_status = 1 Then
                    nova_Naredba &= ", DatumZavrsen = DATETIME('NOW')"
                Else
                    nova_Naredba &= ", DatumZavrsen = NULL"
                End If
                nova_Naredba &= " WHERE ID = " & id_nalog.ToString
                ' Reuses the command created for the reader. The reader was closed first, which is
                ' required before the command runs again on this connection.
                _DBCommand.CommandText = nova_Naredba
                _DBCommand.ExecuteNonQuery()
                uspjesno = True
            Catch ex As Exception
                ' Errors are shown to the user and turned into a False result, so callers only see
                ' success or failure.
                MsgBox(ex.Message)
                uspjesno = False
            Finally
                _DBKonekcija.Close()
            End Try
        End Using

        ' The grids are refreshed only after a successful change here, unlike BrisiNalog and
        ' StornoNalog, which refresh in every case.
        If uspjesno = True Then
            If Not artikli_ids Is Nothing Then
                ' The collected IDs are turned into an SQL IN list. An empty string skips the
                ' article grid refresh.
                Dim indexi_artikla_sql_in As String = DajIndexiSqlIn(artikli_ids)
                If indexi_artikla_sql_in.Length > 0 Then kGlavna.MrezaPopuniArtikle(-1, indexi_artikla_sql_in)
            End If
            ' The finished products grid is refreshed for this order with -1 as the first
            ' argument, the same way it is called for articles.
            kGlavna.MrezaPopuniSkladisteGotoviProizvodi(-1, id_nalog)
        End If
        Return uspjesno
    End Function

    ''' <summary>
    ''' Deletes an order with its product lines, material lines and service lines inside one
    ''' transaction. It first returns stock if the order had taken it.
    ''' </summary>
    Public Function BrisiNalog(id_nalog As Integer) As Boolean
        Dim uspjesno As Boolean
        Dim transakcija As SQLiteTransaction = Nothing
        Dim artikli_ids() As Integer = Nothing
        Dim j As Integer = 0  'Index za resize niza

        Using _DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _DBKonekcija.Open()
                ' Everything after this point, including the stock return, is committed or rolled
                ' back together.
                transakcija = _DBKonekcija.BeginTransaction
                'Ovdje ću saznati ID-ove svih artikala vezanih za ovaj nalog
                Dim sUpit As String = "SELECT IDArtikal FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ")"
                ' The article IDs are read before the delete, because afterward the RadniNalogRoba
                ' rows that link them are gone.
                Dim _DBCommand As SQLiteCommand = New SQLiteCommand(sUpit, _DBKonekcija)
                Dim _DBRezultat As SQLiteDataReader = _DBCommand.ExecuteReader
                While _DBRezultat.Read
                    Array.Resize(artikli_ids, j + 1)
                    artikli_ids.SetValue(CInt(_DBRezultat.Item(0)), j)
                    j += 1
                End While
                _DBRezultat.Close()

                ' The string is reset so that it can be built from scratch. It holds either the
                ' stock-return statements followed by the deletes, or the deletes alone.
                sUpit = String.Empty

                ' Raw material and finished goods move back only when RobaSkinuta says the order moved them.
                If ProvijeriArtikliKolicinaSkinuta(_DBKonekcija, id_nalog) = True Then
                    ' The stock return must come before the deletes, because its subqueries read
                    ' the RadniNalogRoba and RadniNalogProizvodi rows that the deletes remove.
                    sUpit = "UPDATE Artikli SET Kolicina = Kolicina + 
                                                                (
                                                                    SELECT SUM(Kolicina) FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ") AND IDArtikal = Artikli.Id
                                                                )
                                 WHERE ID IN (
                                                 SELECT IDArtikal FROM RadniNalogRoba 
                                                                  WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ")
                                             );"
                    ' The trailing semicolon and newline separate this update from the DELETE
                    ' statements appended next.
                    sUpit &= "UPDATE GotoviProizvodiSkladiste SET Kolicina = Kolicina - 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & " AND IDProizvod = GotoviProizvodiSkladiste.Id
                                                                                )
                                 WHERE ID IN (
                                                SELECT IDProizvod FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & "
                                             );
"
                End If
                ' Child rows go first. The RadniNalogRoba and RadniNalogUsluge deletes find their
                ' rows through RadniNalogProizvodi, so those product lines must still exist when
                ' these deletes run, and the RadniNalog row goes last.
                sUpit &= "DELETE FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                 (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ");
                            DELETE FROM RadniNalogUsluge WHERE IDNalogProizvod IN 
                                 (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ");
                            DELETE FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ";
                            DELETE FROM RadniNalog WHERE ID = " & id_nalog.ToString
                _DBCommand.CommandText = sUpit
                _DBCommand.ExecuteNonQuery()
                ' The commit happens only after the whole batch has run without an exception.
                transakcija.Commit()
                uspjesno = True
            Catch ex As Exception
                ' Undoes any stock movement and any partial delete from the batch before the error
                ' is shown.
                transakcija.Rollback()
                MsgBox(ex.Message)
                uspjesno = False
            Finally
                _DBKonekcija.Close()
            End Try
        End Using

        ' The grids are refreshed even when the delete failed, so they show the current database
        ' values in both cases.
        If Not artikli_ids Is Nothing Then
            Dim indexi_artikla_sql_in As String = DajIndexiSqlIn(artikli_ids)
            If indexi_artikla_sql_in.Length > 0 Then kGlavna.MrezaPopuniArtikle(-1, indexi_artikla_sql_in)
        End If
        ' The finished products grid is refreshed with the ID of the order that was just deleted.
        kGlavna.MrezaPopuniSkladisteGotoviProizvodi(-1, id_nalog)

        Return uspjesno
    End Function

    ''' <summary>
    ''' Reads the RobaSkinuta flag of an order on a connection the caller has already opened. A
    ''' value of 1 means stock was moved, and any other number means it was not.
    ''' </summary>
    Public Function ProvijeriArtikliKolicinaSkinuta(dbKonekcija As SQLiteConnection, id_nalog As Integer) As Boolean
        ' The default is True, so a missing order row or a NULL flag counts as stock already
        ' taken. In that case PromjeniStatusNalog deducts nothing on entering status 1, while
        ' leaving 1, StornoNalog and BrisiNalog do return stock.
        Dim skinuto As Boolean = True
        ' ExecuteScalar returns Nothing when no row matches and DBNull when the column is NULL,
        ' and the check below handles both.
        Dim iRs As Object = New SQLiteCommand("SELECT RobaSkinuta FROM RadniNalog WHERE ID =" & id_nalog.ToString, dbKonekcija).ExecuteScalar
        If Not iRs Is Nothing AndAlso iRs.Equals(DBNull.Value) = False Then
            skinuto = CInt(iRs) = 1
        End If
        Return skinuto
    End Function

    ''' <summary>
    ''' Marks an order as cancelled and returns its stock if it had been taken. The order and its
    ''' lines are kept.
    ''' </summary>
    Public Function StornoNalog(id_nalog As Integer) As Boolean
        Dim uspjesno As Boolean
        Dim artikli_ids() As Integer = Nothing
        Dim j As Integer = 0  'Index za resize niza
        ' No transaction is opened here. The stock statements and the Storno update run as one
        ' batch on this connection.
        Using _DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _DBKonekcija.Open()
                'Ovdje ću saznati ID-ove svih artikala vezanih za ovaj nalog
                Dim sUpit As String = "SELECT IDArtikal FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ")"
                ' As in the other methods, the article IDs are collected first so the article grid
                ' can be refreshed for exactly those articles.
                Dim _DBCommand As SQLiteCommand = New SQLiteCommand(sUpit, _DBKonekcija)
                Dim _DBRezultat As SQLiteDataReader = _DBCommand.ExecuteReader
                While _DBRezultat.Read
                    Array.Resize(artikli_ids, j + 1)
                    artikli_ids.SetValue(CInt(_DBRezultat.Item(0)), j)
                    j += 1
                End While
                _DBRezultat.Close()

                sUpit = String.Empty

                ' The stock return uses the same statements as BrisiNalog, guarded by the same
                ' RobaSkinuta check.
                If ProvijeriArtikliKolicinaSkinuta(_DBKonekcija, id_nalog) = True Then
                    sUpit = "UPDATE Artikli SET Kolicina = Kolicina + 
                                                                (
                                                                    SELECT SUM(Kolicina) FROM RadniNalogRoba WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ") AND IDArtikal = Artikli.Id
                                                                )
                                 WHERE ID IN (
                                                 SELECT IDArtikal FROM RadniNalogRoba 
                                                                  WHERE IDNalogProizvod IN 
                                                                        (SELECT ID FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & ")
                                             );
                               UPDATE GotoviProizvodiSkladiste SET Kolicina = Kolicina - 
                                                                                (
                                                                                    SELECT SUM(Kolicina) FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & " AND IDProizvod = GotoviProizvodiSkladiste.Id
                                                                                )
                                 WHERE ID IN (
                                                SELECT IDProizvod FROM RadniNalogProizvodi WHERE IDRadniNalog =" & id_nalog.ToString & "
                                             );"
                End If
                ' RobaSkinuta is set to 0 whether or not stock moved. Any later
                ' ProvijeriArtikliKolicinaSkinuta call then reports stock as not taken for this
                ' order.
                sUpit &= "UPDATE RadniNalog SET Storno = 1, RobaSkinuta = 0 " & " WHERE ID = " & id_nalog.ToString
                _DBCommand.CommandText = sUpit
                _DBCommand.ExecuteNonQuery()
                uspjesno = True
            Catch ex As Exception
                MsgBox(ex.Message)
                uspjesno = False
            Finally
                _DBKonekcija.Close()
            End Try
        End Using

        ' The article and finished products grids are refreshed whether or not the cancel
        ' succeeded.
        If Not artikli_ids Is Nothing Then
            Dim indexi_artikla_sql_in As String = DajIndexiSqlIn(artikli_ids)
            If indexi_artikla_sql_in.Length > 0 Then kGlavna.MrezaPopuniArtikle(-1, indexi_artikla_sql_in)
        End If
        kGlavna.MrezaPopuniSkladisteGotoviProizvodi(-1, id_nalog)

        Return uspjesno
    End Function

    ''' <summary>
    ''' Removes an order from the in-memory table only; the database is not changed. The result is
    ''' True only when exactly one row with that ID was found and removed. Otherwise, or on an
    ''' exception, the Boolean default False is returned.
    ''' </summary>
    Public Function MrezaBrisiRadniNalog(_id_nalog As Integer) As Boolean
        Try
            ' The flag is set so that any selection change caused by removing the row does not
            ' reload products.
            _Popunjavam = True
            ' A count other than exactly one, either missing or duplicated, leaves the table
            ' unchanged.
            If _TablicaNalog.Select("ID = " & _id_nalog.ToString).Length = 1 Then
                Dim red As DataRow = _TablicaNalog.Select("ID = " & _id_nalog.ToString)(0)
                _TablicaNalog.Rows.Remove(red)
                ' Returning from inside Try still runs the Finally block, so the flag is always
                ' cleared.
                Return True
            End If
        Catch ex As Exception
        Finally
            _Popunjavam = False
        End Try

    End Function

    ''' <summary>
    ''' Wraps a single order ID in a one-element array and uses the ID-based refresh. It returns
    ''' that order's row, or Nothing if the query found no such order.
    ''' </summary>
    Public Function Popuni(_id_nalog As Integer) As DataRow
        Dim arr_id_nalog() As Integer = Nothing
        Array.Resize(arr_id_nalog, 1)
        arr_id_nalog.SetValue(_id_nalog, 0)
        Return Popuni(arr_id_nalog)
    End Function

    ''' <summary>
    ''' With no ids, the table is cleared and refilled with every order in the widest DatumOd to
    ''' DatumDo day range loaded so far. With ids, only those orders are fetched regardless of
    ''' date, and they are updated in place or added. Returns the last row processed, or Nothing
    ''' if the query returned no rows.
    ''' </summary>
    Public Function Popuni(Optional _id_nalog() As Integer = Nothing) As DataRow
        ' This is filled only when IDs are given, and it is used only on that same path.
        Dim id_nalog_sql As String
        Dim red As DataRow = Nothing
        Using _DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                _Popunjavam = True
                ' The query bounds come from the widest window loaded so far, not from the current
                ' DatumOd and DatumDo. The table therefore holds a superset of the visible range,
                ' and Filtriraj narrows it.
                Dim _min_datum As DateTime = New DateTime(_StariDatumOd.Year, _StariDatumOd.Month, _StariDatumOd.Day, 0, 0, 0)
                Dim _max_datum As DateTime = New DateTime(_StariDatumDo.Year, _StariDatumDo.Month, _StariDatumDo.Day, 23, 59, 59)
                If _id_nalog Is Nothing Then
                    ' A full refresh clears all rows before querying. If the query then fails, the
                    ' table stays empty.
                    _TablicaNalog.Rows.Clear()
                Else
                    ' The result of DajIndexiSqlIn is placed directly after IN in the WHERE
                    ' clause.
                    id_nalog_sql = DajIndexiSqlIn(_id_nalog)
                End If
                Dim isNewNalog As Boolean
                _DBKonekcija.Open()
                Dim _DBCommand As SQLiteCommand = New SQLiteCommand(String.Empty, _DBKonekcija)
                ' The column order here must match the first 16 columns of TablicaNalog, because
                ' rows are copied by index. Only orders that have a matching RadniNalogVeza row
                ' are returned, because of the INNER JOIN. The linked document is chosen with a
                ' fixed priority: invoice, then delivery note, then quote. coalesce picks the ID
                ' and the CASE expressions pick the type code 0–4, the display number such as
                ' 'RN.' followed by the number, a slash and the four-digit year, and the document
                ' date. With no linked document, the number shows '---'.
                Dim sUpit As String = "SELECT 
                                            T1.ID, 
                                            T1.Broj, 
                                            T1.Datum, 
                                            T1.DatumZavrsen, 
                                            T2.Naziv, 
                                            T3.Ime, 
                                            T1.IDPartner, 
                                            T1.IDOperater,
                                            T1.Storno,
                                            T1.Komentar,
                                            T1.Napomena,
                                            T1.NalogStatus,
                                            coalesce(T4.IDFaktura, T4.IDOtpremnica, T4.IDPonuda),
                                            CASE 
                                                WHEN T4.IDFaktura IS NOT NULL AND SustavFaktura = 0 THEN 0
                                                WHEN T4.IDFaktura IS NOT NULL AND SustavFaktura = 1 THEN 1
                                                WHEN T4.IDOtpremnica IS NOT NULL AND SustavOtpremnica = 0 THEN 2
                                                WHEN T4.IDOtpremnica IS NOT NULL AND SustavOtpremnica = 1 THEN 3
                                                WHEN T4.IDPonuda IS NOT NULL THEN 4
                                                ELSE NULL
                                            END,
                                            CASE 
                                                WHEN T4.IDFaktura IS NOT NULL AND SustavFaktura = 0 THEN
                                                    'RN.' || T5.Broj ||'/' || strftime('%Y',T5.Datum) 
                                                WHEN T4.IDFaktura IS NOT NULL AND SustavFaktura = 1 THEN
                                                    'MAL.RN.' || T6.Broj ||'/' || strftime('%Y',T6.Datum) 
                                                WHEN T4.IDOtpremnica IS NOT NULL AND SustavOtpremnica = 0 THEN
                                                    'OTPR.' || T7.Broj ||'/' || strftime('%Y',T7.Datum)
                                                WHEN T4.IDOtpremnica IS NOT NULL AND SustavOtpremnica = 1 THEN
                                                    'MAL.OTPR.' || T8.Broj ||'/' || strftime('%Y',T8.Datum)
                                                WHEN T4.IDPonuda IS NOT NULL THEN
                                                    'PON.' || T9.Broj ||'/' || strftime('%Y',T9.Datum)
                                                ELSE '---'
                                            END,
                                            CASE 
                                                WHEN T4.IDFaktura IS NOT NULL AND SustavFaktura = 0 THEN T5.Datum 
                                                WHEN T4.IDFaktura IS NOT NULL AND SustavFaktura = 1 THEN T6.Datum 
                                                WHEN T4.IDOtpremnica IS NOT NULL AND SustavOtpremnica = 0 THEN T7.Datum
                                                WHEN T4.IDOtpremnica IS NOT NULL AND SustavOtpremnica = 1 THEN T8.Datum
                                                WHEN T4.IDPonuda IS NOT NULL THEN T9.Datum
                                                ELSE NULL
                                            END
                                        From RadniNalog T1 
                                            INNER JOIN RadniNalogVeza T4 ON T1.ID = T4.ID
                                            LEFT OUTER JOIN Partneri T2 ON T1.IDPartner = T2.ID 
                                            LEFT OUTER JOIN Operateri T3 ON T1.IDOperater = T3.ID 
                                            LEFT OUTER JOIN Fakture T5 ON T4.IDFaktura = T5.ID AND T4.SustavFaktura = 0
                                            LEFT OUTER JOIN FaktureMalo T6 ON T4.IDFaktura = T6.ID AND T4.SustavFaktura = 1
                                            LEFT OUTER JOIN Dostavnice T7 ON T4.IDOtpremnica = T7.ID AND T4.SustavOtpremnica = 0
                                            LEFT OUTER JOIN DostavniceMalo T8 ON T4.IDOtpremnica = T8.ID AND T4.SustavOtpremnica = 1
                                            LEFT OUTER JOIN Ponude T9 ON T4.IDPonuda = T9.ID "
                ' A full refresh uses date parameters. An ID refresh ignores dates, so an order
                ' outside the loaded window can still be added to the table.
                If _id_nalog Is Nothing Then
                    ' The bounds are whole days, from 00:00:00 of the earliest DatumOd to 23:59:59
                    ' of the latest DatumDo loaded so far, compared with inclusive >= and <=.
                    sUpit &= " WHERE T1.Datum >= @DatumOd AND T1.Datum <= @DatumDo ORDER BY T1.Datum"
                    _DBCommand.Parameters.AddWithValue("@DatumOd", _min_datum)
                    _DBCommand.Parameters.AddWithValue("@DatumDo", _max_datum)
                Else
                    sUpit &= " WHERE T1.ID IN " & id_nalog_sql
                End If
                _DBCommand.CommandText = sUpit
                ' CloseConnection closes the connection as soon as the reader is closed.
                Dim _DBRezultat As SQLiteDataReader = _DBCommand.ExecuteReader(CommandBehavior.CloseConnection)
                While _DBRezultat.Read()
                    ' A full refresh always creates new rows, because the table was just cleared.
                    If _id_nalog Is Nothing Then
                        red = _TablicaNalog.NewRow
                    Else
                        ' An ID refresh updates a row in place when exactly one row already has
                        ' that ID, and otherwise appends a new row.
                        If _TablicaNalog.Select("ID = " & _DBRezultat.Item(0).ToString).Length = 1 Then
                            isNewNalog = False
                            red = _TablicaNalog.Select("ID = " & _DBRezultat.Item(0).ToString)(0)
                            red.BeginEdit()
                        Else
                            isNewNalog = True
                            red = _TablicaNalog.NewRow
                        End If
                    End If

                    ' Copies by position, so each query column lands in the table column with the
                    ' same index, leaving NalogStatusString, the seventeenth, for the lookup
                    ' below.
                    For ii As Integer = 0 To _DBRezultat.FieldCount - 1
                        red.Item(ii) = _DBRezultat.Item(ii)
                    Next
                    ' A NULL status copies in as DBNull, whose ToString is empty, and is shown as
                    ' '---'.
                    If red.Item("NalogStatus").ToString.Length > 0 Then
                        ' Status codes -1, 0 and 1 map to names. Any other code, such as 5, finds
                        ' no row and is shown as '---'.
                        Dim red_status() As DataRow = _TablicaNalogStatus.Select("ID =" & red("NalogStatus").ToString)
                        If red_status.Length = 1 Then
                            red("NalogStatusString") = red_status(0)("Naziv").ToString
                        Else
                            red("NalogStatusString") = "---"
                        End If
                    Else
                        red("NalogStatusString") = "---"
                    End If

                    ' New rows are added only after every column is set. Existing rows are
                    ' committed with EndEdit, which matches the BeginEdit above.
                    If _id_nalog Is Nothing Then
                        _TablicaNalog.Rows.Add(red)
                    ElseIf Not isNewNalog Then
                        ' The flag is reset here, but every ID-path row sets it again before it is
                        ' read.
                        red.EndEdit()
                        isNewNalog = True
                    Else
                        _TablicaNalog.Rows.Add(red)
                    End If
                End While
                ' Closing the reader also closes the connection, because of CloseConnection.
                _DBRezultat.Close()
                _DBRezultat = Nothing
            Catch ex As Exception
                ' Errors are shown and swallowed, and the method still returns the last row it
                ' processed.
                MsgBox(ex.Message)
            Finally
                ' The flag is cleared without PropertyChanged, whether the fill succeeded or
                ' failed.
                _Popunjavam = False
            End Try
        End Using
        ' On a full refresh this is the last row added in date order. On an ID refresh it is the
        ' last row updated or added.
        Return red
    End Function


    ''' <summary>
    ''' Replaces TablicaArtikli with the product lines of _SelektiraniNalogID, ordered by Rbr. The
    ''' Byte return value is never assigned, so it is always 0.
    ''' </summary>
    Private Function PopuniArtikle() As Byte
        Dim _red As DataRow = Nothing
        Using _DBKonekcija As SQLiteConnection = New SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                ' The flag is raised so that a selection change caused by rebinding the product
                ' grid does not start a nested load.
                _Popunjavam = True
                ' The old lines are cleared first, so a failed query leaves the product table
                ' empty rather than showing the previous order.
                _TablicaArtikli.Rows.Clear()
                _DBKonekcija.Open()
                ' The 12 selected columns map by position to the 12 columns of TablicaArtikli.
                ' With the initial -1 selection the query asks for IDRadniNalog = -1.
                Dim _DBRezultat As SQLiteDataReader = New SQLiteCommand("SELECT 
                                                        Sifra, 
                                                        Naziv, 
                                                        Komentar, 
                                                        Napomena, 
                                                        Kolicina, 
                                                        Rbr,
                                                        Dodatni1,
                                                        Dodatni2,
                                                        Dodatni3,
                                                        Dodatni4,
                                                        Dodatni5,
                                                        Dodatni6
                                                    FROM RadniNalogProizvodi  
                                                    WHERE IDRadniNalog = " & _SelektiraniNalogID.ToString & " 
                                                    ORDER BY Rbr", _DBKonekcija).ExecuteReader(CommandBehavior.CloseConnection)
                While _DBRezultat.Read
                    _red = _TablicaArtikli.NewRow
                    ' The copy goes by index, so adding a column in the middle of the SELECT list
                    ' or of the table shifts every column after it.
                    For ii As Integer = 0 To _DBRezultat.FieldCount - 1
                        _red(ii) = _DBRezultat.Item(ii)
                    Next
                    _TablicaArtikli.Rows.Add(_red)
                End While
                _DBRezultat.Close()
                _DBRezultat = Nothing
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                _Popunjavam = False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Defines the column layout that Popuni and PopuniArtikle depend on for their positional
    ''' copies, and seeds the status names. It runs once, from the constructor.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        ' The table is named "Primke", but it holds work orders. Code here refers to it only
        ' through _TablicaNalog.
        _TablicaNalog = New DataTable("Primke")
        With _TablicaNalog.Columns
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("DatumZavrsen", GetType(DateTime))
            .Add("PartnerString", GetType(String))
            .Add("OperaterString", GetType(String))
            .Add("IDPartner", GetType(Integer))
            .Add("IDOperater", GetType(Integer))
            .Add("Storno", GetType(Integer))
            .Add("Komentar", GetType(String))
            .Add("Napomena", GetType(String))
            .Add("NalogStatus", GetType(Integer))
            ' IDDokument holds the coalesced ID of the linked invoice, delivery note or quote, and
            ' Vrsta says which of the five kinds it is.
            .Add("IDDokument", GetType(Integer))
            .Add("Vrsta", GetType(Integer)) '0 faktura po sustavu radnih naloga, 1 faktura malo, 2 otpremnica po sustavu radinh naloga, 3 otpremnica malo, 4 PON, 
            .Add("BrojDokumenta", GetType(String))
            .Add("DatumDokumenta", GetType(DateTime))
            ' This is the only column not filled from the query. Popuni fills it from
            ' TablicaNalogStatus after the positional copy.
            .Add("NalogStatusString", GetType(String))
        End With
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("Sifra", GetType(String))
            .Add("Naziv", GetType(String))
            .Add("Komentar", GetType(String))
            .Add("Napomena", GetType(String))
            .Add("Kolicina", GetType(Decimal))
            .Add("Rbr", GetType(Integer))
            .Add("Dodatni1", GetType(String))
            .Add("Dodatni2", GetType(String))
            .Add("Dodatni3", GetType(String))
            .Add("Dodatni4", GetType(String))
            .Add("Dodatni5", GetType(String))
            .Add("Dodatni6", GetType(String))
        End With
        _TablicaNalogStatus = New DataTable("TablicaNalogStatus")
        With _TablicaNalogStatus.Columns
            .Add("ID", GetType(Integer))
            .Add("Naziv", GetType(String))
        End With
        ' PromjeniStatusNalog treats code 1 as finished, where stock moves and a completion date
        ' is set. Codes -1 and 0 are both not finished.
        _TablicaNalogStatus.Rows.Add(-1, "U pripremi")
        _TablicaNalogStatus.Rows.Add(0, "U radu")
        _TablicaNalogStatus.Rows.Add(1, "Gotov")
    End Function

    Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given name. Property setters call it after updating their
    ''' backing field.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
