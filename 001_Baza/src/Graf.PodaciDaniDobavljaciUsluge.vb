' Builds the data behind each chart of the Graf class by querying the SQLite database for a date
' range and loading the result into the shared _TablaProdaja table. Every method follows the same
' path: it resets _Stranica, sets its own _Uvijet code and redefines the columns of _TablaProdaja.
' It then refills _TablaSortiranje with that chart's sort choices, runs a parameterized query
' bounded by _DatumOd and _DatumDo, fills the table row by row and saves a copy in
' _TablaProdajaTemp. Because these fields are shared, each call replaces the layout and contents
' left by the previous one. Option Compare Text makes string comparisons here, such as the
' TableName checks, ignore case.
Option Compare Text

Imports System.ComponentModel

Partial Public Class Graf
    Implements INotifyPropertyChanged, IDisposable

#Region "Deklariranje varijabli"
#End Region
#Region "Metode"

#Region "Prikaz grafa"
    ''' <summary>
    ''' Loads, per partner, the gross total of non-cancelled invoices from both Fakture and
    ''' FaktureMalo within the date range. A partner appears only if at least one of the two sums is
    ''' not NULL, and a missing sum counts as zero, so a partner with 500 in Fakture and nothing in
    ''' FaktureMalo gets 500.
    ''' </summary>
    Public Function ProdajaDobavljaciBruto() As Byte
        ' Every loader in this file resets _Stranica to 1 and sets _Uvijet, each to a different
        ' value; 6 belongs to this chart.
        _Stranica = 1
        _Uvijet = 6
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            ' Column order matters: the read loop writes naziv, prodaja and IDDobavljaca by index
            ' 0, 1 and 2, so inserting a column before them shifts every value.
            .Columns.Add("naziv", GetType(String))
            .Columns.Add("prodaja", GetType(Decimal))
            .Columns.Add("IDDobavljaca", GetType(Integer))
            .Columns.Add("rbr", GetType(Integer))
            ' rbr rejects DBNull, so every added row must set it; here a running counter fills it
            ' with 0, 1, 2 in reader order.
            .Columns.Item("rbr").AllowDBNull = False
        End With

        Dim red As DataRow = Nothing
        ' The sort list is rebuilt only when another chart last filled _TablaSortiranje, so
        ' repeated calls for this chart keep the existing rows; the TableName serves as the marker
        ' of which chart the list belongs to.
        If _TablaSortiranje.TableName <> "SortiranjeProdajaDobavljaci" Then
            With _TablaSortiranje
                .Rows.Clear()
                .TableName = "SortiranjeProdajaDobavljaci"
                With .Rows
                    ' Each row pairs a key starting at 0 with the label shown for that sort order.
                    .Add(0, "Po nazivu dobavljača")
                    .Add(1, "Po iznosu prodaje")
                End With
            End With
        End If
        ' Each call opens its own connection from bOpcijeLokalno.ConnectionString and releases it
        ' when the Using block ends.
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim naredba As SQLite.SQLiteCommand
                veza.Open()
                ' The WHERE repeats the correlated subqueries of the SELECT because SUM over no
                ' matching rows yields NULL; partners with no invoice in the range in either table
                ' are thus left out of the result.
                naredba = New SQLite.SQLiteCommand("SELECT Naziv, (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                   " (SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo), ID FROM partneri " &
                                                   "WHERE (SELECT SUM(Sveukupno) FROM Fakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL OR " &
                                                   "(SELECT SUM(Sveukupno) FROM FaktureMalo WHERE storno = 0 AND partner = Partneri.ID  AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL", veza)
                With naredba.Parameters
                    .Clear()
                    ' @DatumOd is midnight of the first day and @DatumDo 23:59:59 of the last day,
                    ' so the time parts of _DatumOd and _DatumDo are ignored and both end days are
                    ' covered; a range from day D to day D takes invoices timed from 00:00:00 to
                    ' 23:59:59 of D.
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                ' CloseConnection ties the connection to the reader, so closing the reader after
                ' the loop also closes veza.
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                With citac
                    Dim prodaja, prodajamalo As Decimal
                    Dim rbr As Integer = 0
                    While .Read
                        red = _TablaProdaja.NewRow
                        red.Item(0) = .Item(0)
                        ' A NULL sum means the partner had no invoices of that kind in the range;
                        ' it is taken as 0 so the two sums can be added.
                        If Not .IsDBNull(1) Then
                            prodaja = .GetDecimal(1)
                        Else
                            prodaja = 0
                        End If
                        If Not .IsDBNull(2) Then
                            prodajamalo = .GetDecimal(2)
                        Else
                            prodajamalo = 0
                        End If
                        ' Example: 1200 from Fakture plus 300 from FaktureMalo stores 1500 in
                        ' prodaja.
                        red.Item(1) = prodaja + prodajamalo
                        ' Query column 3 is Partneri.ID, kept as IDDobavljaca.
                        red.Item(2) = .Item(3)
                        red.Item("rbr") = rbr
                        rbr += 1
                        _TablaProdaja.Rows.Add(red)
                    End While
                    .Close()
                End With
                ' The copy is taken only after the whole load succeeds; if anything throws, the
                ' catch shows the message, _TablaProdajaTemp keeps its previous contents and
                ' _TablaProdaja stays empty or partly filled.
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                veza.Close()
                veza.Dispose()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Loads the total quantity sold per service row of Usluge, adding the sums from FakturaArtikli
    ''' and FakturaArtikliMalo lines on non-cancelled invoices in the range, with a NULL sum counted
    ''' as zero as in ProdajaDobavljaciBruto.
    ''' </summary>
    Public Function ProdajaUslugeKolicina() As Byte
        _Stranica = 1
        _Uvijet = 8
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("sifra", GetType(String))
            .Columns.Add("naziv", GetType(String))
            .Columns.Add("kolicina", GetType(Decimal))
            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
        End With

        Dim red As DataRow = Nothing
        ' Three sort options are keyed 0 to 2: by code, by name and by quantity.
        If _TablaSortiranje.TableName <> "SortiranjeProdajaUslugeKolicina" Then
            With _TablaSortiranje
                .Rows.Clear()
                .TableName = "SortiranjeProdajaUslugeKolicina"
                With .Rows
                    .Add(0, "Po šifri usluge")
                    .Add(1, "Po nazivu usluge")
                    .Add(2, "Po količini")
                End With
            End With
        End If
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim naredba As SQLite.SQLiteCommand
                veza.Open()
                ' Each line table is joined to its invoice header to reach storno and Datum;
                ' artikal = 0 limits the lines to those whose IDArtikal is matched against
                ' Usluge.ID rather than another table.
                naredba = New SQLite.SQLiteCommand("SELECT Sifra, " &
                                                    "Naziv, " &
                                                    "(SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE artikal = 0 AND storno = 0 AND IDArtikal = Usluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                    "(SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID WHERE artikal = 0 AND storno = 0 AND IDArtikal = Usluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo) " &
                                                    "FROM Usluge WHERE " &
                                                    "(SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " &
                                                    "WHERE artikal = 0 AND storno = 0 AND IDArtikal = USluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL OR " &
                                                    "(SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " &
                                                    "WHERE artikal = 0 AND storno = 0 AND IDArtikal = Usluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL", veza)
                With naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                With citac
                    Dim kolicina, kolicinam As Decimal
                    Dim rbr As Integer = 0
                    While .Read
                        red = _TablaProdaja.NewRow
                        red.Item(0) = .Item(0)
                        red.Item(1) = .Item(1)
                        If Not .IsDBNull(2) Then
                            kolicina = .GetDecimal(2)
                        Else
                            kolicina = 0
                        End If
                        If Not .IsDBNull(3) Then
                            kolicinam = .GetDecimal(3)
                        Else
                            kolicinam = 0
                        End If
                        ' Example: 4 units in FakturaArtikli and 2.5 in FakturaArtikliMalo give
                        ' kolicina 6.5.
                        red.Item(2) = kolicina + kolicinam
                        red.Item("rbr") = rbr
                        rbr += 1
                        _TablaProdaja.Rows.Add(red)
                    End While
                    .Close()
                End With
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                veza.Close()
                veza.Dispose()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Loads the total quantity sold per row of Artikli, matching lines with artikal = 1 by both
    ''' IDArtikal and Sifra, together with the partner of the latest incoming invoice that contains
    ''' that Sifra.
    ''' </summary>
    Public Function ProdajaArtikliKolicina() As Byte
        _Stranica = 1
        _Uvijet = 5
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("sifra", GetType(String))
            .Columns.Add("naziv", GetType(String))
            .Columns.Add("kolicina", GetType(Decimal))
            ' IDDobavljaca allows DBNull, which is what it gets for an item that appears on no
            ' UFakture line.
            .Columns.Add("IDDobavljaca", GetType(Integer))
            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
        End With

        Dim red As DataRow = Nothing
        If _TablaSortiranje.TableName <> "SortiranjeProdajaArtikliKolicina" Then
            With _TablaSortiranje
                .Rows.Clear()
                .TableName = "SortiranjeProdajaArtikliKolicina"
                With .Rows
                    .Add(0, "Po šifri artikla")
                    .Add(1, "Po nazivu artikla")
                    .Add(2, "Po količini")
                End With
            End With
        End If
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim naredba As SQLite.SQLiteCommand
                veza.Open()
                ' The fifth column takes the Partner of the UFakture invoice with the latest Datum
                ' among those whose lines carry this item's Sifra, and LIMIT 1 keeps a single
                ' partner; unlike the quantity sums it is not bounded by the date range or by
                ' storno.
                naredba = New SQLite.SQLiteCommand("SELECT Sifra, " &
                                                   "Naziv, " &
                                                   "(SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " &
                                                   "WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                   "(SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " &
                                                   "WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                   "(SELECT Partner FROM UFakture LEFT OUTER JOIN UFaktureArtikli ON IDUFaktura = UFakture.ID WHERE sifra = Artikli.Sifra ORDER BY Datum DESC LIMIT 1), " &
                                                   "Dodatno " &
                                                   "FROM Artikli WHERE " &
                                                   "(SELECT SUM(Kolicina) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " &
                                                   "WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL OR " &
                                                   "(SELECT SUM(Kolicina) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " &
                                                   "WHERE artikal = 1 AND storno = 0 AND IDArtikal = Artikli.ID AND Sifra = Artikli.Sifra AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL", veza)
                With naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                With citac
                    Dim kolicina, kolicinam As Decimal
                    Dim rbr As Integer = 0
                    While .Read
                        red = _TablaProdaja.NewRow
                        red.Item(0) = .Item(0)
                        red.Item(1) = .Item(1)
                        If Not .IsDBNull(2) Then
                            kolicina = .GetDecimal(2)
                        Else
                            kolicina = 0
                        End If
                        If Not .IsDBNull(3) Then
                            kolicinam = .GetDecimal(3)
                        Else
                            kolicinam = 0
                        End If
                        red.Item(2) = kolicina + kolicinam
                        ' Query column 4, the last supplier, goes into IDDobavljaca at index 3.
                        red.Item(3) = .Item(4)
                        red.Item("rbr") = rbr
                        rbr += 1
                        _TablaProdaja.Rows.Add(red)
                    End While
                    .Close()
                End With
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                veza.Close()
                veza.Dispose()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Loads daily sales totals, merging the per-day sums from Fakture and FaktureMalo into one row
    ''' per date.
    ''' </summary>
    Public Function ProdajaDaniIznos() As Byte
        _Stranica = 1
        _Uvijet = 3
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("datum", GetType(DateTime))
            .Columns.Add("prodaja", GetType(Decimal))
            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
            ' Here rbr is generated by the table: with AutoIncrement seeded at 0, rows are
            ' numbered 0, 1, 2 as they are added, and since the columns are recreated on each call
            ' the numbering restarts at 0 every time.
            .Columns.Item("rbr").AutoIncrement = True
            .Columns.Item("rbr").AutoIncrementSeed = 0
        End With

        Dim red As DataRow = Nothing
        If _TablaSortiranje.TableName <> "SortiranjeProdajaDaniIznos" Then
            With _TablaSortiranje
                .Rows.Clear()
                .TableName = "SortiranjeProdajaDaniIznos"
                With .Rows
                    .Add(0, "Po datumu")
                    .Add(1, "Po iznosu prodaje")
                End With
            End With
        End If
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim naredba As SQLite.SQLiteCommand
                veza.Open()
                ' UNION ALL can return two rows for one day, one from each table; the ORDER BY on
                ' the whole union puts them next to each other, which the merge loop below relies
                ' on.
                naredba = New SQLite.SQLiteCommand("SELECT DATE(Datum), SUM(Sveukupno) AS PRODAJA FROM Fakture " &
                                                   "WHERE  storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo GROUP BY DATE(Datum) " &
                                                   "UNION ALL " &
                                                   "SELECT DATE(Datum), SUM(Sveukupno) AS PRODAJA FROM FaktureMalo " &
                                                   " WHERE  storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo GROUP BY DATE(Datum) " &
                                                   "ORDER BY DATE(Datum)", veza)
                With naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                Dim postoji As Boolean
                With citac
                    While .Read
                        ' red holds the last row added; because it starts as Nothing, the first
                        ' reader row always opens a new row.
                        If red Is Nothing Then
                            red = _TablaProdaja.NewRow
                            postoji = False
                        Else
                            ' A reader row with the same date as the previous one is the other
                            ' table's sum for that day and is folded into the existing row instead
                            ' of added. Example: day D with 800 in Fakture and 150 in FaktureMalo
                            ' yields one row of 950.
                            If .GetDateTime(0) = CDate(red.Item(0)) Then
                                postoji = True
                            Else
                                red = _TablaProdaja.NewRow
                                postoji = False
                            End If
                        End If
                        If postoji Then
                            ' A NULL amount in the incoming row leaves the total unchanged; a
                            ' DBNull stored total is replaced rather than added to.
                            If Not .IsDBNull(1) Then
                                If Not red.Item(1).Equals(DBNull.Value) Then
                                    red.Item(1) = CDec(red.Item(1)) + .GetDecimal(1)
                                Else
                                    red.Item(1) = .GetDecimal(1)
                                End If
                            End If
                        Else
                            ' Only date and amount are copied; rbr is assigned by the
                            ' auto-increment when the row is added.
                            For i As Integer = 0 To 1
                                red.Item(i) = .Item(i)
                            Next
                            _TablaProdaja.Rows.Add(red)
                        End If
                    End While
                    .Close()
                End With
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                veza.Close()
                veza.Dispose()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Loads daily purchase totals from non-cancelled UFakture invoices in the range. The query
    ''' already groups by date, so each reader row becomes one table row without merging, and the
    ''' amount column is named nabava.
    ''' </summary>
    Public Function NabavaDaniIznos() As Byte
        _Stranica = 1
        _Uvijet = 9
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("datum", GetType(DateTime))
            .Columns.Add("nabava", GetType(Decimal))
            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
            .Columns.Item("rbr").AutoIncrement = True
            .Columns.Item("rbr").AutoIncrementSeed = 0
        End With

        Dim red As DataRow = Nothing
        If _TablaSortiranje.TableName <> "SortiranjeNabavaDaniIznos" Then
            With _TablaSortiranje
                .Rows.Clear()
                .TableName = "SortiranjeNabavaDaniIznos"
                With .Rows
                    .Add(0, "Po datumu")
                    .Add(1, "Po iznosu nabave")
                End With
            End With
        End If
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim naredba As SQLite.SQLiteCommand
                veza.Open()
                naredba = New SQLite.SQLiteCommand("SELECT DATE(Datum), SUM(Sveukupno) FROM UFakture " &
                                                   "WHERE storno = 0 AND Datum BETWEEN @DatumOd AND @DatumDo " &
                                                   "GROUP BY DATE(Datum) ORDER BY DATE(Datum)", veza)
                With naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                With citac
                    While .Read
                        red = _TablaProdaja.NewRow
                        red.Item(0) = .Item(0)
                        red.Item(1) = .Item(1)
                        _TablaProdaja.Rows.Add(red)
                    End While
                    .Close()
                End With
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                veza.Close()
                veza.Dispose()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Loads, per partner, the total of non-cancelled UFakture invoices in the range, keeping only
    ''' partners whose sum is not NULL.
    ''' </summary>
    Public Function NabavaDobavljaci() As Byte
        _Stranica = 1
        _Uvijet = 10
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("naziv", GetType(String))
            .Columns.Add("nabava", GetType(Decimal))
            .Columns.Add("IDDobavljaca", GetType(Integer))
            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
            .Columns.Item("rbr").AutoIncrement = True
            .Columns.Item("rbr").AutoIncrementSeed = 0
        End With

        Dim red As DataRow = Nothing
        If _TablaSortiranje.TableName <> "SortiranjeNabavaDobavljaci" Then
            With _TablaSortiranje
                .Rows.Clear()
                .TableName = "SortiranjeNabavaDobavljaci"
                With .Rows
                    .Add(0, "Po nazivu dobavljača")
                    .Add(1, "Po iznosu nabave")
                End With
            End With
        End If
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim naredba As SQLite.SQLiteCommand
                veza.Open()
                naredba = New SQLite.SQLiteCommand("SELECT Naziv, (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo), ID FROM partneri " &
                                                   "WHERE (SELECT SUM(Sveukupno) FROM UFakture WHERE storno = 0 AND partner = Partneri.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL", veza)
                With naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                With citac
                    While .Read
                        red = _TablaProdaja.NewRow
                        ' Copying by position over all FieldCount reader columns depends on the
                        ' SELECT returning Naziv, the sum and ID in the same order as the first
                        ' three table columns; rbr, the fourth, is left to the auto-increment.
                        For i As Integer = 0 To .FieldCount - 1
                            red.Item(i) = .Item(i)
                        Next
                        _TablaProdaja.Rows.Add(red)
                    End While
                    .Close()
                End With
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                veza.Close()
                veza.Dispose()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Loads the sales value per service as the sum of Kolicina * Cijena over lines with artikal =
    ''' 0 in both line tables, for non-cancelled invoices in the range, adding the two sums with
    ''' NULL counted as zero.
    ''' </summary>
    Public Function ProdajaUslugeIznos() As Byte
        _Stranica = 1
        _Uvijet = 7
        With _TablaProdaja
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("sifra", GetType(String))
            .Columns.Add("naziv", GetType(String))
            .Columns.Add("prodaja", GetType(Decimal))
            .Columns.Add("rbr", GetType(Integer))
            .Columns.Item("rbr").AllowDBNull = False
        End With

        Dim red As DataRow = Nothing
        If _TablaSortiranje.TableName <> "SortiranjeProdajaUslugeIznos" Then
            With _TablaSortiranje
                .Rows.Clear()
                .TableName = "SortiranjeProdajaUslugeIznos"
                With .Rows
                    ' Three sort options are keyed 0 to 2: by code, by name and by sales value.
                    .Add(0, "Po šifri usluge")
                    .Add(1, "Po nazivu usluge")
                    .Add(2, "Po iznosu prodaje")
                End With
            End With
        End If
        Using veza As New SQLite.SQLiteConnection(bOpcijeLokalno.ConnectionString)
            Try
                Dim naredba As SQLite.SQLiteCommand
                veza.Open()
                ' The value is computed per line before summing. Example: lines of 3 at 20 and 2
                ' at 25 give 3*20 + 2*25 = 110.
                naredba = New SQLite.SQLiteCommand("SELECT Sifra, " &
                                                   "Naziv, " &
                                                   "(SELECT SUM(Kolicina * Cijena) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID WHERE artikal = 0 AND storno = 0 AND IDArtikal = Usluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo), " &
                                                   "(SELECT SUM(Kolicina * Cijena) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID WHERE artikal = 0 AND storno = 0 AND IDArtikal = Usluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo) " &
                                                   "FROM Usluge WHERE " &
                                                   "(SELECT SUM(Kolicina * Cijena) FROM FakturaArtikli LEFT OUTER JOIN Fakture ON IDFaktura = Fakture.ID " &
                                                   "WHERE artikal = 0 AND storno = 0 AND IDArtikal = Usluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL OR " &
                                                   "(SELECT SUM(Kolicina * Cijena) FROM FakturaArtikliMalo LEFT OUTER JOIN FaktureMalo ON IDFaktura = FaktureMalo.ID " &
                                                   "WHERE artikal = 0 AND storno = 0 AND IDArtikal = Usluge.ID AND Datum BETWEEN @DatumOd AND @DatumDo) IS NOT NULL", veza)
                With naredba.Parameters
                    .Clear()
                    .AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    .AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End With
                Dim citac As SQLite.SQLiteDataReader = naredba.ExecuteReader(CommandBehavior.CloseConnection)
                _TablaProdaja.Rows.Clear()
                With citac
                    Dim prodaja, prodajam As Decimal
                    Dim rbr As Integer = 0
                    While .Read
                        red = _TablaProdaja.NewRow
                        red.Item(0) = .Item(0)
                        red.Item(1) = .Item(1)
                        If Not .IsDBNull(2) Then
                            prodaja = .GetDecimal(2)
                        Else
                            prodaja = 0
                        End If
                        If Not .IsDBNull(3) Then
                            prodajam = .GetDecimal(3)
                        Else
                            prodajam = 0
                        End If
                        ' The total is written by column name here, so this line does not depend
                        ' on the position of prodaja in the table.
                        red.Item("prodaja") = prodaja + prodajam
                        red.Item("rbr") = rbr
                        rbr += 1
                        _TablaProdaja.Rows.Add(red)
                    End While
                    .Close()
                End With
                _TablaProdajaTemp = _TablaProdaja.Copy
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Greška - PrikazGrafa")
            Finally
                veza.Close()
                veza.Dispose()
            End Try
        End Using
    End Function
#End Region

#End Region
End Class
