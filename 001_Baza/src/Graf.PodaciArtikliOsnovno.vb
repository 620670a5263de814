' Builds the data behind each purchase and sales chart. Each public function does the same steps.
' It resets _Stranica to 1 and stores its own code in _Uvijet. It rebuilds the columns of the
' shared _TablaProdaja table and, only when the chart changes, refills _TablaSortiranje with that
' chart's sort choices. It then reads the period from _DatumOd to _DatumDo out of the SQLite
' database given by bOpcijeLokalno.ConnectionString, fills _TablaProdaja and saves a copy in
' _TablaProdajaTemp. Option Compare Text makes the table-name checks below case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SQLite

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

#Region "Deklaracije varijabli"
    'Raspon datuma koji se prikazuje u tabeli

    'Trenutnu stranica

    'Tablica u koju se učitavaju podaci prodaje

    'Tablica u koju se učitavaju podaci prodaje

    'Tabela koja sadrži listu za sortiranje

    'Varijabla u kojoj se nalazi uvijet

#End Region

    ''' <summary>
    ''' Gives the purchase amount per article. Each row holds the code, the name, the sum of
    ''' Kolicina * NabCijena over non-cancelled purchase invoice lines in the period, and the
    ''' Partner of the newest purchase invoice for that code.
    ''' </summary>
    Public Function NabavaArtikliIznos() As Byte
        ' The page goes back to 1 because a new data set replaces the old one. _Uvijet = 11 marks
        ' which chart _TablaProdaja now holds.
        _Stranica = 1
        _Uvijet = 11

        'Definiranje tabele za nabava artikla
        With _TablaProdaja
            ' Rows are cleared before columns, and the schema is rebuilt on every call, because
            ' every chart reuses the same table with a different column set.
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("sifra", GetType(System.String))
            .Columns.Add("naziv", GetType(System.String))
            .Columns.Add("nabava", GetType(System.Decimal))
            .Columns.Add("IDDobavljaca", GetType(System.Int32))
            ' rbr is filled by AutoIncrement, not by the reader loop. The column is recreated on
            ' every call, so numbering restarts at the seed 0 and rises by the default step 1 (0,
            ' 1, 2, ...).
            .Columns.Add("rbr", GetType(System.Int32)).AllowDBNull = False
            .Columns("rbr").AutoIncrement = True
            .Columns("rbr").AutoIncrementSeed = 0
        End With
        Dim izlaz As DataRow = Nothing

        'Definiranje opcija sortiranje za odabrani graf
        '---------------------------------------------------------------------------------------------
        If _TablaSortiranje.TableName = "SortiranjeNabavaArtikliIznos" = False Then

            ' Under Option Compare Text, the check above reads as Not (TableName = name), compared
            ' case-insensitively. So the sort list is rebuilt only when a different chart was
            ' loaded last; loading the same chart again keeps the existing rows.
            _TablaSortiranje.Rows.Clear()
            ' The table name is the marker the check compares against, so it must match that
            ' string exactly apart from case.
            _TablaSortiranje.TableName = "SortiranjeNabavaArtikliIznos"
            With _TablaSortiranje.Rows
                ' Each row is added as a sort index and a label, so _TablaSortiranje must have two
                ' columns in that order.
                .Add(0, "Po šifri artikla")
                .Add(1, "Po nazivu artikla")
                .Add(2, "Po iznosu nabave")
            End With

        End If
        '---------------------------------------------------------------------------------------------

        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                ' The connection is opened inside Try, so a failure to open is reported through
                ' the Catch block like any query error.
                Veza.Open()
                'Učitavanje podataka iz tabela
                Dim Naredba As New SQLiteCommand("SELECT Sifra, Naziv, (SELECT SUM(Kolicina * NabCijena) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo), (SELECT Partner FROM UFakture LEFT OUTER JOIN UFaktureArtikli ON IDUFaktura = UFakture.ID WHERE sifra = Artikli.Sifra ORDER BY Datum DESC LIMIT 1) FROM Artikli WHERE (SELECT SUM(Kolicina * NabCijena) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL", Veza)
                ' The query returns four columns in the order of the table's first four: Sifra,
                ' Naziv, the purchase sum (artikal = 1, storno = 0, dates within the period), and
                ' the newest Partner for the code with no date limit. The outer WHERE repeats the
                ' sum, so articles with no such line in the period are left out.
                With Naredba.Parameters
                    .Clear()
                    ' The start is moved to midnight and the end to 23:59:59, so both end days
                    ' count in full. For example, _DatumOd at 14:20 on day 3 and _DatumDo at 08:00
                    ' on day 5 give 00:00:00 on day 3 to 23:59:59 on day 5.
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                ' CloseConnection makes closing the reader also close Veza. The Finally block
                ' closes and disposes Veza as well, which covers an exception thrown before the
                ' reader is closed.
                Dim Citac As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                'Popunjavanje tabele
                With Citac
                    Do While .Read
                        izlaz = _TablaProdaja.NewRow

                        ' Fields are copied by position, so the SELECT order must match columns 0
                        ' to 3, and index 4 (rbr) is left to AutoIncrement. A NULL Partner is
                        ' stored as DBNull in IDDobavljaca, which allows it.
                        For i As Integer = 0 To .FieldCount - 1
                            izlaz(i) = .Item(i)
                        Next

                        _TablaProdaja.Rows.Add(izlaz)
                    Loop
                    .Close()
                End With
                'Sačuvaj originalne podatke za kasniju pretragu
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                ' After an error the function still returns normally. _TablaProdajaTemp keeps the
                ' copy from the last successful load, while _TablaProdaja may hold only the rows
                ' read before the failure.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                Veza.Close()
                Veza.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Works like NabavaArtikliIznos but sums Kolicina alone, giving the purchased quantity per
    ''' article in the period.
    ''' </summary>
    Public Function NabavaArtiklKolicina() As Byte
        _Stranica = 1
        ' Code 12 tells this quantity chart apart from the amount chart (11), which has the same
        ' column layout.
        _Uvijet = 12

        'Definiranje tabele za nabava artikla
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("sifra", GetType(System.String))
            .Columns.Add("naziv", GetType(System.String))
            ' The quantity sits at index 2, where the amount chart has nabava. The reader loop
            ' copies by position, so the query's third column lands here.
            .Columns.Add("kolicina", GetType(System.Decimal))
            .Columns.Add("IDDobavljaca", GetType(System.Int32))
            .Columns.Add("rbr", GetType(System.Int32)).AllowDBNull = False
            .Columns("rbr").AutoIncrement = True
            ' The column is new, so the AutoIncrement numbering again starts at 0 for every load.
            .Columns("rbr").AutoIncrementSeed = 0
        End With
        Dim izlaz As DataRow = Nothing

        'Definiranje opcija sortiranje za odabrani graf
        '---------------------------------------------------------------------------------------------
        If _TablaSortiranje.TableName = "SortiranjeNabavaArtikliKolicina" = False Then

            ' Only the third sort label differs from the amount chart, but the different table
            ' name still forces the list to be rebuilt when switching between the two.
            _TablaSortiranje.Rows.Clear()
            _TablaSortiranje.TableName = "SortiranjeNabavaArtikliKolicina"
            With _TablaSortiranje.Rows
                .Add(0, "Po šifri artikla")
                .Add(1, "Po nazivu artikla")
                .Add(2, "Po količini nabave")
            End With

        End If
        '---------------------------------------------------------------------------------------------

        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                Veza.Open()
                'Učitavanje podataka iz tabela
                Dim Naredba As New SQLiteCommand("SELECT Sifra, Naziv, (SELECT SUM(Kolicina) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo), (SELECT Partner FROM UFakture LEFT OUTER JOIN UFaktureArtikli ON IDUFaktura = UFakture.ID WHERE sifra = Artikli.Sifra ORDER BY Datum DESC LIMIT 1) FROM Artikli WHERE (SELECT SUM(Kolicina) FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL", Veza)
                ' The query has the same shape as the amount chart with SUM(Kolicina). An article
                ' is listed only if it has at least one non-cancelled line with artikal = 1 in the
                ' period.
                With Naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                ' Closing the reader also closes the connection, and the Finally block repeats the
                ' close for the error path.
                Dim Citac As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                'Popunjavanje tabele
                With Citac
                    Do While .Read
                        izlaz = _TablaProdaja.NewRow

                        ' All four fields are copied straight through; a NULL Partner stays
                        ' DBNull.
                        For i As Integer = 0 To .FieldCount - 1
                            izlaz(i) = .Item(i)
                        Next

                        _TablaProdaja.Rows.Add(izlaz)
                    Loop
                    .Close()
                End With
                'Sačuvaj originalne podatke za kasniju pretragu
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                ' On failure only the message is shown; _TablaProdajaTemp is not replaced.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                Veza.Close()
                Veza.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Gives the sales amount per article. Kolicina * Cijena is summed separately over
    ''' FakturaArtikli/Fakture lines and over FakturaArtikliMalo/FaktureMalo lines, and the two sums
    ''' are added into one prodaja value.
    ''' </summary>
    Public Function ProdajaArtikliIznos() As Byte
        ' rbr is numbered by hand here, so this counter starts at the Integer default 0. The
        ' column below has no AutoIncrement.
        Dim rbr As Integer
        _Stranica = 1
        _Uvijet = 4

        'Definiranje tabele za prodaju artikla
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("sifra", GetType(System.String))
            .Columns.Add("naziv", GetType(System.String))
            .Columns.Add("prodaja", GetType(System.Decimal))
            .Columns.Add("IDDobavljaca", GetType(System.Int32))
            ' rbr rejects DBNull, so every row must get a value from the counter before Rows.Add,
            ' or the add fails.
            .Columns.Add("rbr", GetType(System.Int32)).AllowDBNull = False
        End With
        Dim izlaz As DataRow = Nothing

        'Definiranje opcija sortiranje za odabrani graf
        '----------------------------------------------------------------------------
        If _TablaSortiranje.TableName = "SortiranjeProdajaArtikliIznos" = False Then

            ' The sort list is rebuilt only when the previous chart used a different list name.
            _TablaSortiranje.Rows.Clear()
            _TablaSortiranje.TableName = "SortiranjeProdajaArtikliIznos"
            With _TablaSortiranje.Rows
                .Add(0, "Po šifri artikla")
                .Add(1, "Po nazivu artikla")
                .Add(2, "Po iznosu prodaje")
            End With

        End If
        '----------------------------------------------------------------------------

        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                Veza.Open()
                'Učitavanje podataka iz tabela
                Dim Naredba As New SQLiteCommand("SELECT Sifra," &
                                                       " Naziv," &
                                                       " (SELECT SUM(Kolicina * Cijena)" &
                                                       " FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID" &
                                                       " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo)," &
                                                       " (SELECT SUM(Kolicina * Cijena)" &
                                                       " FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID" &
                                                       " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo)," &
                                                       " (SELECT Partner FROM UFakture LEFT OUTER JOIN UFaktureArtikli ON IDUFaktura = UFakture.ID WHERE sifra = Artikli.Sifra ORDER BY Datum DESC LIMIT 1)" &
                                                       " FROM Artikli WHERE (SELECT SUM(Kolicina * Cijena)" &
                                                                         " FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID" &
                                                                         " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL" &
                                                         " OR (SELECT SUM(Kolicina * Cijena)" &
                                                         " FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID" &
                                                         " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL",
                                                         Veza)
                ' The query returns five columns: Sifra, Naziv, the FakturaArtikli sum, the
                ' FakturaArtikliMalo sum, and the newest purchase Partner. The outer WHERE keeps
                ' an article when at least one of the two sums is not NULL in the period.
                With Naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim Citac As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                'Popunjavanje tabele
                With Citac
                    Do While .Read
                        izlaz = _TablaProdaja.NewRow
                        ' Code and name are copied as read. The two sums at reader indexes 2 and 3
                        ' are then merged into table index 2.
                        izlaz(0) = .Item(0)
                        izlaz(1) = .Item(1)
                        Dim prodajaVP As Decimal
                        ' A NULL sum means that table has no lines for the article in the period,
                        ' so it counts as 0. For example, 150.00 from FakturaArtikli and NULL from
                        ' FakturaArtikliMalo give prodaja 150.00.
                        If Not .IsDBNull(2) Then prodajaVP = .GetDecimal(2) Else prodajaVP = 0
                        Dim produajaMP As Decimal
                        If Not .IsDBNull(3) Then produajaMP = .GetDecimal(3) Else produajaMP = 0
                        izlaz(2) = prodajaVP + produajaMP
                        ' The Partner at reader index 4 goes to IDDobavljaca at index 3; the shift
                        ' comes from merging the two sums into one column.
                        izlaz(3) = .Item(4)
                        ' Numbers run 0, 1, 2, ... in the order the query returns the rows.
                        izlaz("rbr") = rbr
                        rbr += 1

                        _TablaProdaja.Rows.Add(izlaz)
                    Loop
                    .Close()
                End With
                'Sačuvaj originalne podatke za kasniju pretragu
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                ' The error is shown and the previous _TablaProdajaTemp stays in place.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                Veza.Close()
                Veza.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Sets sales against purchases per article: the summed sales from both invoice tables, the
    ''' purchase sum, and their difference in a computed razlika column.
    ''' </summary>
    Public Function ProdajaOdnosArtikli() As Byte
        ' This is a manual counter for rbr, starting at 0 as in ProdajaArtikliIznos.
        Dim rbr As Integer
        _Stranica = 1
        _Uvijet = 1

        'Definiranje tabele za prodaju artikla
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("sifra", GetType(System.String))
            .Columns.Add("naziv", GetType(System.String))
            .Columns.Add("prodaja", GetType(System.Decimal))
            .Columns.Add("nabava", GetType(System.Decimal))
            .Columns.Add("IDDobavljaca", GetType(System.Int32))
            .Columns.Add("rbr", GetType(System.Int32)).AllowDBNull = False
            ' prodaja and nabava reject DBNull and default to 0, so the razlika expression always
            ' works with numbers.
            .Columns("prodaja").AllowDBNull = False
            .Columns("prodaja").DefaultValue = 0
            .Columns("nabava").AllowDBNull = False
            .Columns("nabava").DefaultValue = 0
            ' razlika is computed by the DataTable. nabava holds the purchase sum negated, so
            ' prodaja - (0 - nabava) is prodaja minus the purchase amount. For example, prodaja
            ' 500 and a purchase sum of 320, stored as nabava -320, give 500 - 320 = 180.
            .Columns.Add("razlika", GetType(System.Decimal), "prodaja - (0 - nabava)")
        End With
        Dim izlaz As DataRow = Nothing

        'Definiranje opcija sortiranje za odabrani graf
        '----------------------------------------------------------------------------
        If _TablaSortiranje.TableName = "SortiranjeProdajaOdnosArtikli" = False Then

            ' This chart's list has a fourth entry for sorting by purchase amount.
            _TablaSortiranje.Rows.Clear()
            _TablaSortiranje.TableName = "SortiranjeProdajaOdnosArtikli"
            With _TablaSortiranje.Rows
                .Add(0, "Po šifri artikla")
                .Add(1, "Po nazivu artikla")
                .Add(2, "Po iznosu prodaje")
                .Add(3, "Po iznosu nabave")
            End With

        End If
        '----------------------------------------------------------------------------

        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                Veza.Open()
                'Učitavanje podataka iz tabela
                Dim Naredba As New SQLiteCommand("SELECT Sifra," &
                                                       " Naziv," &
                                                       " (SELECT SUM(Kolicina * Cijena)" &
                                                       " FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID" &
                                                       " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo)," &
                                                       " (SELECT SUM(Kolicina * Cijena)" &
                                                       " FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID" &
                                                       " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo)," &
                                                       "0 - " &
                                                       " (SELECT SUM(Kolicina * NabCijena)" &
                                                       " FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID" &
                                                       " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo)," &
                                                       " (SELECT Partner FROM UFakture LEFT OUTER JOIN UFaktureArtikli ON IDUFaktura = UFakture.ID WHERE sifra = Artikli.Sifra AND artikal = 1 AND IDArtikal = Artikli.ID AND storno = 0 ORDER BY Datum DESC LIMIT 1)" &
                                                       " FROM Artikli WHERE (SELECT SUM(Kolicina * Cijena)" &
                                                                         " FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID" &
                                                                         " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL" &
                                                         " OR (SELECT SUM(Kolicina * Cijena)" &
                                                         " FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID" &
                                                         " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL" &
                                                         " OR (SELECT SUM(Kolicina * NabCijena)" &
                                                         " FROM UFaktureArtikli LEFT OUTER JOIN UFakture ON IDUFaktura = UFakture.ID" &
                                                         " WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL",
                                                         Veza)
                ' The query returns six columns: Sifra, Naziv, two sales sums, 0 minus the
                ' purchase sum (stays NULL when there are no lines), and a Partner from the newest
                ' non-cancelled artikal = 1 line of this article ID and code. The outer WHERE
                ' keeps an article with any of the three sums.
                With Naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim Citac As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                'Popunjavanje tabele
                With Citac
                    Do While .Read
                        izlaz = _TablaProdaja.NewRow
                        izlaz(0) = .Item(0)
                        izlaz(1) = .Item(1)
                        Dim prodajaVP As Decimal
                        ' Missing sales sums count as 0 before the two are added, as in
                        ' ProdajaArtikliIznos.
                        If Not .IsDBNull(2) Then prodajaVP = .GetDecimal(2) Else prodajaVP = 0
                        Dim produajaMP As Decimal
                        If Not .IsDBNull(3) Then produajaMP = .GetDecimal(3) Else produajaMP = 0
                        izlaz(2) = prodajaVP + produajaMP
                        ' A NULL purchase sum becomes 0, so an article that was only sold shows
                        ' razlika equal to prodaja.
                        If Not .IsDBNull(4) Then izlaz(3) = .Item(4) Else izlaz(3) = 0
                        ' The Partner moves from reader index 5 to IDDobavljaca at index 4.
                        izlaz(4) = .Item(5)
                        izlaz("rbr") = rbr
                        rbr += 1

                        ' The computed razlika is evaluated as soon as the row is in the table.
                        _TablaProdaja.Rows.Add(izlaz)
                    Loop
                    .Close()
                End With
                'Sačuvaj originalne podatke za kasniju pretragu
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                ' The error is shown and _TablaProdajaTemp stays as it was.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                Veza.Close()
                Veza.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Gives daily totals. There is one row per day with all sales from both invoice tables, all
    ''' purchases, and their difference.
    ''' </summary>
    Public Function ProdajaOsnovno() As Byte
        _Stranica = 1
        _Uvijet = 0

        'Definiranje tabele za prodaju osnovno
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            ' datum is the grouping key; each day in the period that has any invoice gets exactly
            ' one row.
            .Columns.Add("datum", GetType(System.DateTime))
            .Columns.Add("prodaja", GetType(System.Decimal))
            .Columns.Add("nabava", GetType(System.Decimal))
            .Columns.Add("rbr", GetType(System.Int32)).AllowDBNull = False
            ' rbr numbers the days 0, 1, 2, ... in date order, because rows are added in the order
            ' the query sorts them.
            .Columns("rbr").AutoIncrement = True
            .Columns("rbr").AutoIncrementSeed = 0
            ' New rows start with 0 in prodaja and nabava, so a day with only purchase invoices
            ' still shows 0 sales.
            .Columns("prodaja").AllowDBNull = False
            .Columns("prodaja").DefaultValue = 0
            .Columns("nabava").AllowDBNull = False
            .Columns("nabava").DefaultValue = 0
            ' razlika = prodaja + nabava. nabava holds negated Sveukupno sums, so the result is
            ' sales minus purchases for the day.
            .Columns.Add("razlika", GetType(System.Decimal), "prodaja - (0 - nabava)")
        End With

        'Definiranje opcija sortiranje za odabrani graf
        '-------------------------------------------------------------------------------------------------
        If _TablaSortiranje.TableName = "SortiranjeProdajaOsnovno" = False Then

            ' The first sort choice here is by date, because this table has no article code or
            ' name.
            _TablaSortiranje.Rows.Clear()
            _TablaSortiranje.TableName = "SortiranjeProdajaOsnovno"
            With _TablaSortiranje.Rows
                .Add(0, "Po datumu")
                .Add(1, "Po iznosu prodaje")
                .Add(2, "Po iznosu nabave")
            End With

        End If
        '------------------------------------------------------------------------------------------------

        Using Veza As New SQLiteConnection(bOpcijeLokalno.ConnectionString)

            Try
                Veza.Open()
                'Učitavanje podataka iz tabela
                Dim Naredba As New SQLiteCommand("SELECT DATE(Datum), SUM(Sveukupno) AS PRODAJA, NULL AS NABAVA FROM Fakture WHERE storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo GROUP BY DATE(Datum) UNION ALL SELECT DATE(Datum), SUM(Sveukupno) AS PRODAJA, NULL AS NABAVA FROM FaktureMalo  WHERE storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo GROUP BY DATE(Datum) UNION ALL SELECT DATE(Datum), NULL AS PRODAJA, SUM(0-Sveukupno) AS NABAVA FROM UFakture WHERE  storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo GROUP BY DATE(Datum) ORDER BY DATE(Datum)", Veza)
                ' Three grouped selects, joined with UNION ALL, each give one row per day per
                ' source: Fakture sales, FaktureMalo sales, and UFakture purchases with Sveukupno
                ' negated. Each row has NULL in its other amount column. ORDER BY puts every row
                ' of one day next to each other, which the merge loop depends on.
                With Naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New Date(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New Date(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim Citac As SQLiteDataReader = Naredba.ExecuteReader(CommandBehavior.CloseConnection)
                ' izlaz is the row of the day being merged; it stays Nothing until the first
                ' record arrives.
                Dim izlaz As DataRow = Nothing
                _TablaProdaja.Rows.Clear()
                Dim Update As Boolean
                'Popunjavanje tabele
                With Citac
                    Do While .Read
                        ' A record starts a new row when it is the first one or its day differs
                        ' from the current row. Otherwise it is merged into the current row.
                        If izlaz Is Nothing Then
                            izlaz = _TablaProdaja.NewRow
                            Update = False
                        Else
                            ' Both values come from DATE(Datum), so equal values mean the same
                            ' day, whatever the source.
                            If .GetDateTime(0) = CDate(izlaz(0)) Then
                                Update = True
                            Else
                                izlaz = _TablaProdaja.NewRow
                                Update = False
                            End If
                        End If

                        ' The current row is already in the table, so adding into it needs no
                        ' second Rows.Add. NULL fields are skipped, so each source adds only its
                        ' own amount.
                        If Update Then
                            If Not .IsDBNull(1) Then
                                If Not izlaz(1).Equals(DBNull.Value) Then
                                    ' For example, one day with Fakture 1000, FaktureMalo 200 and
                                    ' UFakture -700 builds as follows. The first record creates
                                    ' 1000/0, the second makes prodaja 1200, and the third makes
                                    ' nabava -700. razlika is then 1200 - (0 - (-700)) = 500.
                                    izlaz(1) = CDec(izlaz(1)) + .GetDecimal(1)
                                Else
                                    izlaz(1) = .GetDecimal(1)
                                End If
                            End If
                            If Not .IsDBNull(2) Then
                                If Not izlaz(2).Equals(DBNull.Value) Then
                                    izlaz(2) = CDec(izlaz(2)) + .GetDecimal(2)
                                Else
                                    izlaz(2) = 0 - .GetDecimal(2)
                                End If
                            End If
                        Else
                            ' For a new row, only non-NULL fields are copied, so each source's
                            ' missing amount keeps its default 0.
                            For i As Integer = 0 To 2
                                If Not .IsDBNull(i) Then
                                    izlaz(i) = .Item(i)
                                End If
                            Next

                            ' Each day's row is added once, when it is created; later records for
                            ' that day change it in place.
                            _TablaProdaja.Rows.Add(izlaz)
                        End If
                    Loop
                    .Close()
                End With
                'Sačuvaj originalne podatke za kasniju pretragu
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                ' On failure the table may hold only the days read so far, and _TablaProdajaTemp
                ' keeps its earlier copy.
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                Veza.Close()
                Veza.Dispose()
            End Try
        End Using
    End Function

End Class
